''' <summary>
''' Keeps one shared Hashtable that maps the XML prefixes bi, jsp and ri to their namespace URIs.
''' The shared constructor fills it once, before any shared member is first used. Namespaces returns
''' that same instance, so any change a caller makes is seen by every other caller.
''' </summary>
Public Class WebNamespaces
    '=====================================================
    ' Section NAMESPACE VARIABLES
    '=====================================================
    Protected Shared oNamespaces As System.Collections.Hashtable
    Public Shared ReadOnly Property Namespaces() As System.Collections.Hashtable
        Get
            Namespaces = oNamespaces
        End Get
    End Property

    '=====================================================
    ' Section INITIALIZE STATIC VARS
    '=====================================================
    ' Purpose: Information about the standard BI Xml namespaces
    Shared Sub New()
        oNamespaces = New Hashtable
        oNamespaces.Add("bi", "http://xml.sap.com/2005/01/bi/wad/bisp")
        oNamespaces.Add("jsp", "http://java.sun.com/JSP/Page")
        oNamespaces.Add("ri", "http://bi.sap.com/bi/ri")
    End Sub

End Class
