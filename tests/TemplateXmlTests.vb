Imports System.IO
Imports System.Xml
Imports Xunit
Imports com.sap.bi.et.wad.pageobjects
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.common.BExXMLServices

''' <summary>
''' Checks WebTemplate's XML handling apart from any layout: loading compact text into the generic
''' arranged form, refusing malformed text, declaring undeclared prefixes, and the round trip
''' through the compact form. It also covers saving with version stamps, cleansing include items,
''' change detection against the last stored XML, pattern templates and resize rules. Each test
''' builds its own uniquely named template through one shared factory. NewTemplate asserts that any
''' given text loads. The pattern test changes the item folder and puts it back in Finally.
''' </summary>
Public Class TemplateXmlTests
    Private Const cBI As String = "xmlns:bi=""http://xml.sap.com/2005/01/bi/wad/bisp"" xmlns:h=""http://www.w3.org/1999/xhtml"""

    ' A compact template: a data provider and a chart with its parameters out of order.
    Private Const cCompact As String = "<bi:bisp " & cBI & "><h:body>" &
        "<bi:QUERY_VIEW_DATA_PROVIDER name=""DP_1""><bi:QUERY value=""Q1"" /></bi:QUERY_VIEW_DATA_PROVIDER>" &
        "<h:div><bi:CHART name=""C1""><bi:WIDTH value=""300"" /><bi:DATA_PROVIDER_REF value=""DP_1"" /><bi:CAPTION value=""x"" /></bi:CHART></h:div>" &
        "</h:body></bi:bisp>"

    ''' <summary>
    ''' A single factory is shared by every test. Uniqueness comes from the GUID in each template
    ''' name, not from separate factories.
    ''' </summary>
    Private Shared ReadOnly msFactory As New WebTemplateFactory(New com.sap.bi.et.wad.WADSnapShots.UDController)

    Private Shared Function NewTemplate(Optional ByVal iXml As String = Nothing) As WebTemplate
        Dim lTemplate As WebTemplate = CType(msFactory.CreateNewTemplate(False, "TX_" & Guid.NewGuid().ToString("N")), WebTemplate)
        ' Without text the template has no XML, which the pattern test shows makes it text-edit
        ' only.
        If iXml IsNot Nothing Then Assert.True(lTemplate.TrySetXML(iXml))
        Return lTemplate
    End Function

    Private Shared Function Generic(ByVal iParamsAndItems As String) As String
        ' Wraps items and parameters in a bisp root with a body, using the bi and h prefixes the
        ' XPaths rely on.
        Return "<bi:bisp " & cBI & "><h:body>" & iParamsAndItems & "</h:body></bi:bisp>"
    End Function

    Private Shared Function Names(ByVal iNode As XmlNode, ByVal iXPath As String) As String
        Dim lNames As New List(Of String)
        ' The typed loop fails if the XPath selects a non-element. No match yields "".
        For Each lNode As XmlElement In iNode.SelectNodes(iXPath, BINamespaceManager.xmlnsmgr)
            lNames.Add(lNode.GetAttribute("name"))
        Next
        Return String.Join(",", lNames)
    End Function

    Private Shared Function Rule(ByVal iDoc As String, ByVal iRule As XSLTRule) As BExXMLDoc
        Dim lDoc As New BExXMLDoc
        lDoc.LoadXml(iDoc)
        Dim lArgs As New BExXSLTArgumentList
        lArgs.AddFileParam("TAGLISTFILE", Resources.TagListFile.TagListFileLocation)
        Return lDoc.TransformByRule(iRule, lArgs)
    End Function

    <Fact>
    Public Sub LoadingCompactTextGivesTheGenericArrangedDocument()
        Dim lTemplate As WebTemplate = NewTemplate(cCompact)
        Assert.True(lTemplate.TemplateState.XMLValid)
        Dim lChart As XmlNode = lTemplate.XML.SelectSingleNode("//h:div/bi:item[@type='CHART'][@name='C1']", BINamespaceManager.xmlnsmgr)
        ' Loading turns bi:CHART into bi:item type="CHART" inside the kept h:div and sorts its
        ' parameters by name. For example, WIDTH, DATA_PROVIDER_REF, CAPTION become CAPTION,
        ' DATA_PROVIDER_REF, WIDTH.
        Assert.Equal("CAPTION,DATA_PROVIDER_REF,WIDTH", Names(lChart, "bi:param"))
        Assert.Equal("300", lChart.SelectSingleNode("bi:param[@name='WIDTH']/@value", BINamespaceManager.xmlnsmgr).Value)
        Assert.Equal("Q1", lTemplate.XML.SelectSingleNode("//bi:data_provider[@type='QUERY_VIEW_DATA_PROVIDER'][@name='DP_1']/bi:param[@name='QUERY']/@value", BINamespaceManager.xmlnsmgr).Value)

        ' An about document is what CurrentBestXML shows while the XML is not valid.
        Dim lValid As String = lTemplate.XML.OuterXml
        ' TrySetXMLAbout succeeds but marks the XML invalid. CurrentBestXML then shows the about
        ' document while XML keeps the last valid text.
        Assert.True(lTemplate.TrySetXMLAbout(Generic("<bi:item type=""TABLE"" name=""ABOUT"" />")))
        Assert.False(lTemplate.TemplateState.XMLValid)
        Assert.Equal("ABOUT", Names(lTemplate.CurrentBestXML, "//bi:item"))
        Assert.Equal(lValid, lTemplate.XML.OuterXml)

        ' Loading a document object works the same way.
        Dim lDoc As New BExXMLDoc
        lDoc.LoadXml(cCompact)
        ' Loading the document again makes the XML valid and yields text identical to the first
        ' load.
        Assert.True(lTemplate.TryLoadTemplateDocument(False, True, lDoc, False))
        Assert.True(lTemplate.TemplateState.XMLValid)
        Assert.Equal(lValid, lTemplate.XML.OuterXml)
    End Sub

    <Fact>
    Public Sub MalformedTextIsRefusedAndChangesNothing()
        Dim lTemplate As WebTemplate = NewTemplate(cCompact)
        Dim lBefore As String = lTemplate.XML.OuterXml
        ' Sets LastMessage to a known value, so the next check sees the message raised by the
        ' failing call.
        com.sap.bi.et.common.appl.Message.MsgBox("before")
        ' The unclosed bi:CHART is refused with False and an "XML error" message. The XML and its
        ' validity stay as they were.
        Assert.False(lTemplate.TrySetXML("<bi:bisp " & cBI & "><bi:CHART></bi:bisp>"))
        Assert.Contains("XML error", com.sap.bi.et.common.appl.Message.LastMessage)
        Assert.Equal(lBefore, lTemplate.XML.OuterXml)
        Assert.True(lTemplate.TemplateState.XMLValid)
        ' With the second argument True, the parse error is thrown instead of reported, and the
        ' XML is still untouched.
        Assert.ThrowsAny(Of XmlException)(Function() lTemplate.TrySetXML("<bi:bisp", True))
        Assert.Equal(lBefore, lTemplate.XML.OuterXml)
    End Sub

    <Fact>
    Public Sub LoadXMLForcingNamespacesDeclaresUndeclaredPrefixes()
        ' A prefix the text uses without declaring it gets the bisp namespace; after an XML
        ' declaration too, and the patched text comes back.
        Dim lDoc As New BExXMLDoc
        Dim lText As String = "<?xml version=""1.0""?><bi:bisp><bi:item type=""CHART"" name=""C"" /></bi:bisp>"
        ' The text is passed by reference and comes back with the declaration added.
        WebTemplate.LoadXMLForcingNamespaces(lDoc, lText, New Hashtable)
        Assert.Equal(BINamespaceManager.biuri, lDoc.DocumentElement.NamespaceURI)
        Assert.Contains("xmlns:bi=", lText)

        ' The table names the namespace of a prefix, and a declaration found in the text wins
        ' over the table.
        Dim lTable As New Hashtable From {{"t", "urn:table"}, {"x", "urn:table"}}
        lText = "<x:root><t:a /><x:b xmlns:x=""urn:text"" /></x:root>"
        ' The root x: is declared in the text only on its inner child, so root and a both take
        ' urn:table from the table. The inner x:b declares its own namespace, as the assert on the
        ' root's URI checks.
        WebTemplate.LoadXMLForcingNamespaces(lDoc, lText, lTable)
        Assert.Equal("urn:text", lDoc.DocumentElement.NamespaceURI)
        Assert.Equal("urn:table", lDoc.DocumentElement.FirstChild.NamespaceURI)

        ' The copy in the older template class does the same.
        lText = "<bi:bisp><bi:item /></bi:bisp>"
        WebTemplate35.LoadXMLForcingNamespaces(lDoc, lText, New Hashtable)
        Assert.Equal(BINamespaceManager.biuri, lDoc.DocumentElement.FirstChild.NamespaceURI)

        ' Other parse errors are not retried.
        Assert.Throws(Of XmlException)(Sub() WebTemplate.LoadXMLForcingNamespaces(lDoc, "<bi:a>", New Hashtable))
    End Sub

    <Fact>
    Public Sub CompactRepresentationLoadsBackToAnEqualDocument()
        Dim lTemplate As WebTemplate = NewTemplate()
        ' Nested parameters, a parameter whose name is no XML name, an item holding another bi
        ' element, an unknown type and text content make their way through as well.
        Assert.True(lTemplate.TrySetXML(Generic(
            "<bi:item type=""TABLE"" name=""T""><bi:param name=""LIST""><bi:param name=""ENTRY"" value=""a"" /><bi:param name=""ENTRY"" value=""b"">t</bi:param></bi:param>" &
            "<bi:param name=""1ST"" value=""v"" /><bi:param name=""CHART"" value=""c"" /></bi:item>" &
            "<bi:item type=""CHART"" name=""C""><bi:param name=""WIDTH"" value=""1"" /><bi:iip name=""CHARTINFO"" /></bi:item>" &
            "<bi:item type=""NEW_TYPE"" name=""N""><bi:param name=""WIDTH"" value=""2"" /></bi:item>" &
            "<bi:data_provider type=""SELECTOR_DATA_PROVIDER"" name=""S""><bi:item type=""GROUP"" name=""G"" /></bi:data_provider><bi:text>hi</bi:text>")))
        ' Per the assertions, the TABLE item becomes bi:TABLE with nested bi:LIST/bi:ENTRY, and
        ' the selector data provider becomes bi:SELECTOR_DATA_PROVIDER holding bi:GROUP.
        ' Parameters named 1ST and CHART stay bi:param, and the CHART item holding bi:iip and the
        ' NEW_TYPE item stay bi:item with their bi:param children.
        Dim lCompact As BExXMLDoc = lTemplate.CompactRepresentation()
        Assert.Null(lCompact.SelectSingleNode("//bi:item[@type='TABLE' or @type='GROUP'] | //bi:data_provider", BINamespaceManager.xmlnsmgr))
        Assert.NotNull(lCompact.SelectSingleNode("//bi:TABLE[@name='T']/bi:LIST/bi:ENTRY[@value='b']", BINamespaceManager.xmlnsmgr))
        Assert.Equal("1ST,CHART", Names(lCompact, "//bi:TABLE/bi:param"))
        Assert.NotNull(lCompact.SelectSingleNode("//bi:item[@type='CHART']/bi:param[@name='WIDTH']", BINamespaceManager.xmlnsmgr))
        Assert.NotNull(lCompact.SelectSingleNode("//bi:item[@type='NEW_TYPE']/bi:param[@name='WIDTH']", BINamespaceManager.xmlnsmgr))
        Assert.NotNull(lCompact.SelectSingleNode("//bi:SELECTOR_DATA_PROVIDER/bi:GROUP", BINamespaceManager.xmlnsmgr))

        ' Loading the compact text gives back the generic text exactly, including the nesting, the
        ' text content and the unknown type.
        Dim lBack As WebTemplate = NewTemplate(lCompact.OuterXml)
        Assert.Equal(lTemplate.XML.OuterXml, lBack.XML.OuterXml)
        ' The generic document itself goes through the loading rule unchanged.
        Assert.Equal(lTemplate.XML.OuterXml, WebTemplate.Compact2GenericRepresentation(lTemplate.XML).OuterXml)
    End Sub

    <Fact>
    Public Sub SavingWritesTheValidDocumentTextAndStampsVersions()
        Dim lTemplate As WebTemplate = NewTemplate(cCompact)
        ' Version "7" sets patternversion and also stamps a non-empty toolversion. An empty
        ' version then removes patternversion.
        lTemplate.SetPattern_and_Tool_Version("7")
        Assert.Equal("7", lTemplate.XML.DocumentElement.GetAttribute("patternversion"))
        Assert.NotEqual("", lTemplate.XML.DocumentElement.GetAttribute("toolversion"))
        lTemplate.SetPattern_and_Tool_Version("")
        Assert.False(lTemplate.XML.DocumentElement.HasAttribute("patternversion"))

        Dim lFile As String = Path.Combine(Path.GetTempPath(), "tx_" & Guid.NewGuid().ToString("N") & ".xml")
        Try
            ' The file must hold exactly ValidDocumentText.
            lTemplate.WriteToFileFN(lFile)
            Assert.Equal(lTemplate.ValidDocumentText, File.ReadAllText(lFile))
            Assert.Contains("name=""C1""", File.ReadAllText(lFile))
            ' While the XML is not valid, the about document is written.
            lTemplate.TrySetXMLAbout(Generic("<bi:item type=""TABLE"" name=""ABOUT"" />"))
            lTemplate.WriteToFile(lFile)
            Assert.Contains("ABOUT", File.ReadAllText(lFile))
            ' The older template class reports its writes.
            Dim lOld As WebTemplate35 = WebTemplate35.CreateNewTemplate(False, "OLD_W")
            ' The older class writes its document text verbatim, and both write calls report True.
            lOld.SetDocumentText("<old/>")
            Assert.True(lOld.WriteToFileFN(lFile))
            Assert.True(lOld.WriteToFile(lFile))
            Assert.Equal("<old/>", File.ReadAllText(lFile))
        Finally
            File.Delete(lFile)
        End Try
    End Sub

    <Fact>
    Public Sub CleansingDropsEmptyPartsOfRegisteredIncludeItems()
        Dim lTemplate As WebTemplate = NewTemplate(Generic(
            "<bi:item type=""TEMPLATE_INCLUDE_ITEM"" name=""INC"" resolved=""X""><bi:param name=""TEMPLATE"" value=""SRC"" />" &
            "<bi:data_provider type=""QUERY_VIEW_DATA_PROVIDER"" name=""DP_IN"" /><bi:item type=""TABLE"" name=""T_IN"" />" &
            "<bi:item type=""CHART"" name=""C_IN""><bi:param name=""WIDTH"" value=""1"" /></bi:item>" &
            "<bi:item type=""TABLE"" name=""OTHER_TYPE"" /></bi:item>" &
            "<bi:item type=""TEMPLATE_INCLUDE_ITEM"" name=""INC2"" resolved=""X""><bi:param name=""TEMPLATE"" value=""UNREGISTERED"" /><bi:item type=""TABLE"" name=""T_IN"" /></bi:item>"))
        ' The source registered for "SRC" holds DP_IN, T_IN and C_IN, and OTHER_TYPE as a GROUP.
        ' The include's OTHER_TYPE is a TABLE.
        Dim lSource As New BExXMLDoc
        lSource.LoadXml(Generic("<bi:data_provider type=""QUERY_VIEW_DATA_PROVIDER"" name=""DP_IN"" /><bi:item type=""TABLE"" name=""T_IN"" />" &
                                "<bi:item type=""CHART"" name=""C_IN"" /><bi:item type=""GROUP"" name=""OTHER_TYPE"" />"))
        lTemplate.addIncludeTemplateSource("SRC", lSource)

        ' Per the asserts, INC keeps C_IN, which carries a parameter, and OTHER_TYPE, whose type
        ' differs from the source's. It loses the empty DP_IN and T_IN. INC2 refers to an
        ' unregistered template and keeps T_IN. Both lose resolved, while the template's own
        ' document keeps it.
        Dim lSaved As BExXMLDoc = lTemplate.CleanseTnTBeforeSave()
        Dim lInc As XmlElement = CType(lSaved.SelectSingleNode("//bi:item[@name='INC']", BINamespaceManager.xmlnsmgr), XmlElement)
        Assert.Equal("C_IN,OTHER_TYPE", Names(lInc, "bi:item | bi:data_provider"))
        Assert.False(lInc.HasAttribute("resolved"))
        Dim lInc2 As XmlElement = CType(lSaved.SelectSingleNode("//bi:item[@name='INC2']", BINamespaceManager.xmlnsmgr), XmlElement)
        Assert.Equal("T_IN", Names(lInc2, "bi:item"))
        Assert.False(lInc2.HasAttribute("resolved"))
        ' The template keeps its own document.
        Assert.Equal(2, lTemplate.XML.SelectNodes("//bi:item[@resolved]", BINamespaceManager.xmlnsmgr).Count)
        Assert.NotSame(lTemplate.XML, lSaved)
    End Sub

    <Fact>
    Public Sub ChangeSinceTheLastSaveIgnoresParameterOrder()
        Dim lTemplate As WebTemplate = NewTemplate(Generic("<bi:item type=""CHART"" name=""C""><bi:param name=""WIDTH"" value=""1"" /><bi:param name=""HEIGHT"" value=""2"" /></bi:item>"))
        ' Registered and marked not new, so the comparison with LastStoredXml applies.
        WebTemplateFactory.RegisterTemplateOrLibrary(lTemplate)
        lTemplate.IsNew = False
        Dim lStored As New BExXMLDoc
        lStored.LoadXml(Generic("<bi:item type=""CHART"" name=""C""><bi:param name=""HEIGHT"" value=""2"" /><bi:param name=""WIDTH"" value=""1"" /></bi:item>"))
        lTemplate.LastStoredXml = lStored
        ' Only the order of the parameters differs now.
        Dim lChart As XmlNode = lTemplate.XML.SelectSingleNode("//bi:item", BINamespaceManager.xmlnsmgr)
        ' Loading sorted the parameters to HEIGHT,WIDTH. Moving the first child to the end gives
        ' WIDTH,HEIGHT, the reverse of the stored HEIGHT,WIDTH, so only the order differs.
        lChart.AppendChild(lChart.FirstChild)
        Assert.Equal("WIDTH,HEIGHT", Names(lChart, "bi:param"))
        Assert.False(lTemplate.isStoredXmlHasChanged())
        Assert.False(lTemplate.IsModified)
        Assert.False(lTemplate.ToBeSaved())

        Dim lWidth As XmlElement = CType(lTemplate.XML.SelectSingleNode("//bi:param[@name='WIDTH']", BINamespaceManager.xmlnsmgr), XmlElement)
        lWidth.SetAttribute("value", "5")
        ' The template's own state decides, not that of the current template.
        Dim lOther As WebTemplate = NewTemplate()
        ' Another template, with a callback returning False, is made current. The check on
        ' lTemplate must still report its own change.
        lOther.ObtainRepresentationCallbackAT = Function(v) False
        WebTemplateFactory.ActivateTemplateForced(lOther)
        Assert.True(lTemplate.isStoredXmlHasChanged())
        WebTemplateFactory.ActivateTemplateForced(lTemplate)
        Assert.True(lTemplate.ToBeSaved())

        lWidth.SetAttribute("value", "1")
        lTemplate.IsModified = False
        ' A change of letter case is a change.
        CType(lChart, XmlElement).SetAttribute("name", "c")
        Assert.True(lTemplate.isStoredXmlHasChanged())
        CType(lChart, XmlElement).SetAttribute("name", "C")
        lTemplate.IsModified = False
        Assert.False(lTemplate.IsModified)
        ' A duplicated parameter counts as a change, and the check itself sets IsModified to True.
        lWidth.ParentNode.AppendChild(lWidth.CloneNode(True))
        Assert.True(lTemplate.isStoredXmlHasChanged())
        Assert.True(lTemplate.IsModified)
    End Sub

    <Fact>
    Public Sub PatternTemplatesComeFromTheItemFolderOrTheFallback()
        ' Kept so Finally can put back the item folder the factory reads pattern files from.
        Dim lOld As String = WADDirectories.WADMDLANGMDITEM
        Dim lFolder As String = Path.Combine(Path.GetTempPath(), "tx_" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Try
            WADDirectories.WADMDLANGMDITEM = lFolder
            Directory.CreateDirectory(Path.Combine(lFolder, "IP_X"))
            ' The pattern file lies under <folder>/IP_X/ and is named BI__IP_X__IDA__1.xml, with
            ' the type in both places.
            File.WriteAllText(Path.Combine(lFolder, "IP_X", "BI__IP_X__IDA__1.xml"), "<bi:pattern " & cBI & " type=""IP_X""><bi:param name=""P"" value=""1"" /></bi:pattern>")

            ' Version "3" is stamped as patternversion on the loaded pattern.
            Dim lFromFile As WebTemplate = CType(msFactory.CreateNewPatternTMPLTemplate("IP_X", "3"), WebTemplate)
            Assert.Equal("1", lFromFile.XML.SelectSingleNode("//bi:param[@name='P']/@value", BINamespaceManager.xmlnsmgr).Value)
            Assert.Equal("3", lFromFile.XML.DocumentElement.GetAttribute("patternversion"))
            Assert.Equal("IP_X", lFromFile.CWTypeName)
            Assert.True(lFromFile.isPattern())
            Assert.True(lFromFile.isInitialPattern())
            Assert.False(lFromFile.isTexteditonly)
            Assert.False(lFromFile.isLayoutViewCapable)

            ' No file exists for CW_MISSING, so a bare bi:pattern is built with type and id set to
            ' the template's TechName. The empty version adds no patternversion.
            Dim lFallback As WebTemplate = CType(msFactory.CreateNewPatternTMPLTemplate("CW_MISSING", "", "TX_" & Guid.NewGuid().ToString("N")), WebTemplate)
            Assert.Equal("bi:pattern", lFallback.XML.DocumentElement.Name)
            Assert.Equal("CW_MISSING", lFallback.XML.DocumentElement.GetAttribute("type"))
            Assert.Equal(lFallback.TechName, lFallback.XML.DocumentElement.GetAttribute("id"))
            Assert.False(lFallback.XML.DocumentElement.HasAttribute("patternversion"))
            Assert.True(lFallback.isPattern())
            Assert.Equal("CW_MISSING", lFallback.CWTypeName)

            ' An empty type yields no template at all.
            Assert.Null(msFactory.CreateNewPatternTMPLTemplate("", "3"))
        Finally
            WADDirectories.WADMDLANGMDITEM = lOld
            If Directory.Exists(lFolder) Then Directory.Delete(lFolder, True)
        End Try

        ' A plain template can be laid out; a frameset one or one without XML is text only.
        Dim lPlain As WebTemplate = NewTemplate(cCompact)
        Assert.True(lPlain.isLayoutViewCapable)
        Assert.False(lPlain.isPattern())
        Assert.True(NewTemplate().isTexteditonly)
        Assert.True(NewTemplate("<h:html " & cBI & "><h:frameset /></h:html>").isTexteditonly)
    End Sub

    <Fact>
    Public Sub ResizingWritesOnlyTheSizesTheTypeHas()
        Dim lTemplate As WebTemplate = NewTemplate(Generic(
            "<bi:item type=""CHART"" name=""C"" /><bi:item type=""TABLE"" name=""T"" /><bi:item type=""TEXT_ITEM"" name=""X"" />"))
        Dim lResized As New List(Of String)
        ' Records each resize as name:width x height, exactly as the event reports it.
        AddHandler lTemplate.ItemResized, Sub(s As Object, a As WebTemplate.ItemResizedEventArgs) lResized.Add(a.Name & ":" & a.NewWidth & "x" & a.NewHeight)

        lTemplate.ResizeItemAfterImageResized("C", 320, 240)
        lTemplate.ResizeItemAfterImageResized("T", 500, 60)
        lTemplate.ResizeItemAfterImageResized("X", 10, 10)
        lTemplate.ResizeItemAfterImageResized("NONE", 1, 1)
        ' A width of -1 leaves C's width at 320 and changes only the height to 250. The event
        ' still reports the -1.
        lTemplate.ResizeItemAfterImageResized("C", -1, 250)

        ' The event fires for every call, even for NONE, which matches no item.
        Assert.Equal("C:320x240,T:500x60,X:10x10,NONE:1x1,C:-1x250", String.Join(",", lResized))
        Dim lSizes = Function(iName As String) String.Join(",", From p As XmlElement In lTemplate.XML.SelectNodes("//bi:item[@name='" & iName & "']/bi:param", BINamespaceManager.xmlnsmgr)
                                                                  Select p.GetAttribute("name") & "=" & p.GetAttribute("value"))
        ' Only the sizes a type has are written: CHART gets WIDTH and HEIGHT, TABLE only WIDTH,
        ' and TEXT_ITEM none.
        Assert.Equal("WIDTH=320,HEIGHT=250", lSizes("C"))
        Assert.Equal("WIDTH=500", lSizes("T"))
        Assert.Equal("", lSizes("X"))
    End Sub

End Class
