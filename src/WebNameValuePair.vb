Imports com.sap.bi.et.wad.WADConst

Public Class WebNameValuePair
    Implements com.sap.bi.et.wad.WADConst.IWebNameValuePair

    ''' <summary>
    ''' Backing field for Name; it is Nothing until set, and the property stores and returns it with
    ''' no checks.
    ''' </summary>
    Private gName As String

    ''' <summary>
    ''' Backing field for ValueKey; it is likewise unvalidated, so empty or Nothing values pass
    ''' straight through.
    ''' </summary>
    Private gValueKey As String

    Public Property Name() As String Implements com.sap.bi.et.wad.WADConst.IWebNameValuePair.Name
        Get
            Name = gName
        End Get
        Set(ByVal Value As String)
            gName = Value
        End Set
    End Property

    Public Property ValueKey() As String Implements com.sap.bi.et.wad.WADConst.IWebNameValuePair.ValueKey
        Get
            ValueKey = gValueKey
        End Get
        Set(ByVal Value As String)
            gValueKey = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds a new WebNameValuePair and copies both values through the public properties,
    ''' returning it typed as the interface.
    ''' </summary>
    Public Function Clone() As IWebNameValuePair Implements IWebNameValuePair.Clone
        Dim lNVP As IWebNameValuePair
        ' Both members are immutable strings, so the copy can be changed without affecting the
        ' original.
        lNVP = New WebNameValuePair
        lNVP.Name = Name
        lNVP.ValueKey = ValueKey
        Return lNVP
    End Function

End Class
