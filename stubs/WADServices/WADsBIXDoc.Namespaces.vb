' Stand-in for the namespace-forcing load of the maker's template services assembly
' (com.sap.bi.et.wad.WADServices.WADsBIXDoc).
Imports System.Xml
Imports com.sap.bi.et.common.BExXMLServices

Namespace com.sap.bi.et.wad.WADServices

    Partial Public Class WADsBIXDoc

        Public Shared Sub SupersedeExtractedNamespaces(ByVal iNamespaces As Hashtable, ByVal iSample As String)
            Throw New NotImplementedException
        End Sub

        Public Shared Function LoadXMLForcingNamespaces(ByVal iText As String, ByVal iNamespaces As Hashtable) As BExXMLDoc
            Throw New NotImplementedException
        End Function

    End Class

End Namespace
