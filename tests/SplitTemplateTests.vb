Imports System.IO
Imports System.Xml
Imports Xunit
Imports com.sap.bi.et.wad.pageobjects
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.wad.wadconst

''' <summary>The split template (layout editor's representation), driven as a layout editor host would.</summary>
Public Class SplitTemplateTests
    ''' <summary>
    ''' Drives the split template, which is the layout editor's form of a web template, the way a
    ''' host editor would. MakeHost loads template XML and splits it into layout HTML plus extracts.
    ''' It shows that HTML in an mshtml document and sets the split as the template's
    ''' representation. Each test then acts through the template, the controller interface or the
    ''' HTML document. It checks the effect in the live document and in the XML that
    ''' SplitTemplate2XML rebuilds. Keys take the form "item:" or "data_provider:" plus the object's
    ''' name, and layout elements carry the id "SAPBWID:" plus that key.
    ''' </summary>
    Private Const cNS As String = "xmlns:bi=""http://xml.sap.com/2005/01/bi/wad/bisp"" xmlns:h=""http://www.w3.org/1999/xhtml"""
    ''' <summary>
    ''' Later tests rely on these names and values: group G1 nests chart C1 (WIDTH 300, HEIGHT 200)
    ''' and an HTML br, T1 refers to DP_1, include TI1 holds C9 (WIDTH 100), and TEMPLATE_PARAMETERS
    ''' has a non-ASCII caption. The paragraph mixes non-ASCII text, an entity and an image under
    ''' /bw/Mime/ to test how the text is rewritten.
    ''' </summary>
    Private Const cTemplate As String =
        "<bi:bisp " & cNS & "><h:html><h:head><h:title>T</h:title></h:head><h:body>" &
        "<h:p class=""x"">Ä &amp; <h:img src=""/bw/Mime/logo.gif""/></h:p>" &
        "<bi:item type=""GROUP"" name=""G1""><bi:param name=""WIDTH"" value=""600""/>" &
        "<bi:item type=""CHART"" name=""C1""><bi:param name=""WIDTH"" value=""300""/><bi:param name=""HEIGHT"" value=""200""/></bi:item>" &
        "<h:br/></bi:item>" &
        "<bi:item type=""TABLE"" name=""T1""><bi:param name=""DATA_PROVIDER_REF"" value=""DP_1""/></bi:item>" &
        "<bi:item type=""TEMPLATE_INCLUDE_ITEM"" name=""TI1""><bi:param name=""TEMPLATE"" value=""X""/>" &
        "<bi:item type=""CHART"" name=""C9""><bi:param name=""WIDTH"" value=""100""/></bi:item></bi:item>" &
        "<bi:data_provider type=""QUERY_VIEW_DATA_PROVIDER"" name=""DP_1""><bi:param name=""QUERY"" value=""Q1""/></bi:data_provider>" &
        "<bi:item type=""TEMPLATE_PARAMETERS"" name=""TEMPLATE_PARAMETERS""><bi:param name=""CAPTION"" value=""Ü""/></bi:item>" &
        "</h:body></h:html></bi:bisp>"

    ''' <summary>A template split and shown in a layout document, as the layout editor holds it.</summary>
    Private Class Host
        Public Template As WebTemplate
        Public Split As WADSplitTemplate
        ''' <summary>
        ''' Records handler calls in the order they arrive, as "item &lt;name&gt;", "items", "dp
        ''' &lt;name&gt;" or "dps", once Listen has been called.
        ''' </summary>
        Public ReadOnly Events As New List(Of String)

        Public ReadOnly Property Doc As mshtml.IHTMLDocument3
            Get
                ' Reads Split.HTMLDocument on every access, so a document assigned later, as in
                ' the AlignNodes test, is the one used.
                Return CType(Split.HTMLDocument, mshtml.IHTMLDocument3)
            End Get
        End Property

        Public Function El(ByVal iKey As String) As mshtml.IHTMLElement
            ' El("item:C1") looks up id "SAPBWID:item:C1". It yields Nothing when no element has
            ' that id, which the removal tests assert.
            Return Doc.getElementById("SAPBWID:" & iKey)
        End Function

        ''' <summary>The host deletes the element in the layout document.</summary>
        Public Sub Delete(ByVal iKey As String)
            ' Removes only the HTML node through its parent. The template is not told, so the
            ' split reacts only on a later call such as AlignNodes or RenameItem.
            Dim lNode = CType(El(iKey), mshtml.IHTMLDOMNode)
            lNode.parentNode.removeChild(lNode)
        End Sub

        Public Function Back() As BExXMLDoc
            Dim lOut As New BExXMLDoc
            ' Hands the whole current layout document's outer HTML to the split, which merges it
            ' with the extracts into a new BExXMLDoc. Tests compare this to Template.XML or query
            ' it.
            Split.SplitTemplate2XML(Doc.documentElement.outerHTML, lOut)
            Return lOut
        End Function

        Public Sub Listen()
            ' Must run before the action whose events are checked. Each lambda records the removed
            ' object's name, or just the plural event.
            AddHandler Template.ItemRemoved, Sub(s, n) Events.Add("item " & n)
            AddHandler Template.ItemsRemoved, Sub(s) Events.Add("items")
            AddHandler Template.DataproviderRemoved, Sub(s, n) Events.Add("dp " & n)
            AddHandler Template.DataprovidersRemoved, Sub(s) Events.Add("dps")
        End Sub
    End Class

    Private Shared Function MakeHost(ByVal iXML As String) As Host
        ' The 25-character GUID suffix gives every host its own template name, so the registration
        ' on the next line does not meet an earlier test's template.
        Dim lTemplate = CType(New WebTemplateFactory(New com.sap.bi.et.wad.WADSnapShots.UDController).CreateNewTemplate(False, "SPLIT_" & BExGUID.GetGuid25()), WebTemplate)
        WebTemplateFactory.RegisterTemplateOrLibrary(lTemplate)
        lTemplate.SetXMLFromStringDirect(iXML)
        Dim lSplit As New WADSplitTemplate
        ' Order matters. The split must be filled from the template's XML before HTMLText exists
        ' to build the document. The representation is set last, so from then on template reads
        ' such as GetItemTag and CurrentBIXML go through the split's extracts.
        lSplit.XMLToSplitTemplate(lTemplate.XML)
        lSplit.HTMLDocument = New mshtml.HTMLDocumentClass(lSplit.HTMLText)
        lTemplate.WebTemplateRepresentation = lSplit
        Return New Host With {.Template = lTemplate, .Split = lSplit}
    End Function

    Private Shared Function Names(ByVal iDoc As XmlNode, ByVal iXPath As String) As String
        ' Joins the name attributes of all matches in document order, so "" means no match. The
        ' cast fails if the XPath selects anything other than elements.
        Return String.Join(",", iDoc.SelectNodes(iXPath, BINamespaceManager.xmlnsmgr).Cast(Of XmlElement).Select(Function(e) e.GetAttribute("name")))
    End Function

    Private Shared Function Value(ByVal iDoc As XmlNode, ByVal iXPath As String) As String
        Dim lNode As XmlNode = iDoc.SelectSingleNode(iXPath, BINamespaceManager.xmlnsmgr)
        ' Gives the first match's value, or Nothing when the path matches nothing. It serves both
        ' attribute paths and text() paths.
        Return If(lNode Is Nothing, Nothing, lNode.Value)
    End Function

    <Fact>
    Public Sub UneditedSplitTemplateGivesTheTemplateBack()
        ' An unedited round trip must reproduce the template's XML character for character.
        ' SplitTemplate2XML therefore undoes the entity and mime-folder rewriting checked next.
        Dim lHost As Host = MakeHost(cTemplate)
        ' The layout text carries characters beyond ASCII as entities and mimes in the local folder.
        Assert.Contains("&#196;", lHost.Split.HTMLText)
        Assert.DoesNotContain("/bw/Mime/", lHost.Split.HTMLText)
        ' TEMPLATE_PARAMETERS has no visible layout element. It is kept in the HTML text as a
        ' comment holding its HTML id, so Back can restore it.
        Assert.Contains("<!--#SAPBWIIDSAPBWID:item:TEMPLATE_PARAMETERS#-->", lHost.Split.HTMLText)
        Assert.Equal(lHost.Template.XML.OuterXml, lHost.Back().OuterXml)
    End Sub

    <Fact>
    Public Sub ObjectsOutsideTheLayoutAndHtmlInsideGroupsComeBackUnchanged()
        ' Covers content the layout must not disturb: item OUT before h:html, bi:tail after it, a
        ' script with escaped operators, an attribute with quotes, a command, an unknown bi
        ' element, a data provider inside a group, a parameter with XML content and an HTML
        ' comment.
        Dim lHost As Host = MakeHost("<bi:bisp " & cNS & "><bi:item type=""TABLE"" name=""OUT""/>" &
          "<h:html lang=""de""><h:head><h:script>if (a &lt; b &amp;&amp; c) x();</h:script></h:head><h:body onload=""f(&quot;x&quot;)"">" &
          "<bi:command name=""CMD1""><bi:param name=""X"" value=""1""/></bi:command><bi:foo/>" &
          "<bi:item type=""GROUP"" name=""G1""><bi:param name=""WIDTH"" value=""50%""/>" &
          "<bi:data_provider type=""QUERY_VIEW_DATA_PROVIDER"" name=""DPG""><bi:param name=""QUERY"" value=""Q""/></bi:data_provider>" &
          "<h:table><h:tr><h:td><bi:item type=""CHART"" name=""C1""><bi:param name=""XML_CONTENT""><foo a=""1""/></bi:param></bi:item></h:td></h:tr></h:table></bi:item>" &
          "<!-- a comment --></h:body></h:html><bi:tail/></bi:bisp>")
        ' OUT lies outside the layout document, yet GetItem still returns it by its bare name.
        Assert.Equal("TABLE", lHost.Split.GetItem("OUT").GetAttribute("type"))
        ' The data provider declared inside G1 gets its element inside G1's element, so the
        ' group's layout holds what the group holds.
        Assert.Equal("SAPBWID:item:G1", lHost.El("data_provider:DPG").parentElement.id)
        Assert.Equal(lHost.Template.XML.OuterXml, lHost.Back().OuterXml)
    End Sub

    <Fact>
    Public Sub ReadingThroughTheRepresentationSeesTheExtracts()
        Dim lHost As Host = MakeHost(cTemplate)
        Dim lT As WebTemplate = lHost.Template
        ' Once the split is the representation, the template's current BI XML is the split's
        ' extracts document itself, not a copy.
        Assert.Same(lHost.Split.Extracts, lT.CurrentBIXML)
        Assert.Equal("CHART", lT.GetItemTag("C1").GetAttribute("type"))
        ' C9 sits inside the template include, yet it is found in the same extracts document.
        Assert.Same(lT.CurrentBIXML, lT.FindItemTagNodeByName("C9").OwnerDocument)
        ' The caption comes back as the character, although the layout text carries non-ASCII
        ' characters as entities.
        Assert.Equal("Ü", Value(lT.GetItemTag("TEMPLATE_PARAMETERS"), "bi:param[@name='CAPTION']/@value"))
        Assert.Null(lT.GetItemTag("NOPE"))
        Assert.Equal("DP_1", String.Join(",", lT.DataProvider.Cast(Of XmlElement).Select(Function(e) e.GetAttribute("name"))))
        Dim lList As XmlDocument = lT.GetItemListDoc()
        ' The list flattens nesting in document order: G1, then C1 inside it, T1, TI1, then C9
        ' inside TI1, and TEMPLATE_PARAMETERS last. The data provider is listed as
        ' bi:data_provider, not among these.
        Assert.Equal("G1,C1,T1,TI1,C9,TEMPLATE_PARAMETERS", Names(lList, "/*/bi:item"))
        ' Icon paths are built from the type. For chart C1 this gives MDITEM/CHART/CHART_ICON.gif,
        ' while a data provider of type QUERY_VIEW_DATA_PROVIDER gets
        ' MDITEM/QUERY_VIEW_DATA_PROVIDER/QUERY_VIEW_DATA_PROVIDER.gif without _ICON.
        Assert.Equal("MDITEM/CHART/CHART_ICON.gif", Value(lList, "/*/bi:item[@name='C1']/@icongif"))
        Assert.Equal("MDITEM/QUERY_VIEW_DATA_PROVIDER/QUERY_VIEW_DATA_PROVIDER.gif", Value(lList, "/*/bi:data_provider[@name='DP_1']/@icongif"))
        Assert.True(lHost.Split.IsPresentItem("item:C1"))
        ' IsPresentItem expects the full key with its "item:" prefix, so a bare name is not found.
        Assert.False(lHost.Split.IsPresentItem("C1"))
        Assert.Equal("data_provider:DP_1", lHost.Split.MDItemKeyFromHTMLKey("SAPBWID:data_provider:DP_1"))
        ' An HTML id whose key the split does not know maps to the empty string, not to Nothing.
        Assert.Equal("", lHost.Split.MDItemKeyFromHTMLKey("SAPBWID:item:NOPE"))
        Assert.Equal("Q1", Value(WADSplitTemplate.RetrieveBiXmlDp(lHost.El("data_provider:DP_1")), "bi:param/@value"))
        ' The body carries no data provider, so RetrieveBiXmlDp gives Nothing.
        Assert.Null(WADSplitTemplate.RetrieveBiXmlDp(CType(lHost.Split.HTMLDocument, mshtml.IHTMLDocument2).body))
    End Sub

    <Fact>
    Public Sub OverwriteAndResizeRewriteTheElementAndShowInTheTemplate()
        Dim lHost As Host = MakeHost(cTemplate)
        Dim lT As WebTemplate = lHost.Template
        Dim lT1 As XmlElement = lT.GetItemTag("T1")
        ' Edits the extract node itself. OverwriteItem then has to carry the change into the
        ' element's SAPBWPACK attribute, which holds the node's XML in the encoding DecStringUTF7
        ' reverses.
        com.sap.bi.et.wad.WADServices.WADsBIXDoc.Simple.setParameterIfDistinct(lT1, "VISIBILITY", "HIDDEN")
        lT.OverwriteItem(lT1, "T1")
        Assert.Equal(lT1.OuterXml, EscapingServices.DecStringUTF7(CStr(lHost.El("item:T1").getAttribute("SAPBWPACK", 0))))

        ' A height of -1 leaves the height alone. The width 350 lands in width, owidth and
        ' style.width, height keeps 200, and oheight is never written, so mshtml returns DBNull
        ' for it.
        lT.TouchItemTagNodeSize("C1", 350, -1)
        Dim lC1 As mshtml.IHTMLElement = lHost.El("item:C1")
        Assert.Equal({"350", "350", "350px", "200"}, {CStr(lC1.getAttribute("width")), CStr(lC1.getAttribute("owidth")), CStr(lC1.style.width), CStr(lC1.getAttribute("height"))})
        Assert.Same(DBNull.Value, lC1.getAttribute("oheight"))
        ' An item inside a template include is not resized.
        lT.TouchItemTagNodeSize("C9", 50, 50)
        Assert.Equal("100", CStr(lHost.El("item:C9").getAttribute("width")))
        ' A data provider's extract copy is its master.
        com.sap.bi.et.wad.WADServices.WADsBIXDoc.Simple.setParameterIfDistinct(CType(lT.DataProvider(0), XmlElement), "QUERY", "Q2")

        ' Back must show each kind of change: the pack edit on T1, the resize written into C1's
        ' WIDTH with HEIGHT kept at 200, C9 left at 100, and the edit made straight on DP_1's
        ' extract.
        Dim lBack As BExXMLDoc = lHost.Back()
        Assert.Equal("HIDDEN", Value(lBack, "//bi:item[@name='T1']/bi:param[@name='VISIBILITY']/@value"))
        Assert.Equal("350", Value(lBack, "//bi:item[@name='C1']/bi:param[@name='WIDTH']/@value"))
        Assert.Equal("200", Value(lBack, "//bi:item[@name='C1']/bi:param[@name='HEIGHT']/@value"))
        Assert.Equal("100", Value(lBack, "//bi:item[@name='C9']/bi:param[@name='WIDTH']/@value"))
        Assert.Equal("Q2", Value(lBack, "//bi:data_provider[@name='DP_1']/bi:param/@value"))
    End Sub

    <Fact>
    Public Sub RenameThroughTheControllerRenamesXmlKeyAndElement()
        Dim lHost As Host = MakeHost(cTemplate)
        ' RenameItem is reached through the controller interface. Its arguments are the node, the
        ' new name, the old name and a flag left False here.
        Dim lCalls = CType(lHost.Template, IWebTemplateControllerCalls)
        Dim lC1 As XmlElement = lHost.Template.GetItemTag("C1")
        lCalls.RenameItem(lC1, "C2", "C1", False)
        ' A group is renamed too: its pack then holds stale copies of what it shows.
        lCalls.RenameItem(lHost.Template.GetItemTag("G1"), "G2", "G1", False)
        ' The same XmlElement is renamed in place, so references held elsewhere see the new name.
        Assert.Equal("C2", lC1.GetAttribute("name"))
        Assert.True(lHost.Split.IsPresentItem("item:C2"))
        Assert.False(lHost.Split.IsPresentItem("item:C1"))
        Assert.Same(lC1, lHost.Template.GetItemTag("C2"))
        ' The element keeps its old id "SAPBWID:item:C1". Only its title, key attribute and alt
        ' text take the new name, and the split maps the old id to the new key.
        Dim lEl As mshtml.IHTMLElement = lHost.El("item:C1")
        Assert.Equal({"C2", "item:C2", "C2"}, {lEl.title, CStr(lEl.getAttribute("key")), CType(lEl, mshtml.IHTMLImgElement).alt})
        Assert.Equal("item:C2", lHost.Split.MDItemKeyFromHTMLKey("SAPBWID:item:C1"))

        Dim lBack As BExXMLDoc = lHost.Back()
        ' After Back, C2 is still nested in the renamed G2, despite the stale copies in the
        ' group's pack.
        Assert.Equal("C2", Names(lBack, "//bi:item[@name='G2']/bi:item"))
        Assert.Equal("G2,C2,T1,TI1,C9,TEMPLATE_PARAMETERS", Names(lBack, "//bi:item"))

        ' An element the host deleted, and an object outside the layout, only move their key.
        lHost.Delete("item:T1")
        lCalls.RenameItem(lHost.Template.GetItemTag("T1"), "T2", "T1", False)
        ' This host has OUT outside the layout and an empty body, so the rename has no element to
        ' touch.
        Dim lOut As Host = MakeHost("<bi:bisp " & cNS & "><bi:item type=""TABLE"" name=""OUT""/><h:html><h:body/></h:html></bi:bisp>")
        CType(lOut.Template, IWebTemplateControllerCalls).RenameItem(lOut.Template.GetItemTag("OUT"), "OUT2", "OUT", False)
        Assert.Equal({True, False, True, False}, {lHost.Split.IsPresentItem("item:T2"), lHost.Split.IsPresentItem("item:T1"), lOut.Split.IsPresentItem("item:OUT2"), lOut.Split.IsPresentItem("item:OUT")})
        ' After the rename, GetItem finds the object outside the layout by its new bare name.
        Assert.Equal("TABLE", lOut.Split.GetItem("OUT2").GetAttribute("type"))
    End Sub

    <Fact>
    Public Sub RemoveDropsXmlElementAndKeyUnlessTheNameIsWrong()
        Dim lHost As Host = MakeHost(cTemplate)
        Dim lT As WebTemplate = lHost.Template
        ' Listen must precede the removals for their events to be recorded.
        lHost.Listen()
        lT.RemoveItemTag(lT.GetItemTag("T1"))
        lT.RemoveItemTag(CType(lT.DataProvider(0), XmlElement))
        lT.RemoveItemTag(lT.GetItemTag("TEMPLATE_PARAMETERS"))
        ' Each single removal raises only its singular event, in call order. The plural
        ' ItemsRemoved and DataprovidersRemoved events stay silent here.
        Assert.Equal({"item T1", "dp DP_1", "item TEMPLATE_PARAMETERS"}, lHost.Events)
        Assert.Null(lT.GetItemTag("T1"))
        Assert.Null(lHost.El("item:T1"))
        Assert.Null(lHost.El("data_provider:DP_1"))
        Assert.False(lHost.Split.IsPresentItem("item:T1") OrElse lHost.Split.IsPresentItem("data_provider:DP_1"))
        Assert.Equal(0, lT.DataProvider.Count)

        Dim lC1 As XmlElement = lT.GetItemTag("C1")
        ' A name like "C?1" matches no key. The removal is refused with a message, the node stays
        ' attached, the element stays in the layout and no event is raised.
        lC1.SetAttribute("name", "C?1")
        lT.RemoveItemTag(lC1)
        Assert.Contains("cannot be removed", appl.Message.LastMessage)
        Assert.NotNull(lC1.ParentNode)
        Assert.NotNull(lHost.El("item:C1"))
        Assert.Equal(3, lHost.Events.Count)

        Dim lBack As BExXMLDoc = lHost.Back()
        Assert.Equal("G1,C1,TI1,C9", Names(lBack, "//bi:item"))
        ' After the removals, the rebuilt XML holds no data provider and no element carrying
        ' SAPBWTEMP.
        Assert.Null(lBack.SelectSingleNode("//bi:data_provider|//*[@SAPBWTEMP]", BINamespaceManager.xmlnsmgr))
    End Sub

    <Fact>
    Public Sub InjectedDataProviderAndCreatedTemplateParametersLandInTheExtracts()
        Dim lHost As Host = MakeHost("<bi:bisp " & cNS & "><h:html><h:body><bi:item type=""TABLE"" name=""T1""/></h:body></h:html></bi:bisp>")
        Dim lT As WebTemplate = lHost.Template
        Dim lDP As New XmlDocument
        lDP.LoadXml("<bi:data_provider type=""QUERY_VIEW_DATA_PROVIDER"" name=""DP_9"" " & cNS & "/>")
        ' The returned node belongs to the extracts document, not to lDP's document, so later
        ' reads find it through the template.
        Dim lNode As XmlElement = lT.InjectMDItem(lDP.DocumentElement)
        Assert.Same(lT.CurrentBIXML, lNode.OwnerDocument)
        Assert.Equal("DP_9", String.Join(",", lT.DataProvider.Cast(Of XmlElement).Select(Function(e) e.GetAttribute("name"))))
        ' The first call creates TEMPLATE_PARAMETERS in the extracts and registers its key. The
        ' second call returns that same node instead of creating another.
        Dim lTP As XmlElement = lT.GetTemplateParametersCreating()
        Assert.Same(lT.CurrentBIXML, lTP.OwnerDocument)
        Assert.Same(lTP, lT.GetTemplateParametersCreating())
        Assert.Same(lTP, lT.GetItemTag("TEMPLATE_PARAMETERS"))
        Assert.True(lHost.Split.IsPresentItem("item:TEMPLATE_PARAMETERS"))

        Dim lBack As BExXMLDoc = lHost.Back()
        ' The injected data provider and the created parameters come back after T1 in the body, in
        ' the order they were added.
        Assert.Equal("T1,DP_9,TEMPLATE_PARAMETERS", Names(lBack, "/*/h:html/h:body/*"))
    End Sub

    <Fact>
    Public Sub AlignNodesDropsObjectsWhoseElementTheAssignedDocumentLacks()
        Dim lHost As Host = MakeHost(cTemplate)
        lHost.Listen()
        lHost.Delete("item:C1")
        lHost.Delete("data_provider:DP_1")
        ' A data provider goes at once; the item stays while the snapshot taken when the document
        ' was assigned still shows it.
        lHost.Split.AlignNodes()
        Assert.Equal({"dp DP_1", "dps"}, lHost.Events)
        Assert.True(lHost.Split.IsPresentItem("item:C1"))

        ' Assigning a document rebuilt from the current HTML takes a new snapshot without C1. Only
        ' then does AlignNodes drop C1, raising the singular event and then the plural one.
        lHost.Split.HTMLDocument = New mshtml.HTMLDocumentClass(lHost.Doc.documentElement.outerHTML)
        lHost.Split.AlignNodes()
        Assert.Equal({"dp DP_1", "dps", "item C1", "items"}, lHost.Events)
        Assert.False(lHost.Split.IsPresentItem("item:C1"))
        Assert.Null(lHost.Template.GetItemTag("C1"))
        Assert.Equal(0, lHost.Template.DataProvider.Count)
        ' G1 lost its child C1 but stays, since its own element is still in the document.
        Assert.True(lHost.Split.IsPresentItem("item:G1"))

        Dim lBack As BExXMLDoc = lHost.Back()
        Assert.Equal("G1,T1,TI1,C9,TEMPLATE_PARAMETERS", Names(lBack, "//bi:item"))
        Assert.Null(lBack.SelectSingleNode("//bi:data_provider", BINamespaceManager.xmlnsmgr))
    End Sub

    <Fact>
    Public Sub ADroppedElementIsTakenIntoTheExtractsUnderAFreshKey()
        Dim lHost As Host = MakeHost(cTemplate)
        ' The pack of a new chart, encoded as a host drag would carry it. Its name NEW is not used
        ' as the key.
        Dim lPack As String = EscapingServices.EncStringUTF7("<bi:item type=""CHART"" name=""NEW"" " & cNS & "><bi:param name=""WIDTH"" value=""10""/></bi:item>")
        Dim lBody As mshtml.IHTMLElement = CType(lHost.Split.HTMLDocument, mshtml.IHTMLDocument2).body
        ' The host writes HTML, not XML: an entity XML lacks, an unquoted value, no end tags.
        lBody.innerHTML = lBody.innerHTML & "<p>a&nbsp;b<br><img id=drop SAPBWPACK='" & lPack & "'></p>"
        Dim lEl As mshtml.IHTMLElement = lHost.Doc.getElementById("drop")
        ' InjectandAssignItem reads the element's pack, gives the node a fresh 25-character name
        ' and sets the element's id to "SAPBWID:item:" plus that name, so the element and the
        ' extracts agree.
        Dim lNode As XmlElement = lHost.Split.InjectandAssignItem(lEl)
        Dim lKey As String = lNode.GetAttribute("name")
        Assert.Equal(25, lKey.Length)
        Assert.Equal("SAPBWID:item:" & lKey, lEl.id)
        Assert.True(lHost.Split.IsPresentItem("item:" & lKey))
        Assert.Same(lNode, lHost.Template.GetItemTag(lKey))
        Assert.Same(lHost.Template.CurrentBIXML, lNode.OwnerDocument)

        Dim lBack As BExXMLDoc = lHost.Back()
        ' In the rebuilt XML, the chart with WIDTH 10 again carries the name NEW from its pack,
        ' although the extracts key it under the fresh name.
        Assert.Equal("NEW", Names(lBack, "//bi:item[@type='CHART'][bi:param/@value='10']"))
        ' The &nbsp; entity becomes the character U+00A0 in the XML text, and the unclosed br
        ' becomes a proper child element of the paragraph.
        Assert.Equal("a" & ChrW(160) & "b", Value(lBack, "//h:p[h:br]/text()"))
    End Sub

    <Fact>
    Public Sub TestSplitWritesEachObjectOfTheTemplate()
        Dim lHost As Host = MakeHost(cTemplate)
        ' The trailing separator is needed because the file paths below are built by plain
        ' concatenation, for example lDir & "ex_item__C1".
        Dim lDir As String = Path.Combine(Path.GetTempPath(), "split_" & BExGUID.GetGuid25()) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(lDir)
        Try
            lHost.Split.testSplit(lDir, lHost.Template.XML)
            ' testSplit writes one file per object, named "ex_" plus the kind, two underscores and
            ' the name. The item file holds exactly the item's outer XML.
            Assert.Equal(lHost.Template.GetItemTag("C1").OuterXml, File.ReadAllText(lDir & "ex_item__C1"))
            Assert.Contains("QUERY_VIEW_DATA_PROVIDER", File.ReadAllText(lDir & "ex_data_provider__DP_1"))
            ' The log must not report any object as not found.
            Assert.DoesNotContain("not found", File.ReadAllText(lDir & "log.xml"))
        Finally
            ' The directory is deleted in Finally, so a failed assertion leaves no files behind.
            Directory.Delete(lDir, True)
        End Try
    End Sub
End Class
