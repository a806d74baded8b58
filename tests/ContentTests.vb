Imports System.Xml
Imports Xunit
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.wad.pageobjects
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.wad.WADServices
Imports DPKind = com.sap.bi.et.wad.wadconst.IWebDataProvider.EnumDataDPInitialStateType

''' <summary>Template content: queries, edits, data providers, item tags and large data.</summary>
Public Class ContentTests
    ''' <summary>
    ''' Opens the bisp root and binds the bi and h prefixes that every fragment in this class uses;
    ''' Template appends the matching closing tag.
    ''' </summary>
    Private Const cHead As String = "<bi:bisp xmlns:bi='" & BisP & "' xmlns:h='http://www.w3.org/1999/xhtml'>"

    ''' <summary>A registered template holding the generic form with this body content.</summary>
    Private Shared Function Template(ByVal iBody As String, Optional ByVal iOutside As String = "") As WebTemplate
        ' iOutside goes after the closing html tag but still inside the root, which is how a
        ' TEMPLATE_PARAMETERS item can sit outside the body.
        Return NewRegisteredTemplate(cHead & "<h:html><h:body>" & iBody & "</h:body></h:html>" & iOutside & "</bi:bisp>")
    End Function

    ''' <summary>A library item of that type, registered under a unique name.</summary>
    Private Shared Function RegisteredLibItem(ByVal iType As String) As WebLibItem
        ' The library item element is built in its own document and has no name attribute; the
        ' name is passed to the WebLibItem constructor instead.
        Dim lDoc As New BExXMLDoc
        lDoc.LoadXml("<bi:item xmlns:bi='" & BisP & "' type='" & iType & "' caption='From library'/>")
        ' This registers a new entry in the shared library registry, so each caller removes it
        ' again in its Finally block.
        Return WebLibItemFactory.AssureRegisteredAndAligned(New WebLibItem(lDoc.DocumentElement, UniqueName("LIB")))
    End Function

    <Fact>
    Public Sub QueriesOnALoadedTemplateFindItemsDataProvidersAndDefaults()
        ' The library item has to exist before the template is built, because T1 refers to it
        ' through its webitem attribute and UsedItems must resolve that reference.
        Dim lLib As WebLibItem = RegisteredLibItem("TABLE")
        Try
            Dim lT As WebTemplate = Template(
                "<bi:item type='CHART' name='C1'><bi:param name='DISPLAY_DATA_PROVIDER' value='DP_2'/></bi:item>" &
                "<bi:item type='TABLE' name='T1' webitem='" & lLib.TechName & "'><bi:param name='DISPLAY_DATA_PROVIDER' value='DP_2'/></bi:item>" &
                "<bi:data_provider type='STATIC_DATA_PROVIDER' name='DP_0'/>" &
                "<bi:data_provider type='SELECTOR_DATA_PROVIDER' name='DP_1'/>" &
                "<bi:data_provider type='QUERY_VIEW_DATA_PROVIDER' name='DP_2'/>",
                "<bi:item type='TEMPLATE_PARAMETERS' name='TP'/>")
            ' Items come back in document order, and TP counts even though it lies outside the
            ' body; data_provider elements are not among the item tags.
            Assert.Equal({"C1", "T1", "TP"}, lT.ItemTags.Cast(Of XmlElement).Select(Function(e) e.GetAttribute("name")).ToArray())
            ' T1 is the only item with a webitem attribute, so UsedItems(False) yields exactly the
            ' registered library item's node.
            Assert.Same(lLib.pNode, Assert.Single(lT.UsedItems(False)))
            ' The collection form is keyed by the library item's TechName.
            Assert.Same(lLib.pNode, lT.UsedItemsColl(False)(lLib.TechName))
            Assert.Equal(3, lT.DataProvider.Count)
            Assert.Equal("DP_1", lT.FindDataProvByName("DP_1").ID)
            Assert.Equal("TP", lT.GetItemTag("TEMPLATE_PARAMETERS").GetAttribute("name"))
            ' The template's property tag is the same element as its TEMPLATE_PARAMETERS item, not
            ' a copy.
            Assert.Same(lT.GetItemTag("TEMPLATE_PARAMETERS"), lT.PropertyTagNode)
            ' C1 and T1 both point DISPLAY_DATA_PROVIDER at DP_2, yet DP_2 appears once, so
            ' duplicate references collapse. DP_0 and DP_1 are referenced by no item and are left
            ' out.
            Assert.Equal({"DP_2"}, lT.UsedDataProvs)

            Dim lList As XmlDocument = lT.GetItemListDoc()
            ' 6 children: the three items C1, T1 and TP plus the three data providers.
            Assert.Equal(6, lList.DocumentElement.ChildNodes.Count)
            ' The icon path is built from the type. An item gets MDITEM/<type>/<type>_ICON.gif,
            ' while the data provider below gets MDITEM/<type>/<type>.gif without the _ICON
            ' suffix.
            Assert.Equal("MDITEM/CHART/CHART_ICON.gif", Sel(lList, "//bi:item[@name='C1']").GetAttribute("icongif"))
            Assert.Equal("MDITEM/SELECTOR_DATA_PROVIDER/SELECTOR_DATA_PROVIDER.gif", Sel(lList, "//bi:data_provider[@name='DP_1']").GetAttribute("icongif"))

            ' Without a remembered choice: the first provider of the kind.
            Assert.Equal("DP_0", lT.getDefaultDataProvider())
            ' With nothing remembered, the kinds DP, DS and DQ pick DP_0, DP_1 and DP_2 in this
            ' template, one for each provider type present.
            Assert.Equal({"DP_0", "DP_1", "DP_2"}, {lT.getDefaultDataProviderByType("DP"), lT.getDefaultDataProviderByType("DS"), lT.getDefaultDataProviderByType("DQ")})
            ' Names with "?", "%NV%" and empty names are not remembered.
            For Each lName As String In {"DP?", "%NV%", ""}
                lT.setDefaultDataProvider(lName)
                Assert.Equal("DP_0", lT.getDefaultDataProvider())
            Next
            ' DP_1 is a valid name that exists, so from here on it is remembered.
            lT.setDefaultDataProvider("DP_1")
            ' The remembered DP_1 is returned for the plain getter and for the DP and DS kinds. DQ
            ' gives an empty string rather than falling back to DP_2.
            Assert.Equal({"DP_1", "DP_1", "DP_1", ""}, {lT.getDefaultDataProvider(), lT.getDefaultDataProviderByType("DP"), lT.getDefaultDataProviderByType("DS"), lT.getDefaultDataProviderByType("DQ")})
            lT.setDefaultDataProvider("GONE")
            ' A remembered name that matches no provider gives an empty string. The rejected names
            ' above, by contrast, fell back to DP_0.
            Assert.Equal("", lT.getDefaultDataProvider())
        Finally
            ' Removing the entry keeps the shared registry from carrying this test's library item
            ' into later tests.
            WebLibItemFactory.RemoveWebLibItem(lLib)
        End Try
    End Sub

    <Fact>
    Public Sub EditsInjectCreateOnceAndRemoveWithEvents()
        Dim lT As WebTemplate = Template("<bi:item type='CHART' name='C1'/><bi:data_provider type='QUERY_VIEW_DATA_PROVIDER' name='DP_1'/>")
        Dim lNew As New BExXMLDoc
        lNew.LoadXml("<bi:item xmlns:bi='" & BisP & "' type='TABLE' name='T9'/>")
        ' InjectMDItem prepends the injected item to the body, ahead of C1, and returns the
        ' element that now sits in the template.
        Dim lInjected As XmlElement = lT.InjectMDItem(lNew.DocumentElement)
        Assert.Same(lInjected, Sel(lT.XML, "//h:body").FirstChild)

        Dim lParams As XmlElement = lT.GetTemplateParametersCreating()
        ' The parameters element is created only when none exists, so a second call returns the
        ' same element.
        Assert.Same(lParams, lT.GetTemplateParametersCreating())
        ' The new parameters element is also placed first in the body, ahead of the T9 injected
        ' just before it.
        Assert.Same(lParams, Sel(lT.XML, "//h:body").FirstChild)

        ' Without a body, the root takes the new item first.
        Dim lBare As WebTemplate = NewRegisteredTemplate(cHead & "<bi:item type='CHART' name='C1'/></bi:bisp>")
        Dim lBareParams As XmlElement = lBare.GetTemplateParametersCreating()
        ' With no body present, the parameters element goes to the front of the root, ahead of C1.
        Assert.Same(lBare.XML.DocumentElement.FirstChild, lBareParams)

        Dim lEvents As New List(Of String)
        ' The handler's second argument is the removed element's name.
        AddHandler lT.ItemRemoved, Sub(s, n) lEvents.Add("item " & n)
        AddHandler lT.DataproviderRemoved, Sub(s, n) lEvents.Add("dp " & n)
        lT.RemoveItemTag(lT.FindItemTagNodeByName("C1"))
        lT.RemoveItemTag(Sel(lT.XML, "//bi:data_provider"))
        ' Passing the body element raises neither event, so only the item and the data provider
        ' show up in the list.
        lT.RemoveItemTag(Sel(lT.XML, "//h:body"))
        Assert.Equal({"item C1", "dp DP_1"}, lEvents.ToArray())
        ' Once removed, the name no longer resolves to an element.
        Assert.Null(lT.FindItemTagNodeByName("C1"))
    End Sub

    <Fact>
    Public Sub ControllerRenamesAlignReferencesByTheirMetadataKind()
        ' Each element has one reference parameter and one CAPTION parameter with the same text.
        ' This lets the test tell whether renaming follows the parameter's kind or rewrites any
        ' matching value.
        Dim lT As WebTemplate = Template(
            "<bi:item type='CHART' name='C1'><bi:param name='DATA_PROVIDER_REF' value='DP_1'/><bi:param name='CAPTION' value='DP_1'/></bi:item>" &
            "<bi:item type='GROUP' name='G1'><bi:param name='ITEM_REF' value='C1'/><bi:param name='CAPTION' value='C1'/></bi:item>" &
            "<bi:data_provider type='QUERY_VIEW_DATA_PROVIDER' name='DP_1'/>")
        ' The rename and announce calls are reached through the controller interface that
        ' WebTemplate implements.
        Dim lCalls As IWebTemplateControllerCalls = lT
        Dim lEvents As New List(Of String)
        ' The rename handlers receive the new name second and the old name third.
        AddHandler lT.DataproviderRenamed, Sub(e, n, o) lEvents.Add("dp " & o & ">" & n)
        AddHandler lT.ItemRenamed, Sub(e, n, o) lEvents.Add("item " & o & ">" & n)
        AddHandler lT.ItemAdded, Sub(s, e) lEvents.Add("added " & e.GetAttribute("name"))
        AddHandler lT.DataproviderAdded, Sub(s, e) lEvents.Add("added " & e.GetAttribute("name"))

        ' With alignment on, C1's DATA_PROVIDER_REF follows the new name DP_A, while its CAPTION
        ' holding the same text stays DP_1.
        lCalls.RenameDataprovider(Sel(lT.XML, "//bi:data_provider"), "DP_A", "DP_1", True)
        ' Likewise G1's ITEM_REF becomes CA, while its CAPTION stays C1.
        lCalls.RenameItem(lT.FindItemTagNodeByName("C1"), "CA", "C1", True)
        ' Without alignment only the element is renamed.
        lCalls.RenameItem(lT.FindItemTagNodeByName("G1"), "GA", "G1", False)
        ' The announce calls raise the Added events with the element itself, whose name attribute
        ' already holds the renamed value.
        lCalls.AnnounceNewItem(lT.FindItemTagNodeByName("GA"))
        lCalls.AnnounceNewDataprovider(Sel(lT.XML, "//bi:data_provider"))
        ' Events arrive in exactly the order of the calls, so each call raises its event before it
        ' returns.
        Assert.Equal({"dp DP_1>DP_A", "item C1>CA", "item G1>GA", "added GA", "added DP_A"}, lEvents.ToArray())
        Dim lChart As XmlElement = lT.FindItemTagNodeByName("CA")
        Assert.Equal("DP_A", PV(lChart, "DATA_PROVIDER_REF"))
        Assert.Equal("DP_1", PV(lChart, "CAPTION"))
        Dim lGroup As XmlElement = lT.FindItemTagNodeByName("GA")
        Assert.Equal("CA", PV(lGroup, "ITEM_REF"))
        Assert.Equal("C1", PV(lGroup, "CAPTION"))

        ' UpdateItemAndDataproviderReferences goes by the parameter name, outside the element.
        Dim lDP As XmlElement = Sel(lT.XML, "//bi:data_provider")
        lDP.SetAttribute("name", "DP_B")
        ' The element already carries DP_B; given the old name DP_A, the call rewrites C1's
        ' reference and returns True.
        Assert.True(lT.UpdateItemAndDataproviderReferences(lDP, "DP_A"))
        Assert.Equal("DP_B", PV(lChart, "DATA_PROVIDER_REF"))
        ' Nothing changes while the old name is still carried twice.
        lT.InjectMDItem(lDP).SetAttribute("name", "DP_B")
        lT.InjectMDItem(lDP).SetAttribute("name", "DP_B")
        lDP.SetAttribute("name", "DP_C")
        ' With DP_B still held by the injected elements, the call returns False and C1 keeps
        ' pointing at DP_B.
        Assert.False(lT.UpdateItemAndDataproviderReferences(lDP, "DP_B"))
        Assert.Equal("DP_B", PV(lChart, "DATA_PROVIDER_REF"))
    End Sub

    <Fact>
    Public Sub NameChecksReportDuplicatesEmptyNamesAndProposeUniqueOnes()
        ' The fixture covers a duplicate CHART_1, a T1 both inside an include item and at body
        ' level, an empty name, the name "??", and a duplicate DP_1.
        Dim lT As WebTemplate = Template(
            "<bi:item type='CHART' name='CHART_1'/><bi:item type='CHART' name='CHART_1'/>" &
            "<bi:item type='TEMPLATE_INCLUDE_ITEM' name='INC'><bi:item type='TABLE' name='T1'/></bi:item><bi:item type='TABLE' name='T1'/>" &
            "<bi:item type='TABLE' name=''/><bi:item type='TABLE' name='??'/>" &
            "<bi:data_provider type='QUERY_VIEW_DATA_PROVIDER' name='DP_1'/><bi:data_provider type='QUERY_VIEW_DATA_PROVIDER' name='DP_1'/>")
        Dim lBad As ArrayList = lT.CheckItemAndDataproviderNamesAllowed()
        ' The two T1 differ by the include item, so neither is reported.
        Assert.Equal({"", "??", "CHART_1", "CHART_1", "DP_1", "DP_1"}, lBad.Cast(Of XmlElement).Select(Function(e) e.GetAttribute("name")).OrderBy(Function(n) n, StringComparer.Ordinal).ToArray())

        Dim lChart As XmlElement = lT.FindItemTagNodeByName("CHART_1")
        ' CHART_1 is taken, so the proposal uses the type as prefix with the next number: CHART_2.
        Assert.Equal("CHART_2", lT.CreateUniqueSensefulItemOrDpName(lChart))
        lChart.SetAttribute("webitem", "X")
        ' Once the element has a webitem attribute, the prefix comes from that instead of the
        ' type, giving WEBITEM_1.
        Assert.Equal("WEBITEM_1", lT.CreateUniqueSensefulItemOrDpName(lChart))
        ' Data providers get the prefix DATA_PROVIDER_ whatever their type; no such name exists
        ' yet, so the number is 1.
        Assert.Equal("DATA_PROVIDER_1", lT.CreateUniqueSensefulItemOrDpName(Sel(lT.XML, "//bi:data_provider")))

        ' T1 is held by two items, so the name is not unique.
        Assert.False(lT.IsUniqueName(WADsBIXDoc.EnumNameType.Item, "T1"))
        ' The Item check ignores data providers, so DP_1 counts as unique among items.
        Assert.True(lT.IsUniqueName(WADsBIXDoc.EnumNameType.Item, "DP_1"))
        ' Passing INC's own element excludes it from the count, so its own name stays unique.
        Assert.True(lT.IsUniqueName(WADsBIXDoc.EnumNameType.Item, "INC", lT.FindItemTagNodeByName("INC")))
        ' Excluding one DP_1 still leaves the other copy, so the name is not unique.
        Assert.False(lT.IsUniqueName(WADsBIXDoc.EnumNameType.DataProvider, "DP_1", Sel(lT.XML, "//bi:data_provider")))
        ' The shared generator works straight on the document and gives the same CHART_2 as the
        ' template method.
        Assert.Equal("CHART_2", WADsBIXDoc.GenerateInitialName(lT.XML, WADsBIXDoc.EnumNameType.Item, "CHART"))
    End Sub

    <Fact>
    Public Sub DataProviderKindsKeepTheirNamesTextsAndDescriptions()
        Dim lT As WebTemplate = Template("<bi:data_provider type='QUERY_VIEW_DATA_PROVIDER' name='DP_1'>" &
            "<bi:param name='INITIAL_STATE' type='CHOICE' value='QUERY'><bi:param name='QUERY' value='ZQ1' text='Sales'/></bi:param></bi:data_provider>")
        Dim lDP As WebDataProvider = CType(lT.FindDataProvByName("DP_1"), WebDataProvider)
        ' The technical name comes from the value of the nested QUERY parameter and Text from its
        ' text attribute. The tooltip and the description both start with the provider's name.
        Assert.Equal({"ZQ1", "Sales", "DP_1 Query: ZQ1", "DP_1 Query"}, {lDP.TechnicalName, lDP.Text, lDP.ToolTipLongText, lDP.TypeDescription})
        Assert.True(lDP.ViewIsInitialized())

        ' Each value holds four entries: the state parameter's name, its value, the tooltip after
        ' the provider name (where N is the technical name), and the type description.
        Dim lKinds As New Dictionary(Of DPKind, String()) From {
            {DPKind.QUERY, {"INITIAL_STATE", "QUERY", "Query: N", "Query"}},
            {DPKind.VIEW, {"INITIAL_STATE", "VIEW", "View: N", "View"}},
            {DPKind.INFOPROVIDER, {"INITIAL_STATE", "INFOPROVIDER", "InfoProvider: N", "InfoProvider"}},
            {DPKind.FILTER_QUERY, {"SELECTOR_INITIAL_STATE", "QUERY", "Filter: Query: N", "Filter (Query)"}},
            {DPKind.FILTER_SELECTIONOBJECT, {"SELECTOR_INITIAL_STATE", "SELECTION_OBJECT", "Filter: Selection Object: N", "Filter (Selection Object)"}},
            {DPKind.FILTER_INFOPROVIDER, {"SELECTOR_INITIAL_STATE", "INFOPROVIDER", "Filter: InfoProvider: N", "Filter (InfoProvider)"}},
            {DPKind.FILTER_VIEW, {"SELECTOR_INITIAL_STATE", "SELECTOR_VIEW", "Filter: Selector View: N", "Filter (Selector View)"}},
            {DPKind.FILTER_NAMED_PROPERTY_LIST, {"SELECTOR_INITIAL_STATE", "NAMED_PROPERTY_LIST", "Filter: Property List", "Filter (Named Property List)"}},
            {DPKind.FILTER_EMPTY, {"SELECTOR_INITIAL_STATE", "EMPTY", "Filter: Empty", "Filter (Empty)"}}}
        For Each lKind As KeyValuePair(Of DPKind, String()) In lKinds
            ' Switching the kind replaces the state element, so after each switch the provider has
            ' exactly one child.
            lDP.InitialStateType = lKind.Key
            lDP.TechnicalName = "N"
            lDP.Text = "Text"
            Assert.Equal(lKind.Key, lDP.InitialStateType)
            Dim lState As XmlElement = Assert.Single(lDP.pNode.ChildNodes.Cast(Of XmlElement))
            Assert.Equal({lKind.Value(0), lKind.Value(1), "CHOICE"}, {lState.GetAttribute("name"), lState.GetAttribute("value"), lState.GetAttribute("type")})
            ' lHolds is false only for the named property list and empty kinds. There the setters
            ' keep nothing, both reads give an empty string, and the view counts as not
            ' initialized.
            Dim lHolds As Boolean = lKind.Value(2).EndsWith(": N")
            Assert.Equal(If(lHolds, "N", ""), lDP.TechnicalName)
            Assert.Equal(If(lHolds, "Text", ""), lDP.Text)
            Assert.Equal(lHolds, lDP.ViewIsInitialized())
            ' The technical name is stored in a nested parameter named after the state's value;
            ' for example, the VIEW state holds bi:param name='VIEW' value='N'.
            If lHolds Then Assert.Equal("N", Sel(lState, "bi:param[@name='" & lKind.Value(1) & "']").GetAttribute("value"))
            Assert.Equal("DP_1 " & lKind.Value(2), lDP.ToolTipLongText)
            Assert.Equal("DP_1 " & lKind.Value(3), lDP.TypeDescription)
        Next

        ' A technical name prunes the other objects of the state; %NV% counts as not initialized.
        lDP.InitialStateType = DPKind.VIEW
        lDP.TechnicalName = "V1"
        ' This adds a stray QUERY parameter inside the VIEW state, so the next setter can be seen
        ' pruning it.
        WADsBIXDoc.Simple.getParameterNodeCreating(CType(lDP.pNode.FirstChild, XmlElement), "QUERY")
        lDP.TechnicalName = "%NV%"
        Assert.Equal({"VIEW"}, lDP.pNode.FirstChild.ChildNodes.Cast(Of XmlElement).Select(Function(e) e.GetAttribute("name")).ToArray())
        Assert.False(lDP.ViewIsInitialized())

        lDP.Clear()
        ' Clear sets the kind back to QUERY and empties the technical name.
        Assert.Equal({DPKind.QUERY.ToString(), ""}, {lDP.InitialStateType.ToString(), lDP.TechnicalName})
        lDP.TechnicalName = "ZQ2"
        lDP.DataProviderType = "SELECTOR_DATA_PROVIDER"
        ' Changing the provider type drops every child, including the ZQ2 state just written.
        Assert.False(lDP.pNode.HasChildNodes)
        Assert.Equal("SELECTOR_DATA_PROVIDER", lDP.DataProviderType)
        lDP.ID = "DP_9"
        ' Setting ID renames the element, so a lookup by the new name finds the same node.
        Assert.Same(lDP.pNode, CType(lT.FindDataProvByName("DP_9"), WebDataProvider).pNode)
    End Sub

    <Fact>
    Public Sub ItemTagsReachTheirDataProviderLibraryItemAndTemplate()
        Dim lLib As WebLibItem = RegisteredLibItem("CHART")
        Try
            ' C1 references DP_1, T1 names the registered library item, and X1 has no type and
            ' names a library item that was never registered.
            Dim lT As WebTemplate = Template("<bi:item type='CHART' name='C1'><bi:param name='DATA_PROVIDER_REF' value='DP_1'/></bi:item>" &
                "<bi:item type='TABLE' name='T1' webitem='" & lLib.TechName & "'/><bi:item name='X1' webitem='NO_SUCH_LIB'/>" &
                "<bi:data_provider type='QUERY_VIEW_DATA_PROVIDER' name='DP_1'/><bi:data_provider type='QUERY_VIEW_DATA_PROVIDER' name='DP_2'/>")
            Dim lC1 As XmlElement = lT.FindItemTagNodeByName("C1")
            Dim lT1 As XmlElement = lT.FindItemTagNodeByName("T1")
            Dim lX1 As XmlElement = lT.FindItemTagNodeByName("X1")
            Assert.Equal("DP_1", WebItemTag.DataProv(lC1).ID)
            ' The setter writes the provider's name into the value of the node that DPNameNode
            ' returns.
            WebItemTag.DataProv(lC1) = lT.FindDataProvByName("DP_2")
            Assert.Equal("DP_2", WebItemTag.DPNameNode(lC1).GetAttribute("value"))
            WebItemTag.DataProv(lC1) = Nothing
            Assert.Null(WebItemTag.DataProv(lC1))
            ' Clearing the provider keeps the reference node and leaves its value empty.
            Assert.Equal("", WebItemTag.DPNameNode(lC1).GetAttribute("value"))
            WebItemTag.DPNameNode(lC1).SetAttribute("value", "DP'1")
            ' A value that names no provider, here one containing an apostrophe, resolves to
            ' Nothing.
            Assert.Null(WebItemTag.DataProv(lC1))
            ' Reading the name node of an item without one adds a %NV% reference.
            Assert.Equal("%NV%", WebItemTag.DPNameNode(lT1).GetAttribute("value"))
            Assert.Null(WebItemTag.DataProv(lT1))

            ' LibItem resolves the webitem attribute to the registered node; X1's unregistered
            ' name makes hasLibItem false.
            Assert.Same(lLib.pNode, WebItemTag.LibItem(lT1))
            Assert.True(WebItemTag.hasLibItem(lT1))
            Assert.False(WebItemTag.hasLibItem(lX1))
            ' T1, the only item with a resolvable library item, gets a suffix after its name; C1
            ' and X1 give just the name.
            Assert.Equal({"T1(01)", "C1", "X1"}, {WebItemTag.DebugText(lT1), WebItemTag.DebugText(lC1), WebItemTag.DebugText(lX1)})
            WebItemTag.LibItem(lX1) = lLib.pNode
            ' Assigning a library node writes its TechName into webitem, and assigning Nothing
            ' removes the attribute altogether.
            Assert.Equal(lLib.TechName, lX1.GetAttribute("webitem"))
            WebItemTag.LibItem(lX1) = Nothing
            Assert.False(lX1.HasAttribute("webitem"))

            WebItemTag.CopyAttrCollFromLibItem(lC1, lLib.pNode)
            ' Copying from the library item brings over caption and type but keeps the item's own
            ' name and adds no webitem attribute.
            Assert.Equal({"C1", "From library", "CHART"}, {WebItemTag.Name(lC1), lC1.GetAttribute("caption"), lC1.GetAttribute("type")})
            Assert.False(lC1.HasAttribute("webitem"))
            WebItemTag.Name(lC1) = "C2"
            Assert.Equal("C2", lC1.GetAttribute("name"))

            ' Equality holds for the same element found again, but not for another item.
            Assert.True(WebItemTag.ItemTagEquals(lC1, lT.FindItemTagNodeByName("C2")))
            Assert.False(WebItemTag.ItemTagEquals(lC1, lT1))
            ' An element with the same name and type in another template is not equal, and neither
            ' is Nothing.
            Assert.False(WebItemTag.ItemTagEquals(lC1, Template("<bi:item type='CHART' name='C2'/>").FindItemTagNodeByName("C2")))
            Assert.False(WebItemTag.ItemTagEquals(lC1, Nothing))
            ' A missing type attribute and a Nothing element both give an empty type name, without
            ' an exception.
            Assert.Equal({"CHART", "", ""}, {WebItemTag.GetItemTypeName(lC1), WebItemTag.GetItemTypeName(lX1), WebItemTag.GetItemTypeName(Nothing)})
            ' Template leads from an item element back to the WebTemplate that owns it.
            Assert.Same(lT, WebItemTag.Template(lC1))
        Finally
            WebLibItemFactory.RemoveWebLibItem(lLib)
        End Try
    End Sub

    <Fact>
    Public Sub LargeDataIsExtractedUnderSharedKeysAndInjectedBack()
        Const cSettings As String = "<bi:settings><bi:type value=""PIE"" /></bi:settings>"
        ' CHART_SETTINGS and XML_CONTENT hold identical child markup, TEXT_CONTENT holds escaped
        ' markup in its value, and EXPRESSION and CAPTION hold plain text.
        Dim lT As WebTemplate = Template("<bi:item type='CHART' name='C1'>" &
            "<bi:param name='CHART_SETTINGS'>" & cSettings & "</bi:param><bi:param name='XML_CONTENT'>" & cSettings & "</bi:param>" &
            "<bi:param name='TEXT_CONTENT' value='&lt;b&gt;Hi&lt;/b&gt;'/><bi:param name='EXPRESSION' value='A+B'/><bi:param name='CAPTION' value='Plain'/></bi:item>")
        Dim lItem As XmlElement = lT.FindItemTagNodeByName("C1")
        ' The serialized document from before any extraction is the yardstick for the round trips
        ' below.
        Dim lOriginal As String = lT.XML.OuterXml
        Dim P As Func(Of String, XmlElement) = Function(n) WADsBIXDoc.Simple.getParameterNode(lItem, n)
        WADsLargeData.extractLargeData(lT.XML)
        ' Extraction moves the child markup into the store and leaves a key in the value
        ' attribute.
        Dim lKey As String = PV(lItem, "CHART_SETTINGS")
        Assert.True(WADsLargeData.isKey(lKey))
        Assert.False(P("CHART_SETTINGS").HasChildNodes)
        ' Identical content is stored once, so XML_CONTENT gets the same key as CHART_SETTINGS.
        Assert.Equal(lKey, PV(lItem, "XML_CONTENT"))
        ' TEXT_CONTENT and EXPRESSION are moved into the store as well, and reading them back
        ' gives the unescaped text; CAPTION keeps its literal value.
        Assert.Equal("<b>Hi</b>", WADsLargeData.getLargeData(PV(lItem, "TEXT_CONTENT")))
        Assert.Equal("A+B", WADsLargeData.getLargeData(PV(lItem, "EXPRESSION")))
        Assert.Equal("Plain", PV(lItem, "CAPTION"))
        ' A second extraction keeps the keys it finds.
        WADsLargeData.extractLargeData(lT.XML)
        WADsLargeData.injectLargeData(lT.XML)
        ' After a second extraction, one injection still restores the exact original string.
        Assert.Equal(lOriginal, lT.XML.OuterXml)

        ' An attached element is found through the document; a detached one is walked itself.
        Dim lNode As XmlNode = P("TEXT_CONTENT")
        ' Extraction can also be run on a single parameter element; only TEXT_CONTENT gets a key
        ' here.
        WADsLargeData.extractLargeData(lNode)
        ' The clone is taken while TEXT_CONTENT holds a key. Because the clone is not in the
        ' document, it still holds the key after lItem is injected.
        Dim lDetached As XmlElement = CType(lItem.CloneNode(True), XmlElement)
        WADsLargeData.injectLargeData(lItem)
        Assert.Equal(lOriginal, lT.XML.OuterXml)
        Assert.True(WADsLargeData.isKey(PV(lDetached, "TEXT_CONTENT")))
        ' The clone's first child is CHART_SETTINGS, not TEXT_CONTENT, yet injecting from it
        ' restores TEXT_CONTENT in the clone.
        WADsLargeData.injectLargeData(CType(lDetached.FirstChild, XmlElement))
        Assert.Equal("<b>Hi</b>", PV(lDetached, "TEXT_CONTENT"))

        ' extractKey returns the key from the form that getHTMLKey builds. It gives an empty
        ' string for a bare string, and for the prefix with nothing after it.
        Assert.Equal({"K1", "", ""}, {WADsLargeData.extractKey(WADsLargeData.getHTMLKey("K1")), WADsLargeData.extractKey("K1"), WADsLargeData.extractKey("biLargeData:")})

        WADsLargeData.setLargeParameter(lItem, "TEXT_CONTENT", "<i>new</i>")
        ' The value set through the store reads back as given; a parameter that does not exist
        ' yields the default "D".
        Assert.Equal("<i>new</i>", WADsLargeData.getLargeParameterValueOrDefault(lItem, "TEXT_CONTENT", Nothing, "D"))
        Assert.Equal("D", WADsLargeData.getLargeParameterValueOrDefault(lItem, "MISSING", Nothing, "D"))
        ' Read on its own, the stored markup carries the bi namespace declaration on its root
        ' element.
        Assert.Equal(cSettings.Replace("<bi:settings>", "<bi:settings xmlns:bi=""" & BisP & """>"), WADsLargeData.getLargeParameterValue(P("CHART_SETTINGS"), "D"))

        ' XML content: an undeclared prefix is bound to the namespace given; reading it back drops the prefix.
        WADsLargeData.setParameterXMLContent(P("CHART_SETTINGS"), "<c:chart><c:type>BAR</c:type></c:chart>", "c", "urn:chart")
        Assert.True(WADsLargeData.isKey(PV(lItem, "CHART_SETTINGS")))
        Assert.False(P("CHART_SETTINGS").HasChildNodes)
        Dim lBack As New XmlDocument
        lBack.LoadXml(WADsLargeData.getParamValueXMLContent(P("CHART_SETTINGS"), "urn:chart"))
        ' Read back for urn:chart, the root has no prefix but keeps the namespace URI and its
        ' text.
        Assert.Equal({"chart", "", "urn:chart", "BAR"}, {lBack.DocumentElement.LocalName, lBack.DocumentElement.Prefix, lBack.DocumentElement.NamespaceURI, lBack.DocumentElement.InnerText})
        WADsLargeData.setParameterXMLContent(P("CAPTION"), "", "c", "urn:chart")
        ' Empty content leaves the parameter with neither a value attribute nor children, and
        ' reading it gives an empty string.
        Assert.False(P("CAPTION").HasAttribute("value") OrElse P("CAPTION").HasChildNodes)
        Assert.Equal("", WADsLargeData.getParamValueXMLContent(P("CAPTION"), "urn:chart"))
    End Sub
End Class
