' Keeps a shared registry of open web templates keyed by technical name, tracks which one is
' current, and raises shared events as templates are created, registered, renamed, closed or
' deleted. New templates come from MakeNewTemplate, which picks a default name not yet used as a
' registry key; pattern templates are seeded from an XML file or from a minimal pattern element. A
' background thread started by the shared constructor repeatedly calls RefreshErrors for the
' current template. That call turns the template's best XML and parse errors into an error page
' and raises ErrorsUpdate with its local URL when the error state has changed. The registry, the
' current-template field and the last-error strings are shared by all instances and threads.
Option Explicit On 

Imports System
Imports System.IO
Imports System.Threading
Imports System.Xml
Imports System.Xml.Schema

Imports Microsoft.mshtml

Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.BExFileServices
Imports com.sap.bi.et.common.BExRegistryServices
Imports com.sap.bi.et.common.BExXMLServices

Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.wad.wadconst.rules
Imports com.sap.bi.et.wad.wadconst.WADR3Text

Imports com.sap.bi.et.wad.WADServices
Imports com.sap.bi.et.wad.WADSnapShots

Imports com.sap.bi.et.wad.wadll

Imports System.Timers

Imports com.sap.bi.et.Communication


Public Class WebTemplateFactory
    Implements IWebTemplateFactory


    ''' <summary>
    ''' Holds the first instance ever constructed, or whatever the DefInstance setter stored.
    ''' </summary>
    Protected Shared oDefInstance As IWebTemplateFactory
    Protected oUDController As UDController

#Region "Construction / Initialization"

    ''' <summary>
    ''' Only the first constructed instance becomes the default; later constructions leave
    ''' oDefInstance unchanged but still keep their own controller.
    ''' </summary>
    Public Sub New(ByVal iController As UDController)
        oUDController = iController
        If (oDefInstance Is Nothing) Then
            oDefInstance = Me
        End If
    End Sub

    ''' <summary>
    ''' The getter builds a factory with a fresh UDController when nothing was constructed or set.
    ''' Setting Nothing makes the next Get build a new one.
    ''' </summary>
    Public Shared Property DefInstance() As IWebTemplateFactory
        Get
            If (oDefInstance Is Nothing) Then
                Log.Push(" WARNING: CREATING DEF INSTANCE ")
                oDefInstance = New WebTemplateFactory(New UDController)
            End If
            Return oDefInstance
        End Get
        Set(ByVal value As IWebTemplateFactory)
            oDefInstance = value
        End Set
    End Property


    ''' <summary>
    ''' The shared constructor runs once, before first use of the type, so the error pusher thread
    ''' starts as soon as any shared member or instance is touched, even before a template exists.
    ''' </summary>
    Shared Sub New()
        ErrorsThreadStart()
    End Sub
#End Region

#Region "Properties"
    Public Property TheUDController() As UDController Implements IWebTemplateFactory.TheUDController
        Get
            Return oUDController
        End Get
        Set(ByVal value As UDController)
            oUDController = value
        End Set
    End Property
#End Region

#Region "Template List Information & Handling"

#Region "Template Creation"
    Public Function CreateNewTemplate(ByVal iAsFragment As Boolean, Optional ByVal iTechName As String = "", Optional ByVal iText As String = "") As IWebTemplate Implements IWebTemplateFactory.CreateNewTemplate
        Return MakeNewTemplate(iAsFragment, iTechName, iText)
    End Function

    ''' <summary>
    ''' An empty type name returns Nothing and creates no template. Otherwise a non-fragment
    ''' template is built, its XML is loaded from the type's pattern file or replaced by a single
    ''' pattern element, and the pattern version is stamped last.
    ''' </summary>
    Public Function CreateNewPatternTMPLTemplate(ByVal iTypeName As String, _
                                                 ByVal iPatternVersion As String, _
                                                 Optional ByVal iTechName As String = "", Optional ByVal iText As String = "") As IWebTemplate _
                                                 Implements IWebTemplateFactory.CreateNewPatternTMPLTemplate
        If iTypeName = String.Empty Then
            Log.Push(Log.Level.WARNING, String.Concat("$ Attempt to create emtpy typename: ", iTypeName), Nothing)
            Return Nothing
        End If

        ' Find the template.
        Dim sFn As String = String.Concat(WADDirectories.WADMDLANGMDITEM, iTypeName, "\BI__", iTypeName, "__IDA__1.xml")
        Dim newTemplate As WebTemplate = MakeNewTemplate(False, iTechName, iText)

        If File.Exists(ResolveFilename(sFn)) Then
            Dim xmlString As String = FileToString(sFn)
            newTemplate.SetXMLFromStringDirect(xmlString)
        Else
            Log.Push(Log.Level.WARNING, String.Concat("$ File not found: ", iTypeName), Nothing)
            ' The fallback element carries the type and the template's new tech name as its id, so
            ' the template still has a root node.
            newTemplate.SetXMLFromStringDirect(String.Concat("<bi:pattern type='", iTypeName, "' id='", newTemplate.TechName, "' xmlns:bi='" & BINamespaceManager.biuri & "' />"))
        End If

        newTemplate.SetPattern_and_Tool_Version(iPatternVersion)
        Return newTemplate
    End Function

    ''' <summary>
    ''' Used only by DefaultTextAndTechName, which resets it on every call, so numbering restarts at
    ''' 1 each time.
    ''' </summary>
    Private gCounter As Integer

    ''' <summary>
    ''' Fragments get a library root holding only a warning comment; non-fragments get no XML at
    ''' all. The template is not added to msTemplates here; registration happens separately through
    ''' RegisterTemplateOrLibrary.
    ''' </summary>
    Private Function MakeNewTemplate(ByVal iAsFragment As Boolean, Optional ByVal iTechName As String = "", Optional ByVal iText As String = "") As WebTemplate
        Dim newTemplate As WebTemplate = New WebTemplate(oUDController)
        With newTemplate
            If iAsFragment Then
                newTemplate.SetXMLFromStringDirect("<bi:library xmlns:bi='" & BINamespaceManager.biuri & "' >" & _
                          "<!-- " & _
                          "THIS IS A LIBRARY, NOT A TEMPLATE! " & vbNewLine & " INFORMATION CONTAINED WITHIN (LIB)ITEMS reflects the actual data. " & vbNewLine & _
                          "INFORMATION IN HERE MAY NOT REFLECT THE CURRENT (LIB)ITEM-STATE!!!" & _
                          "-->" & _
                          "</bi:library>")
                'Can't create an empty fragment here (no id to be found).. Everything to be done is done via CloneFragmentInto
            End If

            Dim sText, sTechName As String
            ' Without a tech name, the first free default name is used and a non-empty iText
            ' overrides the default text. With a tech name, iText is used as given, even when it
            ' is empty.
            If iTechName = String.Empty Then
                DefaultTextAndTechName(sText, sTechName)
                If Len(iText) > 0 Then sText = iText
            Else
                sTechName = iTechName
                sText = iText
            End If
            .TxtLG = sText
            .TechName = sTechName

            .IsNew = True
            .IsModified = False 'Otherwise they will compare different with the server version...
            'WAD_SAVE_2730583: no init. xml representation needed, so we can save empty templates,
            '             i.e. templates without any root node
            Return newTemplate
        End With
    End Function

    ''' <summary>
    ''' Tries 1, 2, 3 and so on until NewTemplate_n is not a key of msTemplates. For example, with
    ''' NewTemplate_1 and NewTemplate_2 registered, it yields NewTemplate_3 and the default text
    ''' followed by " 3". Only registered keys count as taken.
    ''' </summary>
    Private Function DefaultTextAndTechName(ByRef iText As String, ByRef iTechName As String) As Boolean
        gCounter = 0
        Do
            gCounter += 1
            iText = R3Text("ID_WP_TMPL_DEFAULT_TEXT", "New Template") & " " & gCounter
            iTechName = "NewTemplate_" & gCounter
        Loop While msTemplates.ContainsKey(iTechName)
    End Function

#End Region

    ''' <summary>
    ''' Existing Template List State
    ''' </summary>
    ''' <remarks></remarks>
#Region "List State"
    ''' <summary>
    ''' Keys are tech names and values are WebTemplate objects. Hashtable enumeration order is not
    ''' insertion order, which matters for ActivateNextTemplate.
    ''' </summary>
    Private Shared msTemplates As Hashtable = New Hashtable()


    ''' <summary>
    ''' The setter replaces the whole registry, and all shared lookups then see the new table.
    ''' </summary>
    Public Shared Property AllTemplates() As Hashtable
        Get
            Return msTemplates
        End Get
        Set(ByVal value As Hashtable)
            msTemplates = value
        End Set
    End Property

    ''' <summary>
    ''' Processing of Events regarding TemplateName / TechName change 
    ''' </summary>
    ''' <param name="iWebTemplate"> the template being renamed </param>
    ''' <param name="iOldTechName"> the old name </param>
    ''' <param name="iNewTechName"> a new name </param>
    ''' <remarks>Transfer information from Template.SetTechName ..</remarks>
    Friend Shared Sub ProcessTemplateRenaming(ByVal iWebTemplate As WebTemplate, ByVal iOldTechName As String, ByVal iNewTechName As String)
        ' The entry is moved only when the name actually changes, but TemplateRenamed is raised in
        ' both cases, so listeners also hear about same-name renames.
        Log.Debug.Assert(msTemplates.ContainsKey(iOldTechName), "No information provided", "")
        Log.Push("TemplateStorage: Rename Template" & iOldTechName & "->" & iNewTechName)
        If iOldTechName <> iNewTechName Then
            SyncLock msTemplates
                msTemplates.Remove(iOldTechName)
                msTemplates.Add(iNewTechName, iWebTemplate)
            End SyncLock
        End If
        RaiseEvent_TemplateRenamed(iWebTemplate, iOldTechName)
    End Sub

    ''' <summary>
    ''' Removal uses the template's current TechName, so a rename must already have moved the key
    ''' through ProcessTemplateRenaming, or the old key stays behind.
    ''' </summary>
    Private Shared Sub RemoveTemplateFromStore(ByVal iWebTemplate As WebTemplate)
        Log.Debug.Assert(msTemplates.ContainsKey(iWebTemplate.TechName), "No information provided", "")
        msTemplates.Remove(iWebTemplate.TechName)
    End Sub

#End Region

    ''' <summary>
    ''' Template List Actions:
    ''' This sub registers a template after loading it with the store
    ''' </summary>
    ''' <param name="iWebTemplate">Template to be added</param>
    ''' <remarks>
    ''' May also indicate that this template is a already registered template (the name of the registered template is returned)
    ''' </remarks>
#Region "List Actions"

    ''' <summary>
    ''' The IWebTemplate argument is passed to a WebTemplate parameter through an implicit narrowing
    ''' conversion, so any other implementation fails the cast at run time.
    ''' </summary>
    Public Shared Sub RegisterTemplateOrLibrary(ByVal iWebTemplate As IWebTemplate)
        AddTemplateOrLibrary(iWebTemplate)
    End Sub

    Private Shared Sub AddTemplateOrLibrary(ByVal iTemplate As WebTemplate)
        Log.Push("TemplateStorage: Adding Template " & iTemplate.TechName)

        ' Matching is by TechName. If a template is already registered under that name, the passed
        ' object is not stored, and TemplateOpened is raised for the registered one, which becomes
        ' current.
        Dim lRegistered As WebTemplate = FindTemplateByTechName(iTemplate.TechName)
        If Not lRegistered Is Nothing Then
            iTemplate = lRegistered
            If Len(lRegistered.TechName) > 0 Then
            End If
        Else
            msTemplates.Add(iTemplate.TechName, iTemplate)
        End If
        ' TemplateOpened fires for both new and already-registered templates, and that template is
        ' then made current. CurTemplateChanged fires only if it was not already current.
        RaiseEvent TemplateOpened(iTemplate)
        ActivateTemplateIfNotCurrent(iTemplate)
    End Sub

    ''' <summary>
    ''' Scans the values and compares each TechName instead of looking up the key, returning the
    ''' first match in hashtable order, or Nothing when none matches.
    ''' </summary>
    Public Shared Function FindTemplateByTechName(ByVal iTechName As String) As WebTemplate
        Dim Entry As DictionaryEntry
        For Each Entry In msTemplates
            If CType(Entry.Value, WebTemplate).TechName = iTechName Then
                Return CType(Entry.Value, WebTemplate)
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Matches by reference identity against each candidate's XML, XMLAbout, isXMLDoc and
    ''' CurrentBIXML, checked in that order. When nothing matches it writes an admin trace and a
    ''' debug failure, then returns Nothing.
    ''' </summary>
    Public Shared Function FindTemplateByOwnerDocument(ByVal iXMLNode As XmlNode) As WebTemplate
        ' allow also for the XML Document being passed rather than an existing node
        Dim lOwnerDocument As XmlDocument

        If iXMLNode.NodeType = XmlNodeType.Document Then
            lOwnerDocument = CType(iXMLNode, XmlDocument)
        Else
            lOwnerDocument = iXMLNode.OwnerDocument
        End If

        Dim Entry As DictionaryEntry
        Dim aCandidate As WebTemplate
        For Each Entry In msTemplates
            aCandidate = CType(Entry.Value, WebTemplate)

            If aCandidate.XML Is lOwnerDocument Then
                Return aCandidate
            End If
            If aCandidate.XMLAbout Is lOwnerDocument Then
                Return aCandidate
            End If
            If aCandidate.isXMLDoc(lOwnerDocument) Then
                Return aCandidate
            End If
            If aCandidate.CurrentBIXML Is lOwnerDocument Then
                Return aCandidate
            End If
        Next
        BExTrace.WriteLineADMIN("FindTemplateByOwnerDocumentFailed", "!!!")
        Log.Debug.Fail("Too crude a look!", "")

        Return Nothing
    End Function

    ''' <summary>
    ''' The untyped parameter is Object, so TechName is late-bound. The name and the current-flag
    ''' are captured before the Before event and the removal, because AfterTemplateDelete receives
    ''' only the name of the template that is already gone.
    ''' </summary>
    Public Shared Function DeleteTemplate(ByVal iWebTemplate) As Boolean
        Dim lTechName As String = iWebTemplate.TechName
        Dim lWasCurrent As Boolean = False
        If iWebTemplate Is CurTemplate Then lWasCurrent = True
        RaiseEvent BeforeTemplateDelete(iWebTemplate)
        RemoveTemplateFromStore(iWebTemplate)

        If lWasCurrent Then
            'select a new Template
            ActivateNextTemplate()
        End If
        RaiseEvent AfterTemplateDelete(lTechName)
    End Function

    ''' <summary>
    ''' Follows the same order as DeleteTemplate. The current check runs after removal, so
    ''' ActivateNextTemplate never chooses the closing template.
    ''' </summary>
    Public Shared Function CloseTemplate(ByVal iWebTemplate) As Boolean
        Dim sTechName As String = iWebTemplate.TechName
        RaiseEvent BeforeTemplateClose(iWebTemplate)

        RemoveTemplateFromStore(iWebTemplate)
        ' Only closing the current template switches to the first remaining entry.
        If iWebTemplate Is CurTemplate Then ActivateNextTemplate()

        RaiseEvent AfterTemplateClose(sTechName)
    End Function

#End Region

#End Region

#Region "Template Processing Actions"
    ''' <summary>
    ''' All events are Shared, so a handler attached once receives notifications for every template
    ''' from any factory instance, raised on the caller's thread.
    ''' </summary>
    Public Shared Event CurTemplateChanged(ByVal iNewTemplate As WebTemplate)
    Public Shared Event TemplateOpened(ByVal iTemplate As WebTemplate)
    Public Shared Event LibraryOpened(ByVal iLibrary As WebTemplate)
    Public Shared Event TemplateRenamed(ByVal iTemplate As WebTemplate, ByVal iOldName As String)
    Public Shared Event BeforeTemplateClose(ByVal iTemplate As WebTemplate)
    Public Shared Event AfterTemplateClose(ByVal iTemplate As String)
    Public Shared Event BeforeTemplateDelete(ByVal iTemplate As WebTemplate)
    Public Shared Event AfterTemplateDelete(ByVal iTemplate As String)
    Public Shared Event UpdateLibrary(ByVal iLibrary As WebTemplate)

    ''' <summary>
    ''' Written only by the two Activate methods, and Nothing after the last template has been
    ''' removed.
    ''' </summary>
    Private Shared msCurTemplate As WebTemplate
    Public Shared ReadOnly Property CurTemplate() As WebTemplate
        Get
            CurTemplate = msCurTemplate
        End Get
    End Property

    ''' <summary>
    ''' Picks the first entry in Hashtable enumeration order, which need not be the most recently
    ''' opened template. An empty registry clears the current template to Nothing.
    ''' </summary>
    Private Shared Sub ActivateNextTemplate()
        If (AllTemplates.Count > 0) Then
            Dim nextTemplate As WebTemplate = Nothing
            For Each Entry As DictionaryEntry In AllTemplates
                nextTemplate = CType(Entry.Value, WebTemplate)
                Exit For
            Next
            ActivateTemplateIfNotCurrent(nextTemplate)
        Else
            ActivateTemplateIfNotCurrent(Nothing)
        End If
    End Sub


    ''' <summary>
    ''' Unlike ActivateTemplateIfNotCurrent, this raises CurTemplateChanged even when the template
    ''' is already current, so listeners refresh anyway.
    ''' </summary>
    Public Shared Sub ActivateTemplateForced(ByVal iTemplate As WebTemplate)
        msCurTemplate = iTemplate
        RaiseEvent CurTemplateChanged(msCurTemplate)
    End Sub

    Public Shared Sub ActivateTemplateIfNotCurrent(ByVal iTemplate As WebTemplate)
        ' Reference comparison, so passing Nothing while nothing is current raises no event.
        If iTemplate Is msCurTemplate Then Exit Sub
        msCurTemplate = iTemplate
        RaiseEvent CurTemplateChanged(msCurTemplate)
    End Sub

    ''' <summary>
    ''' Called from ProcessTemplateRenaming to raise the shared TemplateRenamed event.
    ''' </summary>
    Private Shared Sub RaiseEvent_TemplateRenamed(ByVal iTemplate As WebTemplate, ByVal iOldName As String)
        RaiseEvent TemplateRenamed(iTemplate, iOldName)
    End Sub
    Private Shared Sub RaiseEvent_BeforeTemplateDelete(ByVal iTemplate As WebTemplate)
        RaiseEvent BeforeTemplateDelete(iTemplate)
    End Sub
    Private Shared Sub RaiseEvent_BeforeTemplateClose(ByVal iTemplate As WebTemplate)
        RaiseEvent BeforeTemplateClose(iTemplate)
    End Sub

    ''' <summary>
    ''' Changes nothing; it only asserts that the new name is already a key and the old one is gone,
    ''' meaning ProcessTemplateRenaming ran first.
    ''' </summary>
    Public Shared Sub TemplateTechNameAltered(ByVal iTemplate As WebTemplate, ByVal iOldTechName As String, ByVal iTechName As String)
        Log.Trace.Assert(msTemplates.Contains(iTemplate.TechName) AndAlso Not msTemplates.Contains(iOldTechName), "No information provided")
    End Sub
#End Region

#Region "Current Item Actions"

    Public Shared Event CurItemTagChanged(ByVal iWEbTemplate As WebTemplate, ByVal iWebItemTag As XmlElement)

#End Region

#Region "Template Error Processing"

    ''' <summary>
    ''' Unknown template names are ignored silently; the lookup uses the same scan as
    ''' FindTemplateByTechName.
    ''' </summary>
    Public Shared Sub SetParseResultForTemplateAT(ByVal iTemplateName As String, ByVal ixdoParseErrors As BExXMLDoc)
        'for caller see WEBTemplate.ParseXMLAT
        Dim lTemplate As WebTemplate = FindTemplateByTechName(iTemplateName)
        If Not lTemplate Is Nothing Then lTemplate.SetErrors(ixdoParseErrors)
    End Sub

#Region "Error Pushing Thread Handling"
    Friend Shared fErrorsPushingThread As Threading.Thread

    ''' <summary>
    ''' Acts only as a stop flag: the pusher's sleep interval comes from settings, and a negative
    ''' value ends its loop at the next check.
    ''' </summary>
    Public Shared ErrorUpdateWaitTimeMS As Integer = 2000


    ''' <summary>
    ''' The loop notices the flag only after its current sleep, so the thread can still run up to
    ''' one interval longer, and it is not joined.
    ''' </summary>
    Public Shared Sub ErrorsKillThread()
        ErrorUpdateWaitTimeMS = -1
    End Sub

    ''' <summary>
    ''' As a background thread it does not keep the process alive. Its name ErrorPusher is what
    ''' isErrorPusherThreadBlocked tests, so renaming it disables the lock check.
    ''' </summary>
    Private Shared Sub ErrorsThreadStart()
        fErrorsPushingThread = New Threading.Thread(AddressOf PushErrors)
        fErrorsPushingThread.IsBackground = True
        fErrorsPushingThread.Name = "ErrorPusher"
        fErrorsPushingThread.Priority = ThreadPriority.BelowNormal
        fErrorsPushingThread.Start()
    End Sub

    ''' <summary>
    ''' The stop flag is checked both before and after the sleep, so a kill request during the sleep
    ''' prevents one more push. A False result from DoPushErrors (no change, blocked or failed) adds
    ''' an extra second of sleep.
    ''' </summary>
    Private Shared Sub PushErrors()
        Do
            If ErrorUpdateWaitTimeMS < 0 Then
                Exit Do
            End If
            Dim pErrorUpdateWaitTimeMS As Integer
            ' The setting is in seconds, with a floor of 100 ms: a setting of 3 gives 3000 ms, and
            ' a setting of 0 gives 100 ms.
            pErrorUpdateWaitTimeMS = (PubSettings.AppSettings.ErrorUpdateWaitTime * 1000)
            Thread.Sleep(Math.Max(100, pErrorUpdateWaitTimeMS))

            If ErrorUpdateWaitTimeMS < 0 Then
                Exit Do
            End If

            If Not DoPushErrors() Then Thread.Sleep(1000)
        Loop
    End Sub

    ''' <summary>
    ''' Raised from the pusher thread or a timer thread, never the UI thread, with both arguments
    ''' Nothing when the error page should be cleared.
    ''' </summary>
    Public Shared Event ErrorsUpdate(ByVal iURL As String, ByVal iTemplate As WebTemplate)

    ''' <summary>
    ''' A second driver for DoPushErrors; its Elapsed handler runs on a thread-pool thread, and the
    ''' timer runs only after StartErrorsTimer is called.
    ''' </summary>
    Private Shared WithEvents msErrorsTimer As Timers.Timer = New Timers.Timer(2000)
    ''' <summary>
    ''' An Object holding a Boolean, compared late-bound. Only the timer handler reads it, to skip
    ''' ticks while a push is in progress; the pusher thread ignores it.
    ''' </summary>
    Private Shared msPending As Object = False
    ''' <summary>
    ''' Together with msLastValidationURN, this holds the last published error state that
    ''' RefreshErrors compares against to detect changes.
    ''' </summary>
    Private Shared msLastErrorDocString As String = "INITIAL"
    Private Shared msLastValidationURN As String = "INITIAL"
    Private Shared mLErr As String


    ''' <summary>
    ''' The timer is stopped during the push so ticks cannot pile up behind a slow transform, then
    ''' restarted.
    ''' </summary>
    Private Shared Sub ErrorsTimerElapsed(ByVal e As Object, ByVal iargs As System.Timers.ElapsedEventArgs) Handles msErrorsTimer.Elapsed
        If msPending = True Then Exit Sub
        msErrorsTimer.Stop()
        DoPushErrors()
        msErrorsTimer.Start()
    End Sub

    ''' <summary>
    ''' Brackets RefreshErrors with the pending flag and passes its result on, which is True when an
    ''' error page was published or cleared.
    ''' </summary>
    Private Shared Function DoPushErrors() As Boolean
        msPending = True
        DoPushErrors = RefreshErrors()
        msPending = False
    End Function


    Private Sub StartErrorsTimer()
        msErrorsTimer.Start()
    End Sub

    Private Sub StopErrorsTimer()
        msErrorsTimer.Stop()
    End Sub

#End Region

    Public Shared Function ForceXmlRefresh(ByVal iTemplate As WebTemplate) As Boolean
        Log.Debug.Assert(Not iTemplate Is Nothing, "No information provided", "")
        iTemplate.ObtainXMLRepresentationAlternateThread(True)
    End Function

    ''' <summary>
    ''' When no template is current, the error page is cleared and True returned. A mismatch with an
    ''' existing current template is logged, but the refresh still runs for CurTemplate, not
    ''' iTemplate.
    ''' </summary>
    Public Shared Function ForceErrorsUpdate(ByVal iTemplate As WebTemplate) As Boolean
        If iTemplate IsNot CurTemplate Then
            If CurTemplate Is Nothing Then
                RaiseEvent ErrorsUpdate(Nothing, Nothing)
                Return True
            End If
            Log.Debug.Fail("Mismatch iTemplateForceErrors, CurTemplate", "")
            Log.Push("Mismatch iTemplate / Current Template) ")
        End If

        msPending = True
        ForceErrorsUpdate = RefreshErrors()
    End Function

    Private Shared Function RefreshErrors() As Boolean
        ' RefreshErrors searches the generated error text for this phrase and clears the page when
        ' it is found and validation is not required.
        Dim stringStandAloneRequiredColumn As String = "unresolved or empty. Close and reopen template"
        'Does not work when user manually removes requiredcolumn in check tab.
        'If user is closes template without closing the WAD, then next load of template reports an error due to missing identification node look up failure

        Try

            If CurTemplate Is Nothing Then
                RaiseEvent ErrorsUpdate(Nothing, Nothing)
                Return True
            End If
            ' An invalid XML state requests a rebuild on the alternate thread, unless a
            ' transaction holds the template lock for the pusher thread.
            If (Not CurTemplate.TemplateState.XMLValid) Then
                'Redundant Test, better have a cheap ?xmlvalid' call as well
                If isErrorPusherThreadBlocked(CurTemplate) Then Return False
                Log.Push("Obtaining AT (False) ")
                CurTemplate.ObtainXMLRepresentationAlternateThread(False)
            End If

            Dim lParseErrors As BExXMLDoc
            Dim lBestInXML As BExXMLDoc
            ' Locking the template reads the best XML and the parse errors as one consistent pair.
            SyncLock CurTemplate
                lBestInXML = CurTemplate.CurrentBestXML
                lParseErrors = CurTemplate.ParseErrorsXML
            End SyncLock

            If lBestInXML Is Nothing Then
                'XML of the Template not yet got filled in....
                'Now that we are calling with AT, this should only happen at start up, or when trying to push errors before saving.
                Return False
            End If
            ' The preview copy is updated on every pass that has XML, even when the error state
            ' turns out unchanged.
            SyncLock WebTemplatePreviewPusher.fsPreviewLockObject
                WebTemplatePreviewPusher.fsPreviewCurrentBestXML = lBestInXML.ToIndentString
            End SyncLock

            Dim lErrorDocString As String

            ' The lock test is repeated before each event, because a transaction can begin at any
            ' point during the refresh.
            If isErrorPusherThreadBlocked(CurTemplate) Then Return False

            If lParseErrors IsNot Nothing Then
                lErrorDocString = lParseErrors.ToString
            Else
                Log.Push("$Refresh Errors: no parse Err")
                lErrorDocString = ""
            End If

            If lBestInXML Is Nothing Then
                lErrorDocString = If(lErrorDocString, "")
            Else
                ' The change key is the parse-error text plus the best XML text, so any edit to
                ' the template produces a new page even when the parse errors are identical.
                lErrorDocString += lBestInXML.ToString
            End If
            Dim lValidationURN As String = CurTemplate.GetValidationErrorsURN

            If lErrorDocString = msLastErrorDocString AndAlso msLastValidationURN = lValidationURN Then
                Log.Push("$No New Errors")
                Return False
            End If
            ' The last-state strings are stored before the transform. If the transform below
            ' throws, they are reset, so a later tick transforms the same state again.
            msLastErrorDocString = lErrorDocString
            msLastValidationURN = lValidationURN

            Dim sXSLFN As String
            sXSLFN = ""
            ' The parse errors become their own cached page, whose URN reaches the main transform
            ' as FILENAME; FILENAME is empty when there are no parse errors.
            If lParseErrors IsNot Nothing Then
                lParseErrors.AssureCached()
                Dim lParseErrorsPage As BExXMLDoc = lParseErrors.TransformByRule(HTMLParse2Perrors, Nothing)

                lParseErrorsPage.AssureCached()
                sXSLFN = lParseErrorsPage.URN
            Else
                Log.Push("$ No Parse Err (2)")
            End If

            If lParseErrors Is Nothing AndAlso lBestInXML Is Nothing AndAlso _
                 lValidationURN = String.Empty Then
                'Restoring to the URN:EMPTY page
                'MSXML Refuses to traverse XML:nothing elementwise, so we cannot be clever here.
                If msLastErrorDocString <> "" Then
                    CurTemplate.LastErrorURLFN = ""
                    If isErrorPusherThreadBlocked(CurTemplate) Then Return False
                    RaiseEvent ErrorsUpdate(Nothing, Nothing)
                Else
                    msLastErrorDocString = ""
                    Return False ' Need to tell caller that its reload request is not necessary 
                End If
                Return True
            End If

            'At this point, at least one is a non null doc...
            If lBestInXML Is Nothing Then
                'Only Parse err to push.
                If lErrorDocString <> msLastErrorDocString Then
                    CurTemplate.LastErrorURLFN = ""
                    If isErrorPusherThreadBlocked(CurTemplate) Then Return False
                    RaiseEvent ErrorsUpdate(Nothing, Nothing)
                    msLastErrorDocString = ""
                End If
                Return True
            End If

            If isErrorPusherThreadBlocked(CurTemplate) Then Return False

            ' Validation errors are passed to the transform only when a URN exists; MIME path,
            ' metadata file and tag list are always supplied.
            Dim PArgList As New BExXSLTArgumentList
            Try
                PArgList = New BExXSLTArgumentList
                PArgList.AddParam("FILENAME", sXSLFN)
                If lValidationURN <> String.Empty Then
                    PArgList.AddParam("FILENAMEVERRORS", lValidationURN)
                End If
                PArgList.AddParam("MIMEPATH", WADDirectories.WADMDLANGMIME_FN)
                PArgList.AddFileParam("RSWADMD", Resources.MDFile)
                PArgList.AddFileParam("RSWADTAGLIST", Resources.TagListFile.TagListFileLocation)

                Dim xdoErrors As BExXMLDoc
                xdoErrors = lBestInXML.TransformByRule(Template2Errors.Rule, PArgList)

                Dim lTNTValidationRequired As Boolean = TNT_Validation_Required()
                ' The And evaluates both operands. For example, when the phrase appears and
                ' TNT_Validation_Required is False, the page is cleared instead of showing the
                ' errors.
                If xdoErrors.InnerText.Contains(stringStandAloneRequiredColumn) And Not lTNTValidationRequired Then
                    RaiseEvent ErrorsUpdate(Nothing, Nothing)
                    ' Here and at the publish below, True tells the pusher loop that the page
                    ' was cleared or published.
                    Return True
                End If

                Dim lErrorURL As String
                ' The URL is stored on the template before the event is raised, so handlers can
                ' also read it from LastErrorURLFN.
                lErrorURL = xdoErrors.AsLocalURL(xdoErrors.URN)
                CurTemplate.LastErrorURLFN = lErrorURL
                Log.Push("New Error update: " & lErrorURL)
                If isErrorPusherThreadBlocked(CurTemplate) Then Return False
                RaiseEvent ErrorsUpdate(lErrorURL, CurTemplate)
                Return True
            Catch bex As BExXMLServiceException
                Log.Debug.Exception("Failed to Generate Error document", bex)
                msLastErrorDocString = "INITIAL"
                Return False 'We will try again next tick
            End Try

        Catch nre As NullReferenceException
            'Note: It appears that is possible that we sometimes run into a situation
            'that errorpusher thread is called with a CurTemplate null.
            'The issue appears to be benign and only shows up (rarely) when debugging the application (singlestepping.. etc)
            Log.Debug.Exception("Error Pusher thread died (This may be transient and not be an source of concern)", nre)

            ' The assertion fires only when a current template still exists after the exception,
            ' since a vanished template explains the null reference.
            If CurTemplate IsNot Nothing Then
                Log.Debug.Assert(False, "Error Pusher Thread Died ( Curtempleate null ?!)" & nre.Message & nre.StackTrace, "")
            End If
        Catch e As Exception
            Log.Debug.Exception("Error Pusher thread died unexpectedly", e)
        End Try

        Return False 'We will try again next tick
    End Function

    ''' <summary>
    ''' A server value of 1 returns True. A server value of -1 returns False when the registry value
    ''' is missing or -1, and True otherwise. Any other server value returns True unless the
    ''' registry value is -1. For example, server 0 with no registry value gives True.
    ''' </summary>
    Public Shared Function TNT_Validation_Required() As Boolean
        Dim TNT_REG As String
        TNT_REG = RegistryGetHKLMValue("WAD", "WAD_VALIDATE_TNTITEM", "NOT EXIST")

        Select Case CommunicationFactory.SAPConnection.WAD_VALIDATE_TNTITEM
            Case "1"
                Return True
            Case "-1"
                If TNT_REG = "NOT EXIST" Or TNT_REG = "-1" Then
                    Return False
                ElseIf TNT_REG <> "-1" Then
                    Return True
                End If
                Exit Function
            Case Else

                If TNT_REG = "NOT EXIST" Or TNT_REG <> "-1" Then
                    Return True
                ElseIf TNT_REG = "-1" Then
                    Return False
                End If
                Exit Function
        End Select
    End Function

    ''' <summary>
    ''' Reports blocked only on the pusher thread and only for a non-null template whose transaction
    ''' lock another thread holds. TryEnter does not wait and releases at once on success; because
    ''' Monitor is reentrant, a lock already held by this same thread counts as free.
    ''' </summary>
    Private Shared Function isErrorPusherThreadBlocked(ByVal iTemplate As WebTemplate) As Boolean
        If Thread.CurrentThread.Name = "ErrorPusher" AndAlso Not iTemplate Is Nothing Then
            If Monitor.TryEnter(iTemplate.TransActionOperationLock) Then
                Monitor.Exit(iTemplate.TransActionOperationLock)
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

#End Region

End Class
