Imports System.Xml
Imports Xunit
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.Communication.RZX2
Imports com.sap.bi.et.wad.pageobjects
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.wad.WADSnapShots
Imports com.sap.bi.et.wad.WADServices

''' <summary>Library items and chart blobs.</summary>
Public Class LibraryTests

    ''' <summary>
    ''' Parses a fragment that must begin with "&lt;bi:item". The bi namespace declaration (BisP) is
    ''' inserted right after that 8-character prefix, so prefixed children such as bi:param parse.
    ''' For example, "&lt;bi:item type='X'/&gt;" becomes "&lt;bi:item xmlns:bi=... type='X'/&gt;".
    ''' Any other opening would put the declaration in the middle of the markup.
    ''' </summary>
    Private Shared Function Element(ByVal iXml As String) As XmlElement
        Dim lDoc As New BExXMLDoc
        lDoc.LoadXml(iXml.Insert("<bi:item".Length, " xmlns:bi='" & BisP & "'"))
        Return lDoc.DocumentElement
    End Function

    ''' <summary>
    ''' Builds repeatable bytes where byte i is (i*seed+7) mod 256. Byte 0 is therefore always 7 and
    ''' byte 1 is seed+7; with seed 37, byte 1 is 44. ByteLen and ChartType come straight from the
    ''' arguments.
    ''' </summary>
    Private Shared Function Blob(ByVal iLength As Integer, ByVal iSeed As Integer, ByVal iType As Short) As ChartBlobInfo3x
        Dim lBlob As New ChartBlobInfo3x With {.ByteLen = iLength, .ChartType = iType}
        lBlob.Data = Enumerable.Range(0, iLength).Select(Function(i) CByte((i * iSeed + 7) Mod 256)).ToArray()
        Return lBlob
    End Function

    <Fact>
    Public Sub ChartBlobsWrittenToTablesComeBackOntoLibraryItemsAndItemTags()
        ' Blobs of 300, 0 and 20 bytes are written in the order A, Z, C. Info rows keep that order
        ' and record id, length and chart type.
        Dim lLong As ChartBlobInfo3x = Blob(300, 37, 4), lEmpty As ChartBlobInfo3x = Blob(0, 1, 2), lShort As ChartBlobInfo3x = Blob(20, 11, 7)
        Dim lInfo As New RSZW_BLOBINFOTable, lData As New RSZW_BLOBDATATable
        ChartBlobInfo3x.WADBackendServicesChart35.ChartObjToBLOBTable(lLong, "CHART_A", lInfo, lData)
        ChartBlobInfo3x.WADBackendServicesChart35.ChartObjToBLOBTable(lEmpty, "CHART_Z", lInfo, lData)
        ChartBlobInfo3x.WADBackendServicesChart35.ChartObjToBLOBTable(lShort, "CHART_C", lInfo, lData)
        Assert.Equal({"CHART_A:300:4", "CHART_Z:0:2", "CHART_C:20:7"}, lInfo.Select(Function(r) r.BLOBID & ":" & r.BLOBLEN & ":" & r.CHARTTYPE).ToArray())
        ' 255 bytes a line, two hex digits a byte.
        Assert.Equal(3, lData.Count)
        ' With 255 bytes to a line, the 300-byte blob fills 2 lines (255 + 45), the empty blob
        ' fills none and the 20-byte blob fills 1, for 3 in all. The first line opens with byte 0
        ' as "07" and byte 1 as 44, written as uppercase "2C".
        Assert.Equal("07" & (37 + 7).ToString("X2"), Text.Encoding.ASCII.GetString(lData(0).LINE, 0, 4))
        ' At two characters per byte, offset 508 is byte 254, the last byte of the first line:
        ' 254*37+7 = 9405, and 9405 mod 256 = 189.
        Assert.Equal(((254 * 37 + 7) Mod 256).ToString("X2"), Text.Encoding.ASCII.GetString(lData(0).LINE, 508, 2))

        ' Onto a library item whose tech name matches, behind the lines of the blobs before it.
        Dim lItem As New WebLibItem(Element("<bi:item type='CHART'><bi:param name='WIDTH' value='1'/></bi:item>"), "CHART_C")
        Dim lNoLibrary As WebItemLib35 = Nothing
        ' Passing no library routes the blob onto the given item, matched by its tech name
        ' CHART_C. The 2 lines of CHART_A and the 0 lines of CHART_Z have to be stepped over to
        ' reach it.
        ChartBlobInfo3x.WADBackendServicesChart35.CreateBlobFromTables(lNoLibrary, lItem, lInfo, lData)
        ' The blob becomes a bi:iip element placed before the existing WIDTH param. It carries
        ' name CHARTINFO, the byte length as datalen, and the bytes UTF-7 escaped through
        ' EscapingServices as data.
        Dim lIIP As XmlElement = CType(lItem.pNode.FirstChild, XmlElement)
        Assert.Equal({"iip", "CHARTINFO", "20", EscapingServices.EncStringUTF7(lShort.Data)},
                     {lIIP.LocalName, lIIP.GetAttribute("name"), lIIP.GetAttribute("datalen"), lIIP.GetAttribute("data")})

        ' Onto the library's item tags, found by name; a second load replaces the first.
        Dim lLib As New WebItemLib35(New UDController)
        Dim lTagA As XmlElement = Element("<bi:item type='CHART' name='CHART_A'/>"), lTagZ As XmlElement = Element("<bi:item type='CHART' name='CHART_Z'/>")
        ' ItemKeys maps each tag element to its name. FindItemTagByName is expected to return the
        ' tag for a known name and Nothing for a name not added, here CHART_C.
        lLib.ItemKeys.Add(lTagA, "CHART_A")
        lLib.ItemKeys.Add(lTagZ, "CHART_Z")
        Assert.Same(lTagZ, lLib.FindItemTagByName("CHART_Z"))
        Assert.Null(lLib.FindItemTagByName("CHART_C"))
        lLib.CreateBlobFromTables(lInfo, lData)
        ' CHART_C has no tag in this library, so its blob goes nowhere while A and Z still receive
        ' theirs. Even the empty blob gets a child, with datalen "0" and empty data.
        lLib.CreateBlobFromTables(lInfo, lData)
        Dim lA As XmlElement = Assert.Single(lTagA.ChildNodes.Cast(Of XmlElement))
        Assert.Equal({"300", EscapingServices.EncStringUTF7(lLong.Data)}, {lA.GetAttribute("datalen"), lA.GetAttribute("data")})
        Dim lZ As XmlElement = Assert.Single(lTagZ.ChildNodes.Cast(Of XmlElement))
        Assert.Equal({"0", ""}, {lZ.GetAttribute("datalen"), lZ.GetAttribute("data")})

        ' The older version's reader takes the blobs back one after the other.
        Dim lBlobs As ChartBlobInfo3x() = {Blob(10, 3, 1), Blob(300, 37, 4), Blob(0, 1, 2), Blob(255, 5, 9)}
        ' lLines is passed ByRef and advanced by each read. Reads must therefore follow write
        ' order, and once all are done the counter equals the number of data lines.
        Dim lOldInfo As New RSZW_BLOBINFOTable, lOldData As New RSZW_BLOBDATATable, lLines As Integer = 0
        For Each lBlob As ChartBlobInfo3x In lBlobs
            ChartBlobInfo3x.WADBackendServicesChart35.ChartObjToBLOBTable(lBlob, "B", lOldInfo, lOldData)
        Next
        For i As Integer = 0 To lBlobs.Length - 1
            ' The four lengths cover a part line (10 bytes), several lines (300), no lines (0) and
            ' exactly one full line (255). Each blob must come back byte for byte with its chart
            ' type.
            Dim lRead As ChartBlobInfo3x = ChartBlobInfo.WADBackendServicesChart35.GetNextChartBLob(lOldInfo(i), lOldData, lLines, 255)
            Assert.Equal(lBlobs(i).Data, CType(lRead.Data, Byte()))
            Assert.Equal(lBlobs(i).ChartType, lRead.ChartType)
        Next
        Assert.Equal(lOldData.Count, lLines)
        ' Its loader puts them onto the library's item tags in the same way, and without a library
        ' or an item it leaves everything.
        ChartBlobInfo.WADBackendServicesChart35.CreateBlobFromTables(lNoLibrary, Nothing, lInfo, lData)
        Dim lOldLib As New WebItemLib35(New UDController), lTagC As XmlElement = Element("<bi:item type='CHART' name='CHART_C'/>")
        lOldLib.ItemKeys.Add(lTagC, "CHART_C")
        ' Two loads again leave a single CHARTINFO child on the matching tag, so the older loader
        ' also replaces rather than appends.
        ChartBlobInfo.WADBackendServicesChart35.CreateBlobFromTables(lOldLib, Nothing, lInfo, lData)
        ChartBlobInfo.WADBackendServicesChart35.CreateBlobFromTables(lOldLib, Nothing, lInfo, lData)
        Dim lC As XmlElement = Assert.Single(lTagC.ChildNodes.Cast(Of XmlElement))
        Assert.Equal({"CHARTINFO", "20", EscapingServices.EncStringUTF7(lShort.Data)}, {lC.GetAttribute("name"), lC.GetAttribute("datalen"), lC.GetAttribute("data")})
    End Sub

    <Fact>
    Public Sub ChartTypeNamesAndBlobClones()
        ' Chart types 0 through 20 each have a non-empty name, and 21, past the end, gives
        ' Nothing.
        Assert.Equal({"Columns", "Horizontal Bars", "Multicolor Bars"}, {ChartBlobInfo3x.GetChartTypeName(0), ChartBlobInfo3x.GetChartTypeName(1), ChartBlobInfo3x.GetChartTypeName(20)})
        Assert.Null(ChartBlobInfo3x.GetChartTypeName(21))
        For i As Short = 0 To 20
            Assert.False(String.IsNullOrEmpty(ChartBlobInfo3x.GetChartTypeName(i)))
        Next

        Dim lBlob As ChartBlobInfo3x = Blob(5, 3, 9)
        lBlob.Used = True
        lBlob.Changed = True
        lBlob.NumOfSeries = 2
        ' The clone is a new object but shares the same Data array, so changing a byte through one
        ' shows through the other. NumOfDatapoints, never set here, comes out as 6, and the Used
        ' and Changed flags carry over.
        Dim lCopy As IChartBlobInfo3x = lBlob.Clone()
        Assert.NotSame(lBlob, lCopy)
        Assert.Same(lBlob.Data, lCopy.Data)
        Assert.Equal({"5", "9", "6", "2", "True", "True"}, {lCopy.ByteLen, lCopy.ChartType, lCopy.NumOfDatapoints, lCopy.NumOfSeries, lCopy.Used, lCopy.Changed}.Select(Function(v) v.ToString()).ToArray())

        ' The older ChartBlobInfo clones deeply: pNode is a separate element with identical XML.
        ' ChartType and Used carry over, while Changed reads False and the counts read 6
        ' datapoints and 5 series.
        Dim lOld As New ChartBlobInfo With {.pNode = Element("<bi:item name='C1'/>"), .ChartType = 3, .Used = True}
        Dim lOldCopy As ChartBlobInfo = lOld.Clone()
        Assert.NotSame(lOld.pNode, lOldCopy.pNode)
        Assert.Equal(lOld.pNode.OuterXml, lOldCopy.pNode.OuterXml)
        Assert.Equal({"3", "6", "5", "True", "False"}, {lOldCopy.ChartType, lOldCopy.NumOfDatapoints, lOldCopy.NumOfSeries, lOldCopy.Used, lOldCopy.Changed}.Select(Function(v) v.ToString()).ToArray())
    End Sub

    ''' <summary>
    ''' Two rows share key T1 in different languages, and T2 is a separate key. Callers use this to
    ''' check that every language of a key follows an item and that other keys do not.
    ''' </summary>
    Private Shared Function Texts() As WADTmplLocalTexts.LOCALTEXTDataTable
        Dim lTexts As WADTmplLocalTexts.LOCALTEXTDataTable = WADStatics.New_TMPLTEXTTABLE()
        lTexts.AddLOCALTEXTRow("T1", "EN", "Sales", "T1:Sales")
        lTexts.AddLOCALTEXTRow("T1", "DE", "Umsatz", "T1:Umsatz")
        lTexts.AddLOCALTEXTRow("T2", "EN", "Other", "T2:Other")
        Return lTexts
    End Function

    ''' <summary>
    ''' Lists the children as the local name, plus ":" and the name attribute for elements. A
    ''' bi:text element therefore shows as "text:", since it has no name.
    ''' </summary>
    Private Shared Function ParamNames(ByVal iNode As XmlElement) As String()
        Return iNode.ChildNodes.Cast(Of XmlNode).Select(Function(n) n.LocalName & If(TypeOf n Is XmlElement, ":" & CType(n, XmlElement).GetAttribute("name"), "")).ToArray()
    End Function

    <Fact>
    Public Sub FactoryRegistersAlignsFindsAndRemovesLibraryItems()
        Dim lEvents As New List(Of String)
        ' The handlers read the element's text attribute to show which element the factory handed
        ' out. The delete handlers record whether the item is still registered when each one
        ' fires.
        Dim lOpen As WebLibItemFactory.AfterLibItemOpenEventHandler = Sub(i) lEvents.Add("open " & i.pNode.GetAttribute("text"))
        Dim lUpdate As WebLibItemFactory.UpdateLibItemEventHandler = Sub(i) lEvents.Add("update " & i.pNode.GetAttribute("text"))
        Dim lBefore As WebLibItemFactory.BeforeLibItemDeleteEventHandler = Sub(i) lEvents.Add("before " & (WebLibItemFactory.FindWebLibItemByTechName(i.TechName) Is i).ToString())
        Dim lAfter As WebLibItemFactory.AfterLibItemDeleteEventHandler = Sub(n) lEvents.Add("after " & (WebLibItemFactory.FindWebLibItemByTechName(n) Is Nothing).ToString())
        AddHandler WebLibItemFactory.AfterLibItemOpen, lOpen
        AddHandler WebLibItemFactory.UpdateLibItem, lUpdate
        AddHandler WebLibItemFactory.BeforeLibItemDelete, lBefore
        AddHandler WebLibItemFactory.AfterLibItemDelete, lAfter
        Dim lNameA As String = UniqueName("LIBA"), lNameB As String = lNameA.Replace("LIBA", "LIBB")
        Dim lFirst As New WebLibItem(Element("<bi:item type='CHART' text='First'><bi:param name='WIDTH' value='1'/></bi:item>"), lNameA)
        Dim lFromText As WebLibItem = Nothing
        Try
            ' The first registration returns the item itself and raises AfterLibItemOpen. A second
            ' item under the same name returns the registered one and raises UpdateLibItem, and
            ' its content is copied onto the first (WIDTH becomes 2, islibitem becomes true).
            ' Nothing gives Nothing.
            Assert.Same(lFirst, WebLibItemFactory.AssureRegisteredAndAligned(lFirst))
            Dim lSecond As New WebLibItem(Element("<bi:item type='CHART' text='Second'><bi:param name='WIDTH' value='2'/></bi:item>"), lNameA)
            Assert.Same(lFirst, WebLibItemFactory.AssureRegisteredAndAligned(lSecond))
            Assert.Null(WebLibItemFactory.AssureRegisteredAndAligned(Nothing))
            Assert.Equal({"open First", "update Second"}, lEvents.ToArray())
            Assert.Equal({"2", "true"}, {Sel(lFirst.pNode, "bi:param[@name='WIDTH']").GetAttribute("value"), lFirst.pNode.GetAttribute("islibitem")})

            Dim lRow As New RSDT_X_BITMHEAD With {.OBJID = lNameB}
            ' An unclosed tag yields Nothing and registers nothing. A well-formed string takes the
            ' row's OBJID as both its name and webitem attributes and is registered under it.
            Assert.Null(WebLibItemFactory.NewLibItemFromString(Nothing, lRow, "<bi:item xmlns:bi='" & BisP & "'"))
            Assert.Null(WebLibItemFactory.FindWebLibItemByTechName(lNameB))
            lFromText = WebLibItemFactory.NewLibItemFromString(Nothing, lRow, "<bi:item xmlns:bi='" & BisP & "' type='TABLE' text='Third'/>")
            Assert.Equal({lNameB, lNameB}, {lFromText.pNode.GetAttribute("name"), lFromText.pNode.GetAttribute("webitem")})
            Assert.Same(lFromText, WebLibItemFactory.FindWebLibItemByTechName(lNameB))
            Assert.Same(lFirst, WebLibItemFactory.GetReusableWebItem(lNameA))
            Assert.Null(WebLibItemFactory.GetReusableWebItem(lNameA & "X"))

            ' getAllLibItems is expected to return items sorted by tech name under the current
            ' culture.
            Dim lAll As String() = WebLibItemFactory.getAllLibItems().Cast(Of WebLibItem).Select(Function(i) i.TechName).ToArray()
            Assert.Equal(lAll.OrderBy(Function(n) n, StringComparer.CurrentCulture).ToArray(), lAll)
            Assert.True(Array.IndexOf(lAll, lNameA) < Array.IndexOf(lAll, lNameB) AndAlso Array.IndexOf(lAll, lNameA) >= 0)

            lEvents.Clear()
            ' Removing twice raises the delete pair only once. The second call finds nothing
            ' registered.
            WebLibItemFactory.RemoveWebLibItem(lFirst)
            WebLibItemFactory.RemoveWebLibItem(lFirst)
            Assert.Equal({"before True", "after True"}, lEvents.ToArray())
            Assert.Null(WebLibItemFactory.FindWebLibItemByTechName(lNameA))

            Assert.False(WebLibItemFactory.isValidWebLibItemType(Element("<bi:item type='CL_RSR_WWW_ITEM_MAPLAYER'/>")))
            Assert.True(WebLibItemFactory.isValidWebLibItemType(Element("<bi:item type='CHART'/>")))
        Finally
            RemoveHandler WebLibItemFactory.AfterLibItemOpen, lOpen
            RemoveHandler WebLibItemFactory.UpdateLibItem, lUpdate
            RemoveHandler WebLibItemFactory.BeforeLibItemDelete, lBefore
            RemoveHandler WebLibItemFactory.AfterLibItemDelete, lAfter
            ' Only items still registered as the same object are removed, so an item already
            ' removed at 330 raises no second pair of events.
            For Each lItem As WebLibItem In {lFirst, lFromText}
                If lItem IsNot Nothing AndAlso WebLibItemFactory.FindWebLibItemByTechName(lItem.TechName) Is lItem Then WebLibItemFactory.RemoveWebLibItem(lItem)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub ItemTagsBecomeReusableLibraryItemsAndLibraryItemsOverlayTheDefaults()
        ' C1 holds nine children: a text, a WIDTH param with a nested param, a DATA_PROVIDER_REF,
        ' an unknown param, a nested TABLE item, a data provider, a command, and two elements from
        ' other namespaces.
        Dim lTemplate As WebTemplate = NewRegisteredTemplate("<bi:bisp xmlns:bi='" & BisP & "' xmlns:h='http://www.w3.org/1999/xhtml'>" &
            "<bi:item type='CHART' name='C1'><bi:text localkey='T1'/>" &
            "<bi:param name='WIDTH' value='300'><bi:param name='DATA_PROVIDER_REF' value='DP_1'/></bi:param><bi:param name='DATA_PROVIDER_REF' value='DP_1'/>" &
            "<bi:param name='UNKNOWN_X' value='1'/><bi:item type='TABLE' name='T1'/><bi:data_provider type='QUERY_VIEW_DATA_PROVIDER' name='DP_9'/>" &
            "<bi:command name='X'/><h:div/><x:foo xmlns:x='urn:x'/></bi:item><bi:item type='TEXT' name='C2'><bi:text localkey='T2'/></bi:item></bi:bisp>")
        lTemplate.TemplateTexts = Texts()
        Dim lTag As XmlElement = lTemplate.FindItemTagNodeByName("C1")
        ' Only the text and a WIDTH param emptied of its nested param survive. The new item is
        ' flagged new and modified, and it takes both language rows of its localkey T1 but not T2.
        Dim lItem As WebLibItem = WebLibItemFactory.NewWebLibItemFromItemTag(lTag, "MYCHART", "My chart")
        Assert.Equal({"text:", "param:WIDTH"}, ParamNames(lItem.pNode))
        Assert.False(lItem.pNode.FirstChild.NextSibling.HasChildNodes)
        Assert.Equal({"MYCHART", "My chart", "True", "True"}, {lItem.TechName, lItem.Text, lItem.IsNew.ToString(), lItem.IsModified.ToString()})
        Assert.Equal({"T1:Sales", "T1:Umsatz"}, lItem.ItemTexts.Rows.Cast(Of WADTmplLocalTexts.LOCALTEXTRow).Select(Function(r) r.KEY_TEXT).ToArray())
        ' The tag still has all nine children, so the factory works on a copy. The purge below
        ' also runs on a clone for the same reason and returns how many nodes it removed.
        Assert.Equal(9, lTag.ChildNodes.Count)
        ' Eight go: seven at the top (purged, unknown names and namespaces, nested objects) and one inside WIDTH.
        Assert.Equal(8, WebLibItemFactory.PurgeNonReusableItemParameters(CType(lTag.CloneNode(True), XmlElement)))

        ' WIDTH and the HEIGHT nested in CAPTION are removed. CAPTION stays because its child
        ' ITEM_REF stays, and DATA_PROVIDER_REF stays too; True reports that something was kept.
        Dim lKeep As XmlElement = Element("<bi:item><bi:param name='WIDTH' value='1'/><bi:param name='CAPTION'><bi:param name='ITEM_REF' value='X'/><bi:param name='HEIGHT'/></bi:param><bi:param name='DATA_PROVIDER_REF' value='DP'/></bi:item>")
        Assert.True(WebLibItemFactory.RemoveParamteresButKeepRWIPurgedParameters(lKeep))
        Assert.Equal({"param:CAPTION", "param:DATA_PROVIDER_REF"}, ParamNames(lKeep))
        Assert.Equal({"param:ITEM_REF"}, ParamNames(CType(lKeep.FirstChild, XmlElement)))
        ' When every param is removed, the element ends up empty and the call returns False.
        Dim lNone As XmlElement = Element("<bi:item><bi:param name='WIDTH' value='1'/></bi:item>")
        Assert.False(WebLibItemFactory.RemoveParamteresButKeepRWIPurgedParameters(lNone))
        Assert.False(lNone.HasChildNodes)

        Dim lLib As WebLibItem = WebLibItemFactory.AssureRegisteredAndAligned(New WebLibItem(Element("<bi:item type='CHART'><bi:param name='WIDTH' value='500'/></bi:item>"), UniqueName("LIBM")))
        Try
            ' The merge returns a new element rather than the library's own node. The library's
            ' WIDTH 500 comes first, followed by HEIGHT 200 and an empty CAPTION, which the
            ' library item does not have.
            Dim lMerged As XmlElement = WebLibItemFactory.getMergedPreviousNode(Element("<bi:item type='CHART' webitem='" & lLib.TechName & "'/>"))
            Assert.NotSame(lLib.pNode, lMerged)
            Assert.Equal({"WIDTH=500", "HEIGHT=200", "CAPTION="}, lMerged.SelectNodes("bi:param", BINamespaceManager.xmlnsmgr).Cast(Of XmlElement).Select(Function(e) e.GetAttribute("name") & "=" & e.GetAttribute("value")).ToArray())
                ' With islibitem='true' the expected WIDTH is 300 rather than the library's 500,
                ' and with type TABLE it is 400. A Nothing element gives Nothing.
                Assert.Equal("300", Sel(WebLibItemFactory.getMergedPreviousNode(Element("<bi:item type='CHART' islibitem='true' webitem='" & lLib.TechName & "'/>")), "bi:param[@name='WIDTH']").GetAttribute("value"))
            Assert.Equal("400", Sel(WebLibItemFactory.getMergedPreviousNode(Element("<bi:item type='TABLE' webitem='" & lLib.TechName & "'/>")), "bi:param[@name='WIDTH']").GetAttribute("value"))
            Assert.Null(WebLibItemFactory.getMergedPreviousNode(Nothing))
        Finally
            WebLibItemFactory.RemoveWebLibItem(lLib)
        End Try
    End Sub

    <Fact>
    Public Sub LibraryItemsBindOrCopyTheirElementAndKeepFlagsTextsAndParameters()
        Dim lSource As XmlElement = Element("<bi:item type='CHART' name='OLD'><bi:text localkey='T1'/></bi:item>")
        ' This constructor binds the given element itself, overwrites its name and webitem with
        ' L1, and keeps only the T1 rows of the texts passed in.
        Dim lBound As New WebLibItem(lSource, "L1", Texts())
        Assert.Same(lSource, lBound.pNode)
        Assert.Equal({"L1", "L1"}, {lSource.GetAttribute("name"), lSource.GetAttribute("webitem")})
        Assert.Equal(2, lBound.ItemTexts.Rows.Count)
        ' This constructor works on a copy, so the source keeps the name L1. The copy is named L2,
        ' marked islibitem, and has no texts.
        Dim lCopy As New WebLibItem("L2", lSource)
        Assert.NotSame(lSource, lCopy.pNode)
        Assert.Equal({"L1", "L2", "true"}, {lSource.GetAttribute("name"), lCopy.TechName, lCopy.pNode.GetAttribute("islibitem")})
        Assert.Null(lCopy.ItemTexts)

        ' The instance flags and the shared (attribute) flags are kept apart, but for the lock.
        lCopy.IsNew = True
        ' The instance IsNew does not write the attribute. The shared IsModified writes "True"
        ' while the instance IsModified stays False, and ToBeSaved is True. The lock is the one
        ' flag that both sides see.
        Assert.False(WebLibItem.IsNew(lCopy.pNode))
        WebLibItem.IsModified(lCopy.pNode) = True
        Assert.Equal({"True", "False", "True"}, {lCopy.pNode.GetAttribute("ismodified"), lCopy.IsModified.ToString(), lCopy.ToBeSaved().ToString()})
        lCopy.IsLocked = True
        Assert.True(WebLibItem.IsLocked(lCopy.pNode))
        WebLibItem.IsLocked(lCopy.pNode) = False
        Assert.False(lCopy.IsLocked)

        ' Without a text, the instance Text is "[L2]", the shared Text is "No text: L2", and
        ' TechText joins Text with "[L2]". Once Text is set, the attribute and TechText follow it.
        Assert.Equal({"[L2]", "No text: L2", "[L2] [L2]"}, {lCopy.Text, WebLibItem.Text(lCopy.pNode), lCopy.TechText()})
        lCopy.Text = "Chart"
        Assert.Equal({"Chart", "Chart [L2]"}, {WebLibItem.Text(lCopy.pNode), lCopy.TechText()})

        ' The first call adds WIDTH and returns True. The second overwrites the value but keeps
        ' the text "Ten", so there is still a single WIDTH element.
        Assert.True(lCopy.AddOverwriteParam("WIDTH", "10", "Ten"))
        lCopy.AddOverwriteParam("WIDTH", "20")
        Dim lWidth As XmlElement = Assert.Single(lCopy.pNode.SelectNodes("bi:param[@name='WIDTH']", BINamespaceManager.xmlnsmgr).Cast(Of XmlElement))
        Assert.Equal({"20", "Ten"}, {lWidth.GetAttribute("value"), lWidth.GetAttribute("text")})
        For Each lName As String In {"ITEM_REF", "TARGET_DATA_PROVIDER_REF", "TARGET_DATA_PROVIDER_REF_LIST"}
            lCopy.AddOverwriteParam(lName, "X")
        Next
        lWidth.AppendChild(lWidth.OwnerDocument.ImportNode(Element("<bi:item><bi:param name='DISPLAY_DATA_PROVIDER_REF'/></bi:item>").FirstChild, True))
        ' RemoveNonLibItemValuesXXX strips the reference params added above, including the
        ' DISPLAY_DATA_PROVIDER_REF nested inside WIDTH, and leaves the text and WIDTH.
        lCopy.RemoveNonLibItemValuesXXX()
        Assert.Equal({"text:", "param:WIDTH"}, ParamNames(lCopy.pNode))
        Assert.False(lWidth.HasChildNodes)

        ' copyData: the target ends with copies of the source's children, its text and the library mark.
        Dim lTarget As XmlElement = Element("<bi:item name='L2'><bi:param name='HEIGHT'/></bi:item>")
        ' The target's HEIGHT is replaced by copies of the source's children, and the target takes
        ' the source's text and islibitem true.
        WebLibItem.copyData(lTarget, lCopy.pNode)
        Assert.Equal({"text:", "param:WIDTH"}, ParamNames(lTarget))
        Assert.Equal({"Chart", "true"}, {lTarget.GetAttribute("text"), lTarget.GetAttribute("islibitem")})
    End Sub
End Class
