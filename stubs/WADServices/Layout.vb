' Stand-in for the layout services of the maker's template services assembly
' (com.sap.bi.et.wad.WADServices). WADPreviewImageGeneration stands in for the preview
' renderer: it draws nothing.
Imports System.Xml

Namespace com.sap.bi.et.wad.WADServices

    Public Class WADHTMLEntities
        Public Shared Function UCChars2HTMLEntities(ByVal iText As String) As String
            Throw New NotImplementedException
        End Function
    End Class

    Public Class WADPreviewImageGeneration
        Public Shared Function MakeLayoutImage(ByVal iElement As mshtml.IHTMLElement, ByVal iForce As Boolean, ByVal iAsync As Boolean) As Boolean
            Throw New NotImplementedException
        End Function

        Public Shared Sub SetLayoutImages(ByVal iDoc As XmlDocument, ByVal iOptions As Object)
            Throw New NotImplementedException
        End Sub

        Public Shared Function isWithinTnT(ByVal iElement As mshtml.IHTMLElement) As Boolean
            Throw New NotImplementedException
        End Function
    End Class

End Namespace
