Imports System.Xml
Imports Xunit
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.wad.pageobjects
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.wad.WADServices
Imports DPKind = com.sap.bi.et.wad.wadconst.IWebDataProvider.EnumDataDPInitialStateType

''' <summary>Template content: queries, edits, data providers, item tags and large data (issue 4).</summary>
Public Class ContentTests
    Private Const cHead As String = "<bi:bisp xmlns:bi='" & BisP & "' xmlns:h='http://www.w3.org/1999/xhtml'>"

    ''' <summary>A registered template holding the generic form with this body content.</summary>
    Private Shared Function Template(ByVal iBody As String, Optional ByVal iOutside As String = "") As WebTemplate
        Return NewRegisteredTemplate(cHead & "<h:html><h:body>" & iBody & "</h:body></h:html>" & iOutside & "</bi:bisp>")
    End Function

    Private Shared Function Sel(ByVal iNode As XmlNode, ByVal iXPath As String) As XmlElement
        Return CType(iNode.SelectSingleNode(iXPath, BINamespaceManager.xmlnsmgr), XmlElement)
    End Function

    ''' <summary>A library item of that type, registered under a unique name.</summary>
    Private Shared Function RegisteredLibItem(ByVal iType As String) As WebLibItem
        Dim lDoc As New BExXMLDoc
        lDoc.LoadXml("<bi:item xmlns:bi='" & BisP & "' type='" & iType & "' caption='From library'/>")
        Return WebLibItemFactory.AssureRegisteredAndAligned(New WebLibItem(lDoc.DocumentElement, UniqueName("LIB")))
    End Function

    <Fact>
    Public Sub QueriesOnALoadedTemplateFindItemsDataProvidersAndDefaults()
        Dim lLib As WebLibItem = RegisteredLibItem("TABLE")
        Try
            Dim lT As WebTemplate = Template(
                "<bi:item type='CHART' name='C1'><bi:param name='DISPLAY_DATA_PROVIDER' value='DP_2'/></bi:item>" &
                "<bi:item type='TABLE' name='T1' webitem='" & lLib.TechName & "'><bi:param name='DISPLAY_DATA_PROVIDER' value='DP_2'/></bi:item>" &
                "<bi:data_provider type='STATIC_DATA_PROVIDER' name='DP_0'/>" &
                "<bi:data_provider type='SELECTOR_DATA_PROVIDER' name='DP_1'/>" &
                "<bi:data_provider type='QUERY_VIEW_DATA_PROVIDER' name='DP_2'/>",
                "<bi:item type='TEMPLATE_PARAMETERS' name='TP'/>")
            Assert.Equal({"C1", "T1", "TP"}, lT.ItemTags.Cast(Of XmlElement).Select(Function(e) e.GetAttribute("name")).ToArray())
            Assert.Same(lLib.pNode, Assert.Single(lT.UsedItems(False)))
            Assert.Same(lLib.pNode, lT.UsedItemsColl(False)(lLib.TechName))
            Assert.Equal(3, lT.DataProvider.Count)
            Assert.Equal("DP_1", lT.FindDataProvByName("DP_1").ID)
            Assert.Null(lT.FindDataProvByName("DP_9"))
            Assert.Equal("CHART", lT.FindItemTagNodeByName("C1").GetAttribute("type"))
            Assert.Equal("TP", lT.GetItemTag("TEMPLATE_PARAMETERS").GetAttribute("name"))
            Assert.Null(lT.GetItemTag("TP_X"))
            Assert.Same(lT.GetItemTag("TEMPLATE_PARAMETERS"), lT.PropertyTagNode)
            Assert.Equal({"DP_2"}, lT.UsedDataProvs)

            Dim lList As XmlDocument = lT.GetItemListDoc()
            Assert.Equal(6, lList.DocumentElement.ChildNodes.Count)
            Assert.Equal("MDITEM/CHART/CHART_ICON.gif", Sel(lList, "//bi:item[@name='C1']").GetAttribute("icongif"))
            Assert.Equal("MDITEM/SELECTOR_DATA_PROVIDER/SELECTOR_DATA_PROVIDER.gif", Sel(lList, "//bi:data_provider[@name='DP_1']").GetAttribute("icongif"))

            ' Without a remembered choice: the first provider of the kind.
            Assert.Equal("DP_0", lT.getDefaultDataProvider())
            Assert.Equal({"DP_0", "DP_1", "DP_2"}, {lT.getDefaultDataProviderByType("DP"), lT.getDefaultDataProviderByType("DS"), lT.getDefaultDataProviderByType("DQ")})
            ' Names with "?", "%NV%" and empty names are not remembered.
            For Each lName As String In {"DP?", "%NV%", ""}
                lT.setDefaultDataProvider(lName)
                Assert.Equal("DP_0", lT.getDefaultDataProvider())
            Next
            lT.setDefaultDataProvider("DP_1")
            Assert.Equal({"DP_1", "DP_1", "DP_1", ""}, {lT.getDefaultDataProvider(), lT.getDefaultDataProviderByType("DP"), lT.getDefaultDataProviderByType("DS"), lT.getDefaultDataProviderByType("DQ")})
            lT.setDefaultDataProvider("GONE")
            Assert.Equal("", lT.getDefaultDataProvider())
        Finally
            WebLibItemFactory.RemoveWebLibItem(lLib)
        End Try
    End Sub

    <Fact>
    Public Sub EditsInjectCreateOnceAndRemoveWithEvents()
        Dim lT As WebTemplate = Template("<bi:item type='CHART' name='C1'/><bi:data_provider type='QUERY_VIEW_DATA_PROVIDER' name='DP_1'/>")
        Dim lNew As New BExXMLDoc
        lNew.LoadXml("<bi:item xmlns:bi='" & BisP & "' type='TABLE' name='T9'/>")
        Dim lInjected As XmlElement = lT.InjectMDItem(lNew.DocumentElement)
        Assert.Same(lT.XML, lInjected.OwnerDocument)
        Assert.Same(lInjected, Sel(lT.XML, "//h:body").FirstChild)

        Dim lParams As XmlElement = lT.GetTemplateParametersCreating()
        Assert.Same(lParams, lT.GetTemplateParametersCreating())
        Assert.Same(lParams, Sel(lT.XML, "//h:body").FirstChild)
        Assert.Equal(1, lT.XML.SelectNodes("//bi:item[@type='TEMPLATE_PARAMETERS']", BINamespaceManager.xmlnsmgr).Count)

        ' Without a body, the root takes the new item first.
        Dim lBare As WebTemplate = NewRegisteredTemplate(cHead & "<bi:item type='CHART' name='C1'/></bi:bisp>")
        Dim lBareParams As XmlElement = lBare.GetTemplateParametersCreating()
        Assert.Same(lBare.XML.DocumentElement.FirstChild, lBareParams)

        Dim lEvents As New List(Of String)
        AddHandler lT.ItemRemoved, Sub(s, n) lEvents.Add("item " & n)
        AddHandler lT.DataproviderRemoved, Sub(s, n) lEvents.Add("dp " & n)
        lT.RemoveItemTag(lT.FindItemTagNodeByName("C1"))
        lT.RemoveItemTag(Sel(lT.XML, "//bi:data_provider"))
        lT.RemoveItemTag(Sel(lT.XML, "//h:body"))
        Assert.Equal({"item C1", "dp DP_1"}, lEvents.ToArray())
        Assert.Null(lT.FindItemTagNodeByName("C1"))
        Assert.Null(lT.FindDataProvByName("DP_1"))
    End Sub

    <Fact>
    Public Sub ControllerRenamesAlignReferencesByTheirMetadataKind()
        Dim lT As WebTemplate = Template(
            "<bi:item type='CHART' name='C1'><bi:param name='DATA_PROVIDER_REF' value='DP_1'/><bi:param name='CAPTION' value='DP_1'/></bi:item>" &
            "<bi:item type='GROUP' name='G1'><bi:param name='ITEM_REF' value='C1'/><bi:param name='CAPTION' value='C1'/></bi:item>" &
            "<bi:data_provider type='QUERY_VIEW_DATA_PROVIDER' name='DP_1'/>")
        Dim lCalls As IWebTemplateControllerCalls = lT
        Dim lEvents As New List(Of String)
        AddHandler lT.DataproviderRenamed, Sub(e, n, o) lEvents.Add("dp " & o & ">" & n)
        AddHandler lT.ItemRenamed, Sub(e, n, o) lEvents.Add("item " & o & ">" & n)
        AddHandler lT.ItemAdded, Sub(s, e) lEvents.Add("added " & e.GetAttribute("name"))
        AddHandler lT.DataproviderAdded, Sub(s, e) lEvents.Add("added " & e.GetAttribute("name"))

        lCalls.RenameDataprovider(Sel(lT.XML, "//bi:data_provider"), "DP_A", "DP_1", True)
        lCalls.RenameItem(lT.FindItemTagNodeByName("C1"), "CA", "C1", True)
        ' Without alignment only the element is renamed.
        lCalls.RenameItem(lT.FindItemTagNodeByName("G1"), "GA", "G1", False)
        lCalls.AnnounceNewItem(lT.FindItemTagNodeByName("GA"))
        lCalls.AnnounceNewDataprovider(Sel(lT.XML, "//bi:data_provider"))
        Assert.Equal({"dp DP_1>DP_A", "item C1>CA", "item G1>GA", "added GA", "added DP_A"}, lEvents.ToArray())
        Dim lChart As XmlElement = lT.FindItemTagNodeByName("CA")
        Assert.Equal("DP_A", Sel(lChart, "bi:param[@name='DATA_PROVIDER_REF']").GetAttribute("value"))
        Assert.Equal("DP_1", Sel(lChart, "bi:param[@name='CAPTION']").GetAttribute("value"))
        Dim lGroup As XmlElement = lT.FindItemTagNodeByName("GA")
        Assert.Equal("CA", Sel(lGroup, "bi:param[@name='ITEM_REF']").GetAttribute("value"))
        Assert.Equal("C1", Sel(lGroup, "bi:param[@name='CAPTION']").GetAttribute("value"))

        ' UpdateItemAndDataproviderReferences goes by the parameter name, outside the element.
        Dim lDP As XmlElement = Sel(lT.XML, "//bi:data_provider")
        lDP.SetAttribute("name", "DP_B")
        Assert.True(lT.UpdateItemAndDataproviderReferences(lDP, "DP_A"))
        Assert.Equal("DP_B", Sel(lChart, "bi:param[@name='DATA_PROVIDER_REF']").GetAttribute("value"))
        ' Nothing changes while the old name is still carried twice.
        lT.InjectMDItem(lDP).SetAttribute("name", "DP_B")
        lT.InjectMDItem(lDP).SetAttribute("name", "DP_B")
        lDP.SetAttribute("name", "DP_C")
        Assert.False(lT.UpdateItemAndDataproviderReferences(lDP, "DP_B"))
        Assert.Equal("DP_B", Sel(lChart, "bi:param[@name='DATA_PROVIDER_REF']").GetAttribute("value"))
    End Sub

    <Fact>
    Public Sub NameChecksReportDuplicatesEmptyNamesAndProposeUniqueOnes()
        Dim lT As WebTemplate = Template(
            "<bi:item type='CHART' name='CHART_1'/><bi:item type='CHART' name='CHART_1'/>" &
            "<bi:item type='TEMPLATE_INCLUDE_ITEM' name='INC'><bi:item type='TABLE' name='T1'/></bi:item><bi:item type='TABLE' name='T1'/>" &
            "<bi:item type='TABLE' name=''/><bi:item type='TABLE' name='??'/>" &
            "<bi:data_provider type='QUERY_VIEW_DATA_PROVIDER' name='DP_1'/><bi:data_provider type='QUERY_VIEW_DATA_PROVIDER' name='DP_1'/>")
        Dim lBad As ArrayList = lT.CheckItemAndDataproviderNamesAllowed()
        ' The two T1 differ by the include item, so neither is reported.
        Assert.Equal({"", "??", "CHART_1", "CHART_1", "DP_1", "DP_1"}, lBad.Cast(Of XmlElement).Select(Function(e) e.GetAttribute("name")).OrderBy(Function(n) n, StringComparer.Ordinal).ToArray())

        Dim lChart As XmlElement = lT.FindItemTagNodeByName("CHART_1")
        Assert.Equal("CHART_2", lT.CreateUniqueSensefulItemOrDpName(lChart))
        lChart.SetAttribute("webitem", "X")
        Assert.Equal("WEBITEM_1", lT.CreateUniqueSensefulItemOrDpName(lChart))
        Assert.Equal("DATA_PROVIDER_1", lT.CreateUniqueSensefulItemOrDpName(Sel(lT.XML, "//bi:data_provider")))

        Assert.False(lT.IsUniqueName(WADsBIXDoc.EnumNameType.Item, "T1"))
        Assert.True(lT.IsUniqueName(WADsBIXDoc.EnumNameType.Item, "DP_1"))
        Assert.True(lT.IsUniqueName(WADsBIXDoc.EnumNameType.Item, "INC", lT.FindItemTagNodeByName("INC")))
        Assert.False(lT.IsUniqueName(WADsBIXDoc.EnumNameType.DataProvider, "DP_1", Sel(lT.XML, "//bi:data_provider")))
        Assert.Equal("TABLE_1", WADsBIXDoc.GenerateInitialName(lT.XML, WADsBIXDoc.EnumNameType.Item, "TABLE"))
        Assert.Equal("CHART_2", WADsBIXDoc.GenerateInitialName(lT.XML, WADsBIXDoc.EnumNameType.Item, "CHART"))
    End Sub
End Class
