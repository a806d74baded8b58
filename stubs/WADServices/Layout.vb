' Stand-in for the layout services of the maker's template services assembly
' (com.sap.bi.et.wad.WADServices). WADPreviewImageGeneration stands in for the preview
' renderer: it draws nothing, it only remembers each element's size.
Imports System.Xml
Imports System.Text
Imports System.Runtime.CompilerServices

Namespace com.sap.bi.et.wad.WADServices

    Public Class WADHTMLEntities
        ''' <summary>Every character beyond ASCII becomes a numeric HTML entity.</summary>
        Public Shared Function UCChars2HTMLEntities(ByVal iText As String) As String
            If iText Is Nothing Then Return Nothing
            Dim lOut As New StringBuilder(iText.Length)
            Dim i As Integer = 0
            Do While i < iText.Length
                Dim c As Char = iText(i)
                If AscW(c) < 128 Then
                    lOut.Append(c)
                Else
                    Dim lCode As Integer = AscW(c) And &HFFFF
                    If Char.IsHighSurrogate(c) AndAlso i + 1 < iText.Length AndAlso Char.IsLowSurrogate(iText(i + 1)) Then
                        lCode = Char.ConvertToUtf32(c, iText(i + 1))
                        i += 1
                    End If
                    lOut.Append("&#").Append(lCode).Append(";"c)
                End If
                i += 1
            Loop
            Return lOut.ToString()
        End Function
    End Class

    ''' <summary>Renderer stand-in: no image is drawn.</summary>
    Public Class WADPreviewImageGeneration
        Private Shared ReadOnly msSizes As New ConditionalWeakTable(Of mshtml.IHTMLElement, String)

        ''' <summary>
        ''' Would draw the element's preview image. Answers whether the element's size (width and
        ''' height attributes and style) changed since the last call for it; True on the first call.
        ''' </summary>
        Public Shared Function MakeLayoutImage(ByVal iElement As mshtml.IHTMLElement, ByVal iForce As Boolean, ByVal iAsync As Boolean) As Boolean
            If iElement Is Nothing Then Return False
            Dim lSize As String = String.Join("|", AttributeText(iElement, "width"), AttributeText(iElement, "height"),
                                              CStr(iElement.style.width), CStr(iElement.style.height))
            SyncLock msSizes
                Dim lLast As String = Nothing
                If msSizes.TryGetValue(iElement, lLast) AndAlso lLast = lSize Then Return False
                msSizes.AddOrUpdate(iElement, lSize)
            End SyncLock
            Return True
        End Function

        ''' <summary>Would draw the preview images of the layout view; draws nothing.</summary>
        Public Shared Sub SetLayoutImages(ByVal iDoc As XmlDocument, ByVal iOptions As Object)
        End Sub

        ''' <summary>True when an ancestor element carries a TEMPLATE_INCLUDE_ITEM in its SAPBWPACK.</summary>
        Public Shared Function isWithinTnT(ByVal iElement As mshtml.IHTMLElement) As Boolean
            If iElement Is Nothing Then Return False
            Dim lParent As mshtml.IHTMLElement = iElement.parentElement
            Do While lParent IsNot Nothing
                Dim lPack As Object = lParent.getAttribute("SAPBWPACK", 0)
                If TypeOf lPack Is String Then
                    Try
                        Dim lObject As XmlDocument = WADsBIXDoc.LoadXMLForcingNamespaces(common.EscapingServices.DecStringUTF7(CStr(lPack)), Nothing)
                        If lObject.DocumentElement.GetAttribute("type") = "TEMPLATE_INCLUDE_ITEM" Then Return True
                    Catch ex As XmlException
                        ' An unreadable pack carries no item.
                    End Try
                End If
                lParent = lParent.parentElement
            Loop
            Return False
        End Function

        Private Shared Function AttributeText(ByVal iElement As mshtml.IHTMLElement, ByVal iName As String) As String
            Dim lVal As Object = iElement.getAttribute(iName, 0)
            If TypeOf lVal Is DBNull OrElse lVal Is Nothing Then Return ""
            Return CStr(lVal)
        End Function
    End Class

End Namespace
