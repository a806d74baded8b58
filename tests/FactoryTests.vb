Imports Xunit
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.RZX2
Imports com.sap.bi.et.wad.pageobjects
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.wad.WADSnapShots

Public Class FactoryTests

    ''' <summary>
    ''' Each comment below covers a test of the shared WebTemplateFactory registry or of small
    ''' helper classes. The registry and its events are static, so the first test saves and restores
    ''' the table and detaches its handlers in Finally to leave other tests unaffected.
    ''' </summary>
    <Fact>
    Public Sub TemplateListNamesFindsRenamesClosesAndDeletes()
        Dim lSaved As Hashtable = WebTemplateFactory.AllTemplates
        Dim lRenamed As New List(Of String)
        Dim lEvents As New List(Of String)
        Dim lCurrent As New List(Of WebTemplate)
        ' Each handler is kept in a variable so that Finally can remove the very same delegate
        ' instance, since RemoveHandler with a fresh lambda would not match it. The rename handler
        ' records entries as "old>new", for example "NewTemplate_1>SALES_A".
        Dim lOnRenamed As WebTemplateFactory.TemplateRenamedEventHandler = Sub(t, o) lRenamed.Add(o & ">" & t.TechName)
        Dim lOnBeforeClose As WebTemplateFactory.BeforeTemplateCloseEventHandler = Sub(t) lEvents.Add("before close " & t.TechName)
        Dim lOnAfterClose As WebTemplateFactory.AfterTemplateCloseEventHandler = Sub(n) lEvents.Add("after close " & n)
        Dim lOnBeforeDelete As WebTemplateFactory.BeforeTemplateDeleteEventHandler = Sub(t) lEvents.Add("before delete " & t.TechName)
        Dim lOnAfterDelete As WebTemplateFactory.AfterTemplateDeleteEventHandler = Sub(n) lEvents.Add("after delete " & n)
        Dim lOnCurrent As WebTemplateFactory.CurTemplateChangedEventHandler = Sub(t) lCurrent.Add(t)
        AddHandler WebTemplateFactory.TemplateRenamed, lOnRenamed
        AddHandler WebTemplateFactory.BeforeTemplateClose, lOnBeforeClose
        AddHandler WebTemplateFactory.AfterTemplateClose, lOnAfterClose
        AddHandler WebTemplateFactory.BeforeTemplateDelete, lOnBeforeDelete
        AddHandler WebTemplateFactory.AfterTemplateDelete, lOnAfterDelete
        AddHandler WebTemplateFactory.CurTemplateChanged, lOnCurrent
        Try
            WebTemplateFactory.AllTemplates = New Hashtable
            Dim lFactory As New WebTemplateFactory(New UDController)
            ' With no name given, the tests expect the generated tech name NewTemplate_1 and the
            ' long text "New Template 1", flagged as new and as needing a save. Registering it at
            ' 38 makes it the current template.
            Dim lFirst As WebTemplate = CType(lFactory.CreateNewTemplate(False), WebTemplate)
            Assert.Equal("NewTemplate_1", lFirst.TechName)
            Assert.Equal("New Template 1", lFirst.TxtLG)
            Assert.True(lFirst.IsNew)
            Assert.True(lFirst.ToBeSaved())
            WebTemplateFactory.RegisterTemplateOrLibrary(lFirst)
            Assert.Same(lFirst, WebTemplateFactory.CurTemplate)

            ' A text passed as the third argument replaces the generated long text, but the tech
            ' name is still numbered, here NewTemplate_2.
            Dim lSecond As WebTemplate = CType(lFactory.CreateNewTemplate(False, "", "Sales"), WebTemplate)
            Assert.Equal("NewTemplate_2", lSecond.TechName)
            Assert.Equal("Sales", lSecond.TxtLG)
            WebTemplateFactory.RegisterTemplateOrLibrary(lSecond)
            ' Another object under a registered name is not stored; the registered one becomes current.
            WebTemplateFactory.RegisterTemplateOrLibrary(lFactory.CreateNewTemplate(False, "NewTemplate_1"))
            Assert.Same(lFirst, WebTemplateFactory.CurTemplate)
            Assert.Same(lFirst, WebTemplateFactory.AllTemplates("NewTemplate_1"))

            ' Passing True creates a library, so its root element is bi:library and its long text
            ' is empty even though a tech name was given.
            Dim lLibrary As WebTemplate = CType(lFactory.CreateNewTemplate(True, "LIB"), WebTemplate)
            Assert.Equal("bi:library", lLibrary.XML.DocumentElement.Name)
            Assert.Equal("", lLibrary.TxtLG)

            Assert.Same(lFirst, WebTemplateFactory.FindTemplateByTechName("NewTemplate_1"))
            ' Real XML is loaded so the owner-document lookup has nodes to work on. Both a node
            ' inside the document and the document itself are expected to resolve to the same
            ' template.
            lFirst.SetXMLFromStringDirect("<bi:bisp xmlns:bi='" & BisP & "'><bi:item name='A' type='CHART'/></bi:bisp>")
            Assert.Same(lFirst, WebTemplateFactory.FindTemplateByOwnerDocument(lFirst.XML.DocumentElement.FirstChild))
            Assert.Same(lFirst, WebTemplateFactory.FindTemplateByOwnerDocument(lFirst.XML))

            ' Both rename paths are checked: the TechName setter and UpdateTemplateTextAndName.
            ' Each one is expected to re-key AllTemplates under the new name, drop the old key and
            ' raise TemplateRenamed with the old and new names.
            lFirst.TechName = "SALES_A"
            lSecond.UpdateTemplateTextAndName("SALES_B", "Sales B")
            Assert.True(WebTemplateFactory.AllTemplates.ContainsKey("SALES_A"))
            Assert.False(WebTemplateFactory.AllTemplates.ContainsKey("NewTemplate_1"))
            Assert.Same(lSecond, WebTemplateFactory.AllTemplates("SALES_B"))
            Assert.Equal("Sales B", lSecond.TxtLG)
            Assert.Contains("NewTemplate_1>SALES_A", lRenamed)
            Assert.Contains("NewTemplate_2>SALES_B", lRenamed)

            ' lFirst is forced to be current and lCurrent is then cleared, so the recorded
            ' CurTemplateChanged sequence starts exactly at the close.
            WebTemplateFactory.ActivateTemplateForced(lFirst)
            lCurrent.Clear()
            ' Closing the current template unregisters it and makes the remaining lSecond current.
            ' Deleting the last one empties the registry and sets CurTemplate to Nothing, which is
            ' why lCurrent ends as {lSecond, Nothing}.
            WebTemplateFactory.CloseTemplate(lFirst)
            Assert.Null(WebTemplateFactory.FindTemplateByTechName("SALES_A"))
            Assert.Same(lSecond, WebTemplateFactory.CurTemplate)
            WebTemplateFactory.DeleteTemplate(lSecond)
            Assert.Equal(0, WebTemplateFactory.AllTemplates.Count)
            Assert.Null(WebTemplateFactory.CurTemplate)
            Assert.Equal({lSecond, Nothing}, lCurrent.ToArray())
            ' Each Before event comes ahead of its After event, the close pair comes ahead of the
            ' delete pair, and the names are the ones in effect after the renames.
            Assert.Equal({"before close SALES_A", "after close SALES_A", "before delete SALES_B", "after delete SALES_B"}, lEvents.ToArray())
        Finally
            ' The same delegate instances are detached here; otherwise the static events would
            ' keep writing into this test's lists.
            RemoveHandler WebTemplateFactory.TemplateRenamed, lOnRenamed
            RemoveHandler WebTemplateFactory.BeforeTemplateClose, lOnBeforeClose
            RemoveHandler WebTemplateFactory.AfterTemplateClose, lOnAfterClose
            RemoveHandler WebTemplateFactory.BeforeTemplateDelete, lOnBeforeDelete
            RemoveHandler WebTemplateFactory.AfterTemplateDelete, lOnAfterDelete
            RemoveHandler WebTemplateFactory.CurTemplateChanged, lOnCurrent
            WebTemplateFactory.AllTemplates = lSaved
        End Try
    End Sub

    ''' <summary>
    ''' Texts are checked on their way into and out of the backend table types, then through a
    ''' template copy and through a library item built on the template's root.
    ''' </summary>
    <Fact>
    Public Sub TemplateTextsGoThroughTheBackendTables()
        Dim lTemplate As WebTemplate = NewRegisteredTemplate("<bi:bisp xmlns:bi='" & BisP & "'/>")
        Dim lIn As New RSZW_X_TEMPLATETEXTTable
        ' Three rows go in: a complete German row, a row keyed "???" that the assertions expect to
        ' be dropped, and a row with no language. That leaves 2 local rows.
        For Each lRow As String() In {({"T1", "DE", "Umsatz"}), ({"???", "DE", "skipped"}), ({"T2", Nothing, "Sales"})}
            Dim lText As RSZW_X_TEMPLATETEXT = lIn.CreateNewRow()
            lText.TEXT_KEY = lRow(0) : lText.LANGU = lRow(1) : lText.TEXT = lRow(2)
            lIn.Add(lText)
        Next
        lTemplate.SetTemplateTextsFromR3Table(lIn)
        Assert.Equal(2, lTemplate.TemplateTexts.Rows.Count)
        ' The local table carries a combined column built as key, colon, text, so T1 with Umsatz
        ' gives "T1:Umsatz".
        Assert.Equal("T1:Umsatz", CStr(lTemplate.TemplateTexts.Rows(0)("KEY:TEXT")))

        ' lOut starts as Nothing and is read afterwards, so GetTemplateTextsFromR3Table must
        ' create the table and hand it back through its ByRef parameter.
        Dim lOut As RSZW_X_TEMPLATETEXTTable = Nothing
        lTemplate.GetTemplateTextsFromR3Table(lOut)
        Assert.Equal(2, lOut.Count)
        ' The first row written out gets TEXT_ORDNUMC "000". The row that came in without a
        ' language goes out with the connection's BWLanguage.
        Assert.Equal({"T1", "DE", "Umsatz", "000"}, {lOut(0).TEXT_KEY, lOut(0).LANGU, lOut(0).TEXT, lOut(0).TEXT_ORDNUMC})
        Assert.Equal({"T2", CommunicationFactory.SAPConnection.BWLanguage, "Sales"}, {lOut(1).TEXT_KEY, lOut(1).LANGU, lOut(1).TEXT})

        Dim lHead As New RSDT_X_HEADTXTTable
        lHead.Add(New RSDT_X_HEADTXT With {.OBJID = "H1", .LANGU = "EN", .TXTLG = "Header"})
        lTemplate.SetTemplateHeadTxtFromR3Table(lHead)
        Assert.Equal("Header", CStr(lTemplate.TemplateHeadTxts.Rows(0)("TXTLG")))

        ' CopyContentFromTemplate is expected to copy the XML, the head texts and the template
        ' texts. The texts land in a separate table instance, so editing one template's texts does
        ' not touch the other's.
        Dim lCopy As WebTemplate = NewRegisteredTemplate(Nothing)
        lCopy.CopyContentFromTemplate(lTemplate)
        Assert.Equal(lTemplate.XML.OuterXml, lCopy.XML.OuterXml)
        Assert.Equal(2, lCopy.TemplateTexts.Rows.Count)
        Assert.NotSame(lTemplate.TemplateTexts, lCopy.TemplateTexts)
        Assert.Equal("Header", CStr(lCopy.TemplateHeadTxts.Rows(0)("TXTLG")))

        ' The item is built on the template's root element. SetTextFromR3Table puts the head row's
        ' TXTLG into the item's TEXT column.
        Dim lItem As New WebLibItem(lTemplate.XML.DocumentElement)
        lItem.SetTextFromR3Table(lHead, lIn)
        Assert.Equal("Header", CStr(lItem.HeadTexts.Rows(0)("TEXT")))
        Dim lHeadOut As RSDT_X_HEADTXTTable = Nothing
        Dim lItemOut As RSZW_X_TEMPLATETEXTTable = Nothing
        ' Both tables come back through ByRef parameters. Item texts keep the order T1, T2, and
        ' the missing language is filled with BWLanguage; the head table comes back with no rows.
        lItem.GetTextIntoR3Table(lHeadOut, lItemOut)
        Assert.Equal({"T1", "T2"}, lItemOut.Select(Function(r) r.TEXT_KEY).ToArray())
        Assert.Equal(CommunicationFactory.SAPConnection.BWLanguage, lItemOut(1).LANGU)
        Assert.Equal(0, lHeadOut.Count)
    End Sub

    <Fact>
    Public Sub SmallClassesKeepTheirRules()
        ' WADTextObjectKey reads "name|row,col", so "TEXT_1|3,4" gives row 3 and column 4. A key
        ' without a column leaves Row at -1 and logs an entry containing "$ failed: " followed by
        ' the key.
        Dim lKey As New WADTextObjectKey("TEXT_1|3,4")
        Assert.Equal({3, 4}, {lKey.Row, lKey.Col})
        Dim lBad As New WADTextObjectKey("TEXT_2|7")
        Assert.Equal(-1, lBad.Row)
        Assert.Contains(Log.Entries, Function(e) e.Contains("$ failed: TEXT_2|7"))

        Dim lTemplate As WebTemplate = NewRegisteredTemplate("<bi:bisp xmlns:bi='" & BisP & "'><bi:item name='C1' type='CHART'/></bi:bisp>")
        Dim lLine As WebTemplate.GotoLineEventArgs = Nothing
        Dim lHighLighted As String = Nothing
        ' These are instance events on a template that lives only in this test, so they are not
        ' detached afterwards.
        AddHandler lTemplate.GotoLine, Sub(s, a) lLine = a
        AddHandler lTemplate.HighLightItem, Sub(s, a) lHighLighted = a.ItemName
        ' GotoLineEventArgs reads its key in the same row,col form, so "K|5,6" gives row 5 and
        ' column 6.
        lTemplate.RaiseEventGotoLine(New WebTemplate.GotoLineEventArgs(Me, lTemplate, "K|5,6", "x"))
        Assert.Equal({5, 6}, {lLine.Row, lLine.Col})
        lTemplate.RaiseEventHighLightItem(CType(lTemplate.XML.DocumentElement.FirstChild, System.Xml.XmlElement))
        Assert.Equal("C1", lHighLighted)

        ' The clone is independent: changing its ValueKey to W leaves the original at V.
        Dim lPair As New WebNameValuePair With {.Name = "N", .ValueKey = "V"}
        Dim lClone As IWebNameValuePair = lPair.Clone()
        lClone.ValueKey = "W"
        Assert.Equal({"N", "V", "W"}, {lClone.Name, lPair.ValueKey, lClone.ValueKey})

        ' WebTemplate35 numbers its new templates in the same way. TechnameIsNew stays True only
        ' while the generated name is kept. After a rename, TechText reads "text [name]", and a
        ' library created with only a name gives just the name.
        Dim lOld As WebTemplate35 = WebTemplate35.CreateNewTemplate(False)
        Assert.Equal("NewTemplate_1", lOld.TechName)
        Assert.True(lOld.TechnameIsNew())
        lOld.UpdateTemplateTextAndName("OLD_T", "Old")
        Assert.Equal("Old [OLD_T]", lOld.TechText())
        Assert.False(lOld.TechnameIsNew())
        Assert.Equal("OLD_T", WebTemplate35.CreateNewTemplate(True, "OLD_T").TechText())

        ' A fresh library is initial. Marking it new is not enough for ToBeSaved until a tech name
        ' and text are set, after which TechText follows the same "text [name]" form.
        Dim lLib As New WebItemLib35(New UDController)
        Assert.True(lLib.IsInitial)
        lLib.IsNew = True
        Assert.False(lLib.ToBeSaved())
        lLib.TechName = "L1" : lLib.Text = "Library"
        Assert.Equal("Library [L1]", lLib.TechText())
        Assert.True(lLib.ToBeSaved())
        ' Without a callback ObtainRepresentationAT returns False. With the identity callback it
        ' returns whatever the callback returns for its argument.
        Assert.False(lLib.ObtainRepresentationAT(True))
        lLib.ObtainRepresentationCallBackAT = Function(v) v
        Assert.Equal({True, False}, {lLib.ObtainRepresentationAT(True), lLib.ObtainRepresentationAT(False)})
    End Sub
End Class
