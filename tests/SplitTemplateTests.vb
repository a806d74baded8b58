Imports System.Xml
Imports Xunit
Imports com.sap.bi.et.wad.pageobjects
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.BExXMLServices

Public Class SplitTemplateTests
    Private Const cTemplate As String =
        "<bi:bisp xmlns:bi=""http://xml.sap.com/2005/01/bi/wad/bisp"" xmlns:h=""http://www.w3.org/1999/xhtml"">" &
        "<h:html><h:head><h:title>T</h:title></h:head><h:body>" &
        "<h:p class=""x"">Text &amp; more</h:p>" &
        "<bi:item type=""GROUP"" name=""G1""><bi:param name=""WIDTH"" value=""600""/>" &
        "<bi:item type=""CHART"" name=""C1""><bi:param name=""WIDTH"" value=""300""/><bi:param name=""HEIGHT"" value=""200""/><bi:param name=""DATA_PROVIDER_REF"" value=""DP_1""/></bi:item>" &
        "<h:br/></bi:item>" &
        "<bi:item type=""TABLE"" name=""T1""><bi:param name=""DATA_PROVIDER_REF"" value=""DP_1""/></bi:item>" &
        "<bi:data_provider type=""QUERY_VIEW_DATA_PROVIDER"" name=""DP_1""><bi:param name=""QUERY"" value=""Q1""/></bi:data_provider>" &
        "<bi:item type=""TEMPLATE_PARAMETERS"" name=""TEMPLATE_PARAMETERS""><bi:param name=""CAPTION"" value=""Ä ö""/></bi:item>" &
        "</h:body></h:html></bi:bisp>"

    Private Class Host
        Public Template As WebTemplate
        Public Split As WADSplitTemplate
        Public ReadOnly Property Doc As mshtml.IHTMLDocument3
            Get
                Return CType(Split.HTMLDocument, mshtml.IHTMLDocument3)
            End Get
        End Property
        Public Function Back() As BExXMLDoc
            Dim lOut As New BExXMLDoc
            Split.SplitTemplate2XML(Doc.documentElement.outerHTML, lOut)
            Return lOut
        End Function
    End Class

    Private Shared Function MakeHost(ByVal iXML As String) As Host
        Dim lTemplate = CType(New WebTemplateFactory(New com.sap.bi.et.wad.WADSnapShots.UDController).CreateNewTemplate(False, "SPLIT_" & BExGUID.GetGuid25()), WebTemplate)
        WebTemplateFactory.RegisterTemplateOrLibrary(lTemplate)
        lTemplate.SetXMLFromStringDirect(iXML)
        Dim lSplit As New WADSplitTemplate
        lSplit.XMLToSplitTemplate(lTemplate.XML)
        lSplit.HTMLDocument = New mshtml.HTMLDocumentClass(lSplit.HTMLText)
        lTemplate.WebTemplateRepresentation = lSplit
        Return New Host With {.Template = lTemplate, .Split = lSplit}
    End Function

    <Fact>
    Public Sub Unedited_split_template_gives_the_template_back()
        Dim lHost As Host = MakeHost(cTemplate)
        Dim lOrig As String = lHost.Template.XML.OuterXml
        Dim lBack As BExXMLDoc = lHost.Back()
        Assert.Equal(lOrig, lBack.OuterXml)
    End Sub
    <Fact>
    Public Sub Dbg()
        Dim lHost As Host = MakeHost(cTemplate)
        Dim lOut As New System.Text.StringBuilder
        lOut.AppendLine(lHost.Split.HTMLText)
        lOut.AppendLine(lHost.Split.Extracts.ToIndentString)
        lOut.AppendLine(lHost.Doc.documentElement.outerHTML)
        lOut.AppendLine(lHost.Back().OuterXml)
        lOut.AppendLine(String.Join(vbLf, com.sap.bi.et.common.appl.Log.Entries))
        IO.File.WriteAllText("/tmp/dbg.txt", lOut.ToString)
    End Sub
End Class
