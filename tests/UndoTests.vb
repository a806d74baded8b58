Imports Xunit
Imports com.sap.bi.et.wad.pageobjects
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.wad.WADSnapShots

''' <summary>
''' Each test builds its own controller and factory, so the undo history holds only the steps that
''' test stores.
''' </summary>
Public Class UndoTests

    <Fact>
    Public Sub UndoRestoresTheTemplateAndHandsListenersTheirContext()
        Dim lController As New UDController
        Dim lFactory As New WebTemplateFactory(lController)
        ' The single item C1 is what the XPath check after the undo looks for, so it proves the
        ' stored XML came back.
        Dim lTemplate As WebTemplate = NewRegisteredTemplate("<bi:bisp xmlns:bi='" & BisP & "'><bi:item name='C1' type='CHART'/></bi:bisp>", lFactory)
        Dim lName As String = lTemplate.TechName
        lTemplate.TxtLG = "Before"
        lTemplate.TemplateTexts.AddLOCALTEXTRow("HDR", "EN", "Header", "HDR:Header")
        lTemplate.TemplateTexts.AddLOCALTEXTRow("FTR", "DE", "Fuss", "FTR:Fuss")
        Dim lTexts = Function() String.Join(" ", lTemplate.TemplateTexts.Rows.Cast(Of WADTmplLocalTexts.LOCALTEXTRow).Select(Function(r) r.KEY & "/" & r.LANG & "=" & r._TEXT))
        Dim lListener As New Object
        Dim lRestored As Object = Nothing
        Dim lChanges As New List(Of WebTemplate.TemplateChangedEventArgs.EnumTemplateChangedEventType)
        ' The listener object is the key: the restore handler asks for the context stored under
        ' that same object.
        AddHandler lTemplate.SerializeStep, Sub(s, a) a.AddContext(lListener, "listener state")
        Dim lLastStep As UDDeSerializeStepEventArgs = Nothing
        ' RestoreStep is shared by every template, so this handler ignores other senders and is
        ' removed in Finally to keep it out of other tests.
        Dim lOnRestore As WebTemplate.RestoreStepEventHandler = Sub(s, a)
                                                                      If s Is lTemplate Then lRestored = a.GetMyContext(lListener) : lLastStep = a
                                                                  End Sub
        AddHandler WebTemplate.RestoreStep, lOnRestore
        AddHandler lTemplate.TemplateChanged, Sub(s, a) lChanges.Add(a.ChangeType)
        Try
            ' Step 1 holds HDR/EN=Header and FTR/DE=Fuss; the edits that follow make step 2 hold
            ' Kopf, Fuss and Body.
            lTemplate.StoreStep(1, "texts")
            CType(lTemplate.TemplateTexts.Rows(0), WADTmplLocalTexts.LOCALTEXTRow)._TEXT = "Kopf"
            lTemplate.TemplateTexts.AddLOCALTEXTRow("BODY", "EN", "Body", "BODY:Body")
            lTemplate.StoreStep(2, "rename")

            ' Every change from here on is to something the assertions below expect the undo to
            ' put back.
            lTemplate.TechName = lName & "_NEW"
            lTemplate.TxtLG = "After"
            lTemplate.TemplateTexts.Clear()
            lTemplate.TemplateType = IWebTemplate.EnumTemplateType.CompleteWebReport_Template
            lTemplate.SetXMLFromStringDirect("<bi:bisp xmlns:bi='" & BisP & "'/>")
            ' The assertions below expect none of these changes to raise TemplateChanged; the only
            ' event expected is the single Restore.
            lTemplate.SetTemplateStateXMLInvalid()

            ' The latest step, 2, is undone first.
            Assert.True(lController.Undo())
            Assert.Equal(lName, lTemplate.TechName)
            ' The rename is expected to be undone in the factory's registry as well, under the old
            ' key only.
            Assert.Same(lTemplate, WebTemplateFactory.AllTemplates(lName))
            Assert.False(WebTemplateFactory.AllTemplates.ContainsKey(lName & "_NEW"))
            Assert.Equal("Before", lTemplate.TxtLG)
            Assert.Equal(IWebTemplate.EnumTemplateType.Standard_Template, lTemplate.TemplateType)
            Assert.True(lTemplate.TemplateState.XMLValid)
            Assert.NotNull(lTemplate.XML.SelectSingleNode("//bi:item[@name='C1']", BINamespaceManager.xmlnsmgr))
            Assert.Equal("listener state", CStr(lRestored))
            Assert.Equal({WebTemplate.TemplateChangedEventArgs.EnumTemplateChangedEventType.Restore}, lChanges.ToArray())
            ' The texts come back as a copy: editing them, then restoring the same step again, gives the stored rows.
            Assert.Equal("HDR/EN=Kopf FTR/DE=Fuss BODY/EN=Body", lTexts())
            lTemplate.TemplateTexts.Clear()
            ' Replaying the saved arguments after clearing the live rows proves the stored rows
            ' were not shared with them.
            lTemplate.RaiseEventRestoreStep(lLastStep)
            Assert.Equal("HDR/EN=Kopf FTR/DE=Fuss BODY/EN=Body", lTexts())
            ' The second undo reaches step 1, where row 0 still reads Header and BODY is absent.
            Assert.True(lController.Undo())
            Assert.Equal("HDR/EN=Header FTR/DE=Fuss", lTexts())
            ' With both steps used up, Undo returns False.
            Assert.False(lController.Undo())
        Finally
            RemoveHandler WebTemplate.RestoreStep, lOnRestore
        End Try
    End Sub

    <Fact>
    Public Sub AStepOfAnotherTemplateLeavesThisOneAndActivationReachesTheController()
        Dim lController As New UDController
        Dim lFactory As New WebTemplateFactory(lController)
        Dim lOther As WebTemplate = NewRegisteredTemplate("<bi:bisp xmlns:bi='" & BisP & "'/>", lFactory)
        Dim lTemplate As WebTemplate = NewRegisteredTemplate("<bi:bisp xmlns:bi='" & BisP & "'/>", lFactory)
        ' The only stored step belongs to the other template, so undoing it must leave the text
        ' set afterwards on this one.
        lOther.StoreStep(2, "other")
        lTemplate.TxtLG = "Kept"
        Assert.True(lController.Undo())
        Assert.Equal("Kept", lTemplate.TxtLG)

        ' Activating a template is expected to make it the controller's active primary.
        lTemplate.RaisePrimaryActivated()
        Assert.Same(lTemplate, lController.ActivePrimary)
    End Sub
End Class
