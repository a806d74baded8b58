Imports System.Collections.Generic
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Xml
Imports Xunit
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.wad.pageobjects
Imports com.sap.bi.et.wad.wadconst

Public Class ErrorPageTests

    ''' <summary>
    ''' {0} names the chart and {1} the provider it references. DP_1 is the only provider defined,
    ''' so any other value leaves a dangling reference.
    ''' </summary>
    Private Const cBody As String = "<bi:data_provider type='QUERY_VIEW_DATA_PROVIDER' name='DP_1'><bi:param name='QUERY' value='Q1'/></bi:data_provider>" &
        "<bi:item type='CHART' name='{0}'><bi:param name='DATA_PROVIDER_REF' value='{1}'/></bi:item>"
    Private Const cNotes As String = "<BIHTMLPARSENOTES><ERROR line='12' column='5'>Unclosed tag div</ERROR></BIHTMLPARSENOTES>"
    Private Const cResult As String = "<VALIDATIONRESULT><MESSAGE type='E' object='CHART_1'>{0}</MESSAGE><MESSAGE type='I'>Check finished</MESSAGE></VALIDATIONRESULT>"
    Private Const cNoEntries As String = "<VALIDATIONRESULT><MESSAGE type='I'>Check finished</MESSAGE><MESSAGE type='S'>Saved</MESSAGE></VALIDATIONRESULT>"

    Private Shared Function TemplateXml(ByVal iBody As String) As String
        ' Here xhtml is the default namespace, so html and body carry no prefix.
        Return "<bi:bisp xmlns:bi='http://xml.sap.com/2005/01/bi/wad/bisp' xmlns='http://www.w3.org/1999/xhtml'><html><body>" & iBody & "</body></html></bi:bisp>"
    End Function

    Private Shared Function NewTemplate(ByVal iXml As String) As WebTemplate
        ' A GUID in the name keeps the templates registered by these tests from clashing in the
        ' shared factory.
        Dim lTemplate As WebTemplate = New WebTemplateFactory(New com.sap.bi.et.wad.WADSnapShots.UDController).CreateNewTemplate(False, "ERR_" & Guid.NewGuid().ToString("N"))
        lTemplate.SetXMLFromStringDirect(iXml)
        Return lTemplate
    End Function

    Private Shared Function Doc(ByVal iXml As String) As BExXMLDoc
        Dim lDoc As New BExXMLDoc
        lDoc.LoadXml(iXml)
        Return lDoc
    End Function

    ''' <summary>
    ''' Polls every 50 ms for up to 5 seconds and returns False on timeout, so an assertion fails
    ''' rather than hanging while pages are produced on background threads.
    ''' </summary>
    Private Shared Function WaitFor(ByVal iCondition As Func(Of Boolean)) As Boolean
        Dim lEnd As Date = Date.Now.AddSeconds(5)
        Do Until iCondition()
            If Date.Now > lEnd Then Return False
            Thread.Sleep(50)
        Loop
        Return True
    End Function

    Private Shared Function Page(ByVal iURL As String) As XmlDocument
        Dim lPage As New XmlDocument
        ' The pushed URL is a file URI; LocalPath turns it into a path, and the page has to be
        ' well-formed XML to load.
        lPage.Load(New Uri(iURL).LocalPath)
        Return lPage
    End Function

    Private Shared Function Rows(ByVal iPage As XmlDocument, ByVal iClass As String) As XmlNodeList
        Return iPage.SelectNodes("//h:tr[@class='" & iClass & "']", BINamespaceManager.xmlnsmgr)
    End Function

    Private Shared Function Member(ByVal iType As Type, ByVal iName As String) As MemberInfo
        ' Reflection finds a non-public static member by name; if the name is absent, GetMember
        ' returns an empty array and the index throws.
        Return iType.GetMember(iName, BindingFlags.NonPublic Or BindingFlags.Static)(0)
    End Function

    ''' <summary>Collects the ErrorsUpdate events of one template (Nothing: those without one).</summary>
    Private Class ErrorEvents
        Public ReadOnly URLs As New List(Of String)
        Public ReadOnly Threads As New List(Of String)
        Private ReadOnly mTemplate As WebTemplate
        Public Sub New(ByVal iTemplate As WebTemplate)
            mTemplate = iTemplate
            ' The handler hangs on a shared static event, so Detach has to run in a Finally block
            ' or it goes on recording in later tests.
            AddHandler WebTemplateFactory.ErrorsUpdate, AddressOf OnUpdate
        End Sub
        Private Sub OnUpdate(ByVal iURL As String, ByVal iTemplate As WebTemplate)
            ' This is a reference test; built with Nothing, the collector records only events that
            ' carry no template.
            If iTemplate IsNot mTemplate Then Return
            ' Events come in on the pusher thread while the test reads, so this lock guards both
            ' lists as well as Count.
            SyncLock URLs
                URLs.Add(iURL)
                Threads.Add(Thread.CurrentThread.Name)
            End SyncLock
        End Sub
        Public Function Count() As Integer
            SyncLock URLs
                Return URLs.Count
            End SyncLock
        End Function
        Public Sub Detach()
            RemoveHandler WebTemplateFactory.ErrorsUpdate, AddressOf OnUpdate
        End Sub
    End Class

    <Fact>
    Public Sub HasErrorsFollowsParseNotesAndValidationEntries()
        Dim lTemplate As WebTemplate = NewTemplate(TemplateXml(String.Format(cBody, "CHART_1", "DP_1")))
        lTemplate.SetErrors(Doc(cNotes))
        lTemplate.SetValidationErrors(Doc(cNoEntries))
        ' Parse notes with an ERROR make the template faulty even though validation has no E
        ' message.
        Assert.True(lTemplate.HasErrors())
        lTemplate.SetErrors(Doc("<BIHTMLPARSENOTES />"))
        Assert.False(lTemplate.HasErrors())
        lTemplate.SetValidationErrors(Doc(String.Format(cResult, "Query Q1 does not exist")))
        Assert.True(lTemplate.HasErrors())
        ' A warning is an error entry too; without any validation result the template counts as faulty.
        lTemplate.SetValidationErrors(Doc("<R><M type='W'>Old style</M></R>"))
        Assert.True(lTemplate.HasErrors())
        ' Clearing the validation result makes HasErrors true again.
        lTemplate.SetValidationErrors(Nothing)
        Assert.True(lTemplate.HasErrors())
    End Sub

    <Fact>
    Public Sub SetParseResultForTemplateATReachesOnlyTheNamedTemplate()
        Dim lNamed As WebTemplate = NewTemplate(TemplateXml(""))
        Dim lOther As WebTemplate = NewTemplate(TemplateXml(""))
        Try
            WebTemplateFactory.RegisterTemplateOrLibrary(lNamed)
            WebTemplateFactory.RegisterTemplateOrLibrary(lOther)
            lNamed.SetValidationErrors(Doc(cNoEntries))
            lOther.SetValidationErrors(Doc(cNoEntries))
            WebTemplateFactory.SetParseResultForTemplateAT(lNamed.TechName, Doc(cNotes))
            ' The result is delivered by TechName among the registered templates; a name that
            ' matches none is ignored without an exception.
            WebTemplateFactory.SetParseResultForTemplateAT("NO_SUCH_TEMPLATE", Doc(cNotes))
            Assert.True(lNamed.HasErrors())
            Assert.False(lOther.HasErrors())
        Finally
            ' Closing in Finally removes both templates from the shared factory even when an
            ' assertion fails.
            WebTemplateFactory.CloseTemplate(lNamed)
            WebTemplateFactory.CloseTemplate(lOther)
        End Try
    End Sub

    <Fact>
    Public Sub ForceErrorsUpdatePushesAPageOncePerChange()
        ' The fixture adds a dangling reference to DP_MISSING and an unknown item type, so each
        ' row class the assertions below check appears on the page.
        Dim lTemplate As WebTemplate = NewTemplate(TemplateXml(String.Format(cBody, "CHART_1", "DP_MISSING") & "<bi:item type='NO_SUCH_TYPE' name='ODD_1'/>"))
        lTemplate.SetErrors(Doc(cNotes))
        lTemplate.SetValidationErrors(Doc(String.Format(cResult, "Query Q1 does not exist")))
        Dim lEvents As New ErrorEvents(lTemplate)
        Try
            WebTemplateFactory.RegisterTemplateOrLibrary(lTemplate)
            lTemplate.ForceErrorsUpdate()
            Assert.True(WaitFor(Function() lEvents.Count >= 1))
            lTemplate.ForceErrorsUpdate()
            ' The second call comes with nothing changed, so no second page is pushed and the
            ' count stays 1.
            Assert.Equal(1, lEvents.Count)
            ' LastErrorURLFN holds the URL of the page pushed last.
            Assert.Equal(lEvents.URLs(0), lTemplate.LastErrorURLFN)

            Dim lPage As XmlDocument = Page(lEvents.URLs(0))
            ' The last cell of a parse-note row holds the message, and the row text includes line
            ' and column as 12:5.
            Assert.Equal("Unclosed tag div", Rows(lPage, "parsenote")(0).LastChild.InnerText)
            Assert.Contains("12:5", Rows(lPage, "parsenote")(0).InnerText)
            Assert.Equal(1, Rows(lPage, "validation").Count)
            Assert.Contains("Query Q1 does not exist", Rows(lPage, "validation")(0).InnerText)
            ' The reference and type rows quote the offending names in single quotes.
            Assert.Contains("'DP_MISSING'", Rows(lPage, "reference")(0).InnerText)
            Assert.Contains("'NO_SUCH_TYPE'", Rows(lPage, "type")(0).InnerText)

            ' Mended: a new page that says there are no errors.
            lTemplate.SetXMLFromStringDirect(TemplateXml(String.Format(cBody, "CHART_1", "DP_1")))
            lTemplate.SetErrors(Doc("<BIHTMLPARSENOTES />"))
            lTemplate.SetValidationErrors(Doc(cNoEntries))
            lTemplate.ForceErrorsUpdate()
            ' The mended template counts as a change, so a second page is pushed.
            Assert.True(WaitFor(Function() lEvents.Count >= 2))
            lPage = Page(lEvents.URLs(1))
            Assert.Equal(0, lPage.SelectNodes("//h:tr", BINamespaceManager.xmlnsmgr).Count)
            Assert.NotNull(lPage.SelectSingleNode("//h:p[@class='noerrors']", BINamespaceManager.xmlnsmgr))
        Finally
            lEvents.Detach()
            WebTemplateFactory.CloseTemplate(lTemplate)
        End Try
    End Sub

    <Fact>
    Public Sub WithoutACurrentTemplateTheUpdateCarriesNothing()
        Dim lTemplate As WebTemplate = NewTemplate(TemplateXml(""))
        ' Built with Nothing, this collector sees only updates raised without a template.
        Dim lEvents As New ErrorEvents(Nothing)
        ' The current template is shared across tests, so the previous one is put back in Finally.
        Dim lPrevious As WebTemplate = WebTemplateFactory.CurTemplate
        Try
            WebTemplateFactory.ActivateTemplateIfNotCurrent(Nothing)
            WebTemplateFactory.ForceErrorsUpdate(lTemplate)
            ' With no current template, forcing an update raises the event with a Nothing URL and
            ' no template.
            Assert.Contains(Nothing, lEvents.URLs)
        Finally
            lEvents.Detach()
            WebTemplateFactory.ActivateTemplateIfNotCurrent(lPrevious)
        End Try
    End Sub

    <Fact>
    Public Sub TntValidationFollowsConnectionAndRegistry()
        Dim lConnection As Connection = CommunicationFactory.SAPConnection
        ' The connection setting is shared; its old value and the registry key are restored in
        ' Finally.
        Dim lOldSetting As String = lConnection.WAD_VALIDATE_TNTITEM
        Const cKey As String = "WAD\WAD_VALIDATE_TNTITEM"
        Dim lTemplate As WebTemplate = NewTemplate(TemplateXml(String.Format(cBody, "CHART_1", "DP_1")))
        Dim lEvents As New ErrorEvents(lTemplate)
        Try
            ' Connection, registry value (Nothing: absent), whether TNT validation is required.
            For Each lCase As String() In New String()() {({"1", Nothing, "True"}), ({"1", "-1", "True"}), ({"-1", Nothing, "False"}),
                                          ({"-1", "-1", "False"}), ({"-1", "0", "True"}), ({"", Nothing, "True"}), ({"", "-1", "False"})}
                lConnection.WAD_VALIDATE_TNTITEM = lCase(0)
                ' The key is removed first so the absent case really tests a missing value, not
                ' one left over from an earlier case.
                BExRegistryServices.HKLMValues.Remove(cKey)
                If lCase(1) IsNot Nothing Then BExRegistryServices.HKLMValues(cKey) = lCase(1)
                ' The case is joined into the failure message, so a failure shows which row
                ' failed.
                Assert.True(CBool(lCase(2)) = WebTemplateFactory.TNT_Validation_Required(), String.Join(",", lCase))
            Next

            ' The stand-alone required-column message clears the page unless TNT validation is required.
            lTemplate.SetValidationErrors(Doc(String.Format(cResult, "Column X unresolved or empty. Close and reopen template")))
            Dim lCleared As New ErrorEvents(Nothing)
            Try
                WebTemplateFactory.RegisterTemplateOrLibrary(lTemplate)
                lTemplate.ForceErrorsUpdate()
                ' The page is cleared: an update without a template arrives, none for this
                ' template, and LastErrorURLFN is empty.
                Assert.Contains(Nothing, lCleared.URLs)
                Assert.Equal(0, lEvents.Count)
                Assert.Equal("", lTemplate.LastErrorURLFN)
            Finally
                lCleared.Detach()
            End Try
            lConnection.WAD_VALIDATE_TNTITEM = "1"
            lTemplate.SetValidationErrors(Doc(String.Format(cResult, "Column Y unresolved or empty. Close and reopen template")))
            ' With the connection at "1", validation is required, so the same kind of message now
            ' produces a page for this template.
            lTemplate.ForceErrorsUpdate()
            Assert.True(WaitFor(Function() lEvents.Count >= 1))
            Assert.Contains("Column Y", Page(lEvents.URLs(0)).InnerText)
        Finally
            lEvents.Detach()
            WebTemplateFactory.CloseTemplate(lTemplate)
            lConnection.WAD_VALIDATE_TNTITEM = lOldSetting
            BExRegistryServices.HKLMValues.Remove(cKey)
        End Try
    End Sub

    <Fact>
    Public Sub BackgroundPusherPushesUntilErrorsKillThread()
        Dim lTemplate As WebTemplate = NewTemplate(TemplateXml(String.Format(cBody, "CHART_" & Guid.NewGuid().ToString("N"), "DP_1")))
        Dim lEvents As New ErrorEvents(lTemplate)
        Dim lOldWait As Integer = PubSettings.AppSettings.ErrorUpdateWaitTime
        Dim lOldStop As Integer = WebTemplateFactory.ErrorUpdateWaitTimeMS
        Dim lThreadField As FieldInfo = CType(Member(GetType(WebTemplateFactory), "fErrorsPushingThread"), FieldInfo)
        ' The factory's private pusher thread is read through reflection so the test can watch it
        ' stop.
        Dim lPusher As Thread = CType(lThreadField.GetValue(Nothing), Thread)
        Try
            ' A wait time of 0 lets the pusher push right after registration, without
            ' ForceErrorsUpdate.
            PubSettings.AppSettings.ErrorUpdateWaitTime = 0
            WebTemplateFactory.RegisterTemplateOrLibrary(lTemplate)
            Assert.True(WaitFor(Function() lEvents.Count >= 1))
            ' The event is raised on the background thread named ErrorPusher, not on the test's
            ' thread.
            Assert.Equal("ErrorPusher", lEvents.Threads(0))

            WebTemplateFactory.ErrorsKillThread()
            ' After ErrorsKillThread, the thread ends within the wait.
            Assert.True(WaitFor(Function() Not lPusher.IsAlive))
        Finally
            lEvents.Detach()
            WebTemplateFactory.CloseTemplate(lTemplate)
            PubSettings.AppSettings.ErrorUpdateWaitTime = lOldWait
            If Not lPusher.IsAlive Then
                ' Other tests keep a working pusher: started again by the factory's own start routine.
                WebTemplateFactory.ErrorUpdateWaitTimeMS = lOldStop
                CType(Member(GetType(WebTemplateFactory), "ErrorsThreadStart"), MethodInfo).Invoke(Nothing, Nothing)
            End If
        End Try
    End Sub

    <Fact>
    Public Sub PreviewIsPushedOncePerChangeOnlyWhileEnabled()
        Dim lTemplate As WebTemplate = NewTemplate(TemplateXml(String.Format(cBody, "CHART_" & Guid.NewGuid().ToString("N"), "DP_1")))
        Dim lURLs As New List(Of String)
        Dim lHandler As WebTemplatePreviewPusher.PreviewUpdateEventHandler =
            Sub(iURL As String, iTemplate As WebTemplate)
                ' The handler records only this template's pushes, under a lock because they
                ' arrive on the pusher thread.
                If iTemplate Is lTemplate Then SyncLock lURLs : lURLs.Add(iURL) : End SyncLock
            End Sub
        Dim lOldDelay As Integer = WebTemplatePreviewPusher.PreviewPusherDelayTimeMS
        Dim lOldEnabled As Boolean = WebTemplatePreviewPusher.Enabled
        AddHandler WebTemplatePreviewPusher.PreviewUpdate, lHandler
        Try
            WebTemplatePreviewPusher.Enabled = True
            ' A 100 ms delay keeps the waits below short; the old delay and Enabled flag are
            ' restored in Finally.
            WebTemplatePreviewPusher.PreviewPusherDelayTimeMS = 100
            ' A pusher started earlier in this process may sleep a full minute: the class's own
            ' start routine gives one that waits the short delay.
            CType(Member(GetType(WebTemplatePreviewPusher), "PreviewThreadStart"), MethodInfo).Invoke(Nothing, Nothing)
            WebTemplateFactory.RegisterTemplateOrLibrary(lTemplate)
            lTemplate.ForceErrorsUpdate()
            Assert.True(WaitFor(Function() lURLs.Count >= 1))
            Thread.Sleep(500)
            ' 500 ms covers several delays with no further push, so an unchanged template is
            ' pushed once.
            Assert.Single(lURLs)
            Dim lSplit As New WADSplitTemplate
            lSplit.XMLToSplitTemplate(Doc(lTemplate.CurrentBestXML.OuterXml))
            Assert.False(String.IsNullOrEmpty(lSplit.HTMLText))
            ' The pushed file holds exactly the HTML text that splitting the template's
            ' CurrentBestXML produces.
            Assert.Equal(lSplit.HTMLText, File.ReadAllText(New Uri(lURLs(0)).LocalPath))

            ' Disabled: a change is not pushed until the pusher is enabled again.
            WebTemplatePreviewPusher.Enabled = False
            lTemplate.SetXMLFromStringDirect(TemplateXml(String.Format(cBody, "CHART_" & Guid.NewGuid().ToString("N"), "DP_1")))
            lTemplate.ForceErrorsUpdate()
            Thread.Sleep(1000)
            ' While disabled, a second of waiting brings no push for the changed template.
            Assert.Single(lURLs)
            WebTemplatePreviewPusher.Enabled = True
            ' Re-enabling lets the pending change through as a second push.
            Assert.True(WaitFor(Function() lURLs.Count >= 2))
        Finally
            ' The handler is removed from the static event so later tests do not feed this list.
            RemoveHandler WebTemplatePreviewPusher.PreviewUpdate, lHandler
            WebTemplatePreviewPusher.PreviewPusherDelayTimeMS = lOldDelay
            WebTemplatePreviewPusher.Enabled = lOldEnabled
            WebTemplateFactory.CloseTemplate(lTemplate)
        End Try
    End Sub

End Class
