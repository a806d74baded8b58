' Keeps one web template's XML in three slots: a last valid accepted document, a tentative about
' document and raw text. The XMLValid and XMLAbout flags of TemplateState decide which slot
' ValidDocumentText and CurrentBestXML return. TryLoadTemplateString and TryLoadTemplateDocument
' parse the input, can convert compact XML to generic and arrange it, and then store it in one
' slot. When WebTemplateRepresentation is set, item and data provider lookups, edits and removals
' go to it instead of XPath on the XML. StoreStep and RaiseEventRestoreStep snapshot and restore
' content through TemplSer, and isStoredXmlHasChanged compares the current XML with LastStoredXml.
Option Explicit On

Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.wad.WADServices

Partial Public Class WebTemplate
  Implements WADSnapShots.IUDPrimaryObject, IWebTemplate, IWebTemplateControllerCalls

  Public TransActionOperationLock As New Object


  ''' <summary>
  ''' View identifiers travel as plain Integers through CurrentView and the UpdateView event, so
  ''' each constant here must stay distinct from every other one.
  ''' </summary>
  Public Class WADViewState
    Public Const cTabLayoutInitialIndex As Integer = -1

    Public Const cMigratedTemplate As Integer = -9

    Public Const cTabTextMode As Integer = -3
    Public Const cPatternWizard As Integer = -2
    Public Const cRestoredTemplate As Integer = -4
    Public Const cNewTemplate As Integer = -5
    Public Const cBlockedPatternWizard As Integer = -6
    Public Const cTabLayout As Integer = 30010
    Public Const cTabXhtml As Integer = 30020
    Public Const cTabOverview As Integer = 30030
  End Class
  ''' <summary>
  ''' A freshly constructed template starts in cNewTemplate, which isPropertyGridCapableView does
  ''' not accept, so no property grid applies until a view is set.
  ''' </summary>
  Private mCurrentView As Integer = WADViewState.cNewTemplate

  Public Property CurrentView() As Integer
    Get
      CurrentView = mCurrentView
    End Get
    Set(ByVal Value As Integer)
      mCurrentView = Value
    End Set
  End Property

  ''' <summary>
  ''' Three views qualify: cTabLayout, cBlockedPatternWizard and cTabOverview. For example,
  ''' cTabXhtml or cTabTextMode yields False.
  ''' </summary>
  Public ReadOnly Property isPropertyGridCapableView() As Boolean
    Get
      isPropertyGridCapableView = (mCurrentView = WADViewState.cTabLayout) OrElse _
          (mCurrentView = WADViewState.cBlockedPatternWizard) OrElse _
          (mCurrentView = WADViewState.cTabOverview)
    End Get
  End Property

  ''' <summary>
  ''' The SetTemplateState methods below always write both flags together, so through them at most
  ''' one of XMLValid and XMLAbout is True. Assigning TemplateState replaces the whole object, which
  ''' is how TemplSer.restore puts back a snapshot.
  ''' </summary>
  Private mTemplateState As IWebTemplate.ITemplateInternalState
  Public Property TemplateState() As IWebTemplate.ITemplateInternalState Implements wadconst.IWebTemplate.TemplateState
    Get
      TemplateState = mTemplateState
    End Get
    Set(ByVal Value As wadconst.IWebTemplate.ITemplateInternalState)
      mTemplateState = Value
    End Set
  End Property

  ''' <summary>
  ''' Used as a bit set: the Fragment property ORs its bit in or masks it out, so the other bits are
  ''' preserved.
  ''' </summary>
  Private mTemplateType As IWebTemplate.EnumTemplateType
  Public Property TemplateType() As wadconst.IWebTemplate.EnumTemplateType Implements wadconst.IWebTemplate.TemplateType
    Get
      TemplateType = mTemplateType
    End Get
    Set(ByVal Value As wadconst.IWebTemplate.EnumTemplateType)
      mTemplateType = Value
    End Set
  End Property

  Private mSrcFile As Boolean
  Public Property SrcFile() As Boolean
    Get
      SrcFile = mSrcFile
    End Get
    Set(ByVal Value As Boolean)
      mSrcFile = Value
    End Set
  End Property

  Private mTEXTMODE As Boolean
  Public Property TextMode() As Boolean Implements IWebTemplate.TextMode
    Get
      TextMode = mTEXTMODE
    End Get
    Set(ByVal Value As Boolean)
      mTEXTMODE = Value
    End Set
  End Property

  ''' <summary>
  ''' With no accepted XML loaded, the template also counts as text-edit-only, so
  ''' isLayoutViewCapable is False until a document exists.
  ''' </summary>
  Public ReadOnly Property isTexteditonly() As Boolean
    Get
      '<h:frameset> is the standard element to determine text edit only templates
      isTexteditonly = Me.XML Is Nothing OrElse _
          Me.XML.SelectSingleNode("//h:frameset", BINamespaceManager.xmlnsmgr) IsNot Nothing
    End Get
  End Property

  ''' <summary>
  ''' Layout view is offered only for documents that have a body editable as layout and that are
  ''' neither a pattern nor an initial pattern.
  ''' </summary>
  Public ReadOnly Property isLayoutViewCapable() As Boolean
    Get
      isLayoutViewCapable = (Not isTexteditonly) AndAlso _
          (Not isPattern()) AndAlso _
          (Not isInitialPattern())
    End Get
  End Property
  ''' <summary>
  ''' The root's qualified name is compared literally, so the prefix must be exactly "bi". A root
  ''' with another prefix bound to the same namespace does not count. With no XML the result is
  ''' False.
  ''' </summary>
  Public Function isPattern() As Boolean
    isPattern = (Not Me.XML Is Nothing) AndAlso _
        (Me.XML.DocumentElement.Name = "bi:pattern")
  End Function

  Public Function isInitialPattern() As Boolean
    ' Either test suffices: a pattern type name starting with "IP_", or any bi:initialpattern
    ' element. The XML check comes before CWTypeName because CWTypeName reads the document without
    ' a null guard.
    isInitialPattern = (Not Me.XML Is Nothing AndAlso Not CWTypeName Is Nothing AndAlso CWTypeName.StartsWith("IP_")) OrElse _
        ((Not Me.XML Is Nothing) AndAlso Me.XML.SelectSingleNode("//bi:initialpattern", BINamespaceManager.xmlnsmgr) IsNot Nothing)
  End Function

  ''' <summary>
  ''' Cache from an include template's tech name to its loaded source document. CleanseTnTBeforeSave
  ''' reads it to prune inline copies of include items.
  ''' </summary>
  Private mIncludeTemplateSources As New Hashtable
  ''' <summary>
  ''' The first document registered for a tech name wins. A later call with the same name does not
  ''' replace it; it only asserts that both serialize to identical XML. Hashtable.Item returns
  ''' Nothing for an unknown key, which selects the Add branch. A Nothing key makes Hashtable throw.
  ''' </summary>
  Public Sub addIncludeTemplateSource(ByVal iIncludeTemplateTechname As String, ByRef iXmlDoc As BExXMLServices.BExXMLDoc)
    'cross check
    Dim lAlreadyThere As BExXMLServices.BExXMLDoc
    lAlreadyThere = CType(IncludeTemplateSources.Item(iIncludeTemplateTechname), BExXMLServices.BExXMLDoc)
    If lAlreadyThere Is Nothing Then
      IncludeTemplateSources.Add(iIncludeTemplateTechname, iXmlDoc)
    Else
      Log.Trace.Assert(lAlreadyThere.OuterXml.Equals(iXmlDoc.OuterXml), _
        "Impossible that two loaded template sources differ for the same techname. Somebody changed it?")
    End If
  End Sub


  Public ReadOnly Property IncludeTemplateSources() As Hashtable
    Get
      IncludeTemplateSources = mIncludeTemplateSources
    End Get
  End Property

  ''' <summary>
  ''' A new Hashtable is created instead of calling Clear, so a caller still holding the table from
  ''' IncludeTemplateSources keeps its old entries.
  ''' </summary>
  Public Sub ResetIncludeTemplateSourcesChache()
    mIncludeTemplateSources = New Hashtable
  End Sub

  ''' <summary>
  ''' The about document is dropped so that CurrentBestXML and ValidDocumentText fall back to the
  ''' accepted document. The method always returns True.
  ''' </summary>
  Public Function SetTemplateStateValidXML() As Boolean
    'toss the old this one would be outdated
    mXMLAbout = Nothing
    'states = valid and not xmlabout
    mTemplateState.XMLValid = True
    mTemplateState.XMLAbout = False

    SetTemplateStateValidXML = True
  End Function

  Private mBEKnown As Boolean
  Public Property BEknown() As Boolean
    Get
      BEknown = mBEKnown
    End Get
    Set(ByVal Value As Boolean)
      mBEKnown = Value
    End Set
  End Property

  ''' <summary>
  ''' Only the Fragment bit is read or written. For example, a type with Fragment and another bit
  ''' set keeps the other bit when Fragment is set to False.
  ''' </summary>
  Public Property Fragment() As Boolean Implements IWebTemplate.Fragment
    Get
      Fragment = ((mTemplateType And IWebTemplate.EnumTemplateType.Fragment) = IWebTemplate.EnumTemplateType.Fragment)
    End Get
    Set(ByVal Value As Boolean)
      If Value Then
        mTemplateType = mTemplateType Or IWebTemplate.EnumTemplateType.Fragment
      Else
        mTemplateType = mTemplateType And Not IWebTemplate.EnumTemplateType.Fragment
      End If
    End Set
  End Property

  ''' <summary>
  ''' Callers must have assigned mXMLAbout first (asserted), because ValidDocumentText dereferences
  ''' it once this state is active.
  ''' </summary>
  Public Function SetTemplateStateXMLAbout() As Boolean
    Log.Debug.Assert(mXMLAbout IsNot Nothing, "No information provided")
    mTemplateState.XMLValid = False
    mTemplateState.XMLAbout = True
    SetTemplateStateXMLAbout = True
  End Function

  ''' <summary>
  ''' In this state ValidDocumentText returns the raw oDocumentText. CurrentBestXML still returns a
  ''' leftover about document if one is held, because mXMLAbout is not cleared here.
  ''' </summary>
  Public Function SetTemplateStateXMLInvalid() As Boolean
    'states = xml invalid; xmlabout not accepted.
    mTemplateState.XMLValid = False
    mTemplateState.XMLAbout = False
    SetTemplateStateXMLInvalid = True
  End Function

  Public Function ToBeSaved() As Boolean
    ' And does not short-circuit, so IsInitial is evaluated even for templates that are not new.
    ' IsInitial calls IsModified, which runs isStoredXmlHasChanged, so the stored-XML comparison
    ' can run twice in one call.
    ToBeSaved = (Me.IsNew And Not Me.IsInitial) OrElse isStoredXmlHasChanged()
  End Function

  ''' <summary>
  ''' Reads only the local flag. ObtainValidAcceptedXMLState uses it when no representation callback
  ''' is registered.
  ''' </summary>
  Private Function IsValidAcceptedXMLState() As Boolean
    IsValidAcceptedXMLState = mTemplateState.XMLValid
  End Function

  Private ReadOnly Property Standalone() As Boolean
    Get
      Standalone = Not Fragment
    End Get
  End Property

  ''' <summary>
  ''' TemplateChanged carries Normal for ordinary edits and Restore after an undo snapshot is
  ''' applied, which lets handlers tell a user edit from a restore.
  ''' </summary>
  Public Event TemplateChanged(ByVal Sender As WebTemplate, ByVal iArgs As TemplateChangedEventArgs)
  Public Event UpdateView(ByVal Sender As WebTemplate, ByVal iNewState As Integer) 'Integer=WADViewState
  Public Event UpdateSecondaryView(ByVal Sender As WebTemplate)
  Public Event TemplateRepresentationChanged(ByVal Sender As WebTemplate, ByVal iAlternative As Boolean)
  ''' <summary>
  ''' Payload of ItemResized. Width or height -1 means that dimension was not changed, as
  ''' ResizeItemAfterImageResized interprets it.
  ''' </summary>
  Public Class ItemResizedEventArgs
    Public Name As String
    Public NewWidth As Integer
    Public NewHeight As Integer
    Public Sub New(ByVal iName As String, ByVal iNewWidth As Integer, ByVal iNewHeight As Integer)
      Name = iName
      NewWidth = iNewWidth
      NewHeight = iNewHeight
    End Sub
  End Class
  Public Event ItemResized(ByVal eSender As Object, ByVal iArgs As ItemResizedEventArgs)
  ''' <summary>
  ''' A negative width or height leaves that dimension alone. A value is written only if the item's
  ''' metadata declares the parameter. For example, width 200 and height -1 on an item that has a
  ''' width sets only WIDTH to "200".
  ''' </summary>
  Public Sub ResizeItemAfterImageResized(ByVal iName As String, ByVal iNewWidth As Integer, ByVal iNewHeight As Integer)
    Dim lItemTagNode As Xml.XmlElement = FindItemTagNodeByName(iName)
    Dim lMDItem As WADsMDItemMetaDataParameter.MDItem
    If Not lItemTagNode Is Nothing Then
      If iNewWidth >= 0 OrElse iNewHeight >= 0 Then
        lMDItem = WADsMDItemMetaDataParameter.GetMDItem(lItemTagNode)
        If Not lMDItem Is Nothing Then
          Dim l_changed As Boolean = False
          ' Results are ORed, so a change in either dimension triggers one OverwriteItem call that
          ' pushes the edited tag into the representation.
          If iNewWidth >= 0 AndAlso lMDItem.hasWidth Then l_changed = l_changed Or WADsBIXDoc.Simple.setParameterIfDistinct(lItemTagNode, "WIDTH", iNewWidth.ToString)
          If iNewHeight >= 0 AndAlso lMDItem.hasHeight Then l_changed = l_changed Or WADsBIXDoc.Simple.setParameterIfDistinct(lItemTagNode, "HEIGHT", iNewHeight.ToString)
          If l_changed Then
            OverwriteItem(lItemTagNode, iName)
          End If
        End If
      End If
    End If

    ' Raised in every case, even when the item was not found or nothing changed, so listeners
    ' always learn about the image resize.
    RaiseEvent ItemResized(Me, New ItemResizedEventArgs(iName, iNewWidth, iNewHeight))
  End Sub

  ''' <summary>
  ''' Events cannot be raised from outside of a class in VB
  ''' unless this is done thru a method, hence these pass thru methods.
  ''' </summary>
  Public Sub RaiseEventTemplateChanged()
    ' Normal marks an ordinary content change. The Restore variant below is used after undo
    ' restores.
    RaiseEvent TemplateChanged(Me, New TemplateChangedEventArgs(TemplateChangedEventArgs.EnumTemplateChangedEventType.Normal))
  End Sub
  Public Sub RaiseEventTemplateChangedRestore()
    RaiseEvent TemplateChanged(Me, New TemplateChangedEventArgs(TemplateChangedEventArgs.EnumTemplateChangedEventType.Restore))
  End Sub
  Public Sub RaiseEventUpdateView(ByVal iNewState As Integer)  'Integer=WADViewstate
    RaiseEvent UpdateView(Me, iNewState)
  End Sub
  Public Sub RaiseEventUpdateSecondaryView()
    RaiseEvent UpdateSecondaryView(Me)
  End Sub

  ''' <summary>
  ''' RaiserObject is Nothing when the event comes from RaiseEventHighLightItem.
  ''' </summary>
  Public Class HighLightItemEventArgs
    Public Template As WebTemplate
    Public RaiserObject As Object
    Public ItemName As String
    Public Sub New(ByVal iRaiser As Object, ByVal iTemplate As WebTemplate, ByVal iItemName As String)
      RaiserObject = iRaiser
      ItemName = iItemName
      Template = iTemplate
    End Sub
  End Class
  ''' <summary>
  ''' Row and Col locate a position in the template text. CPos is not set by either constructor, so
  ''' it stays 0 unless a caller assigns it.
  ''' </summary>
  Public Class GotoLineEventArgs
    Public Row As Integer
    Public Col As Integer
    Public CPos As Integer
    Public Template As WebTemplate
    Public RaiserObject As Object
    Public str As String
    Public Key As WADTextObjectKey
    Private Sub New(ByVal iRaiser As Object, ByVal iTemplate As WebTemplate, ByVal iRow As Integer, ByVal iCol As Integer, ByVal iString As String)
      RaiserObject = iRaiser
      Row = iRow
      Col = iCol
      Template = iTemplate
      str = iString
    End Sub
    Public Sub New(ByVal iRaiser As Object, ByVal iTemplate As WebTemplate, ByVal iKeyStr As String, ByVal iString As String)
      RaiserObject = iRaiser
      ' The key string is parsed into a WADTextObjectKey, and its Row and Col are copied into the
      ' public fields.
      Key = New WADTextObjectKey(iKeyStr)
      Row = Key.Row
      Col = Key.Col
      Template = iTemplate
      str = iString
    End Sub
  End Class
  Public Event HighLightItem(ByVal Sender As WebTemplate, ByVal iEventArgs As HighLightItemEventArgs)
  Public Overloads Sub RaiseEventHighLightItem(ByVal iItemName As String)
    ' An empty name only trips the debug assertion; the event is still raised with it.
    Log.Debug.Assert(iItemName <> String.Empty, "No information provided")
    RaiseEvent HighLightItem(Me, New HighLightItemEventArgs(Nothing, Me, iItemName))
  End Sub
  Public Overloads Sub RaiseEventHighLightItem(ByVal iItem As Xml.XmlElement)
    Log.Debug.Assert(iItem IsNot Nothing, "No information provided")
    ' An element without a name attribute yields an empty string, which fails the assertion in the
    ' string overload.
    RaiseEventHighLightItem(iItem.GetAttribute(cNAMEID))
  End Sub
  Public Event GotoLine(ByVal Sender As WebTemplate, ByVal Args As GotoLineEventArgs)
  Public Sub RaiseEventGotoLine(ByVal Args As GotoLineEventArgs)
    RaiseEvent GotoLine(Me, Args)
  End Sub
#Region "Substructures"
  Public Class TemplateChangedEventArgs
    Public Enum EnumTemplateChangedEventType
      Normal
      Restore
    End Enum
    Private mType As EnumTemplateChangedEventType
    Public Sub New(ByVal iType As EnumTemplateChangedEventType)
      mType = iType
    End Sub
    Public ReadOnly Property ChangeType() As EnumTemplateChangedEventType
      Get
        Return mType
      End Get
    End Property
  End Class
#End Region
#Region "Technical Name Treatment"
  Private oTechName As String
  Public Const cNEWTEMPLATETECHNAMEPREFIX As String = "NewTemplate"
  ''' <summary>
  ''' The new value is stored before renaming is processed, so WebTemplateFactory sees the new name
  ''' on Me. VB string comparison treats Nothing as equal to "", so the first assignment onto an
  ''' unset name never triggers rename processing.
  ''' </summary>
  Property TechName() As String Implements IWebTemplate.TechName
    Get
      TechName = oTechName
    End Get
    Set(ByVal Value As String)
      'capture old value for renaming process
      Dim lOldTechName As String = oTechName
      oTechName = Value
      If lOldTechName <> oTechName AndAlso _
         lOldTechName <> String.Empty Then

        WebTemplateFactory.ProcessTemplateRenaming(Me, lOldTechName, oTechName)

      End If
    End Set
  End Property
  Function TechnameIsNew() As Boolean
    TechnameIsNew = TechnameIsNew(oTechName)
  End Function
  ''' <summary>
  ''' Nothing or "" counts as new, as does any name with the prefix. For example, "NewTemplate3"
  ''' gives True and "ZSALES" gives False. StartsWith is case-sensitive, so "newtemplate1" is not
  ''' new.
  ''' </summary>
  Function TechnameIsNew(ByVal iStr As String) As Boolean
    If iStr = String.Empty Then
      TechnameIsNew = True
    Else
      TechnameIsNew = iStr.StartsWith(cNEWTEMPLATETECHNAMEPREFIX)
    End If
  End Function

  ''' <summary>
  ''' Distinguishes betweeen TNTs opened thru
  ''' Filemanager/Actionplace and the ones opened
  ''' from FileRepositories
  ''' </summary>
  Public ReadOnly Property IsFSTechName() As Boolean
    Get
      ' A tech name containing the directory separator identifies a template opened from the file
      ' system, for example a full path. Nothing gives False.
      IsFSTechName = oTechName IsNot Nothing AndAlso oTechName.IndexOf(BExFileServices.cDirSep) <> -1
    End Get
  End Property
#End Region
  Protected oTxtLG As String
  Property TxtLG() As String Implements IWebTemplate.TxtLG
    Get
      TxtLG = oTxtLG
    End Get
    Set(ByVal Value As String)
      oTxtLG = Value
    End Set
  End Property
  ''' <summary>
  ''' Combines description and tech name. For example, text "Sales" and name "ZSALES" give "Sales
  ''' [ZSALES]". With an empty text the tech name is returned as is, and with an empty name only the
  ''' text is returned.
  ''' </summary>
  Public Function TechText() As String
    If TxtLG <> String.Empty Then
      TechText = TxtLG
      If TechName <> String.Empty Then
        TechText &= " [" & TechName & "]"
      End If
    Else
      TechText = TechName
    End If
  End Function
  ''' <summary>
  ''' Owner and the two last-changed fields start as "" instead of Nothing, so TemplSer copies and
  ''' string comparisons see empty strings on a fresh template.
  ''' </summary>
  Private mOwner As String = ""
  Property Owner() As String Implements IWebTemplate.Owner
    Get
      Owner = mOwner
    End Get
    Set(ByVal Value As String)
      mOwner = Value
    End Set
  End Property

  Private mLastChangedBy As String = ""
  Property LastChangedBy() As String Implements IWebTemplate.LastChangedBy
    Get
      LastChangedBy = mLastChangedBy
    End Get
    Set(ByVal Value As String)
      mLastChangedBy = Value
    End Set
  End Property

  Private mLastChangedOn As String = ""
  Property LastChangedOn() As String Implements IWebTemplate.LastChangedOn
    Get
      LastChangedOn = mLastChangedOn
    End Get
    Set(ByVal Value As String)
      mLastChangedOn = Value
    End Set
  End Property
#Region "'Save As' Workflow"
  'Writes TNT to HDD
  Public Function WriteToFile(ByVal fn As String) As Boolean
    ' Writes whichever content ValidDocumentText selects, so an invalid template is saved as its
    ' raw text. The result is True whenever the call returns.
    BExFileServices.StringToFile(fn, Me.ValidDocumentText)
    Return True
  End Function
  Public Function WriteToFileFN(ByVal ifnFull As String) As Boolean
    ' Same content as WriteToFile, but passed to the file service's full-name variant.
    BExFileServices.StringToFileFN(ifnFull, Me.ValidDocumentText)
    Return True
  End Function

#End Region
#Region "NVO Construction"
  Protected Controller As WADSnapShots.UDController

  ''' <summary>
  ''' Order matters. Initialize sets the interface defaults first, and mTemplateState must exist
  ''' before anything reads the state flags. Registering with the controller comes last, once the
  ''' object is fully set up; RegisterUDPrimaryObject assigns Controller again.
  ''' </summary>
  Friend Sub New(ByVal iController As WADSnapShots.UDController)
    MyBase.New()
    Initialize() 'this initializes attributes as the implemented interface IWebTemplate requires
    Controller = iController
    mTemplateState = New CTemplateInternalState
    RegisterUDPrimaryObject(iController)
  End Sub
  ''' <summary>
  ''' IsModified = False only resets the stored flag; the getter still reports changes found by the
  ''' XML comparison.
  ''' </summary>
  Private Sub Initialize() Implements IWebTemplate.Initialize
    TxtLG = ""
    IsNew = False
    IsModified = False
    TemplateTexts = WADStatics.New_TMPLTEXTTABLE
  End Sub
#End Region


#Region "USing Diagrammdesign"
#Region "PrimaryObject Operations"
  Protected oChainID As Integer
  Property ChainID() As Integer Implements WADSnapShots.IUDPrimaryObject.ChainID
    Get
      Return oChainID
    End Get
    Set(ByVal Value As Integer)
      oChainID = Value
    End Set
  End Property

  'Restore and SerizalizeStep Logic
  Public Shared Event RestoreStep(ByVal Sender As Object, ByVal Args As WADSnapShots.UDDeSerializeStepEventArgs)
  Public Event SerializeStep(ByVal Sender As Object, ByVal Args As WADSnapShots.UDSerializeStepEventArgs) Implements WADSnapShots.IUDPrimaryObject.SerializeStep
  Protected oIsNew As Boolean
  Protected oIsModified As Boolean
  Protected oIsEdited As Boolean
  Protected oForValidation As Boolean
  ''' <summary>
  ''' Raw template text, used by ValidDocumentText when both state flags are False.
  ''' SetXMLFromStringDirect clears it.
  ''' </summary>
  Protected oDocumentText As String
  Private mOrig3xDocumentText As String
  ''' <summary>
  ''' Returned by XML. It is replaced in place by SetXMLFromStringDirect, so earlier references to
  ''' the same object see the new content.
  ''' </summary>
  Private mXMLLastValidAccepted As BExXMLServices.BExXMLDoc
  ''' <summary>
  ''' Tentative document used while TemplateState says XMLAbout. SetTemplateStateValidXML and
  ''' SetXMLFromStringDirect drop it.
  ''' </summary>
  Private mXMLAbout As BExXMLServices.BExXMLDoc
  ''' <summary>
  ''' Last data provider name accepted by setDefaultDataProvider. The default-provider lookups
  ''' prefer it while it still exists.
  ''' </summary>
  Private mLastUserDP As String

  ''' <summary>
  ''' DO NOT REMOVE. This remains LOCAL at the PageObject Level and is
  ''' just serialized into a StepArg object.
  ''' Loading the step arguments back into the template
  ''' does NOT propagate these DataTables up into the Templateservices
  ''' or (most importantly) the backend.
  ''' </summary>
  Public TemplateTexts As wadconst.WADTmplLocalTexts.LOCALTEXTDataTable
  ''' <remarks>
  '''     Header and footer texts will be condensed into this Table.
  ''' </remarks>
  Public TemplateHeadTxts As DataTable

  Public Sub StoreStep(ByVal cStep As WADSnapShots.UDSerializeStepEventArgs) Implements WADSnapShots.IUDPrimaryObject.StoreStep
    ' Listeners add their contexts first, then the template adds its own TemplSer. The controller
    ' saves last, so the stored snapshot holds every context.
    RaiseEvent SerializeStep(Me, cStep)
    SerializeTemplate(cStep)
    Controller.SaveStep(cStep)
  End Sub
  Public Sub StoreStep(ByVal iOperationID As Integer, ByVal iOperationString As String, Optional ByVal iParameters() As Object = Nothing)
    ' Convenience overload: the controller builds the snapshot from the operation ID, text and
    ' parameters, which then takes the full StoreStep path.
    StoreStep(WADSnapShots.UDController.MakeNewSnapshot(Me, iOperationID, iOperationString, iParameters))
  End Sub

  Private Sub SerializeTemplate(ByVal cArgs As WADSnapShots.UDSerializeStepEventArgs)
    ' The context is keyed by Me, which is how DeSerializeTemplate finds it again with
    ' GetMyContext.
    cArgs.AddContext(Me, New TemplSer(Me))
  End Sub

  Private Sub DeSerializeTemplate(ByVal cArgs As WADSnapShots.UDDeSerializeStepEventArgs)
    Dim lContext As Object = cArgs.GetMyContext(Me)
    ' Without a stored context for this template, its content is left unchanged.
    If lContext IsNot Nothing Then CType(lContext, TemplSer).restore(Me)
  End Sub

  ''' <summary>
  ''' Restores the template content from the step arguments and propagates
  ''' the restore operation throughout the object model.
  ''' </summary>
  Public Sub RaiseEventRestoreStep(ByVal iArgs As WADSnapShots.UDDeSerializeStepEventArgs) Implements WADSnapShots.IUDPrimaryObject.RestoreStep
    ' Template content is restored before the shared RestoreStep event, so handlers read the
    ' restored XML. TemplateChanged with Restore comes last.
    DeSerializeTemplate(iArgs)
    RaiseEvent RestoreStep(Me, iArgs)
    RaiseEvent TemplateChanged(Me, New TemplateChangedEventArgs(TemplateChangedEventArgs.EnumTemplateChangedEventType.Restore))
  End Sub
  Public Sub RegisterUDPrimaryObject(ByVal Controller As WADSnapShots.UDController)
    ' The parameter shadows the field, so Me is needed to store the controller.
    Me.Controller = Controller
    WADSnapShots.UDController.RegisterPrimary(Me)
  End Sub
  Public Sub RaisePrimaryActivated()
    Controller.ChainActivated(Me)
  End Sub
#Region "TemplateSerialization"
  ''' <summary>
  ''' Snapshot for undo. The XML is kept as a string, and the state and local texts are cloned or
  ''' copied, so later edits to the template do not leak into the snapshot.
  ''' </summary>
  Public Class TemplSer
    Public TechName As String
    Public TxtLG As String
    Public Owner As String
    Public LastChangedBy As String
    Public LastChangedOn As String
    Public IsChecked As Boolean
    Private mDocumentText As String
    Private mOrig3xDocumentText As String
    Private mXMLString As String
    Private mTemplateState As IWebTemplate.ITemplateInternalState
    Private mTemplatetype As IWebTemplate.EnumTemplateType
    Private mTemplateTexts As wadconst.WADTmplLocalTexts.LOCALTEXTDataTable
    Private mDocType As BExXMLServices.BExXMLDoc.XMLDocType

    Public Sub New(ByVal iTe As WebTemplate)
      TxtLG = iTe.TxtLG
      TechName = iTe.TechName
      Owner = iTe.Owner
      LastChangedBy = iTe.LastChangedBy
      LastChangedOn = iTe.LastChangedOn
      mTemplateState = iTe.TemplateState.Clone
      mDocumentText = iTe.oDocumentText
      mTemplateTexts = CType(iTe.TemplateTexts.Copy, wadconst.WADTmplLocalTexts.LOCALTEXTDataTable)
      ' Without accepted XML the string stays Nothing, and restore then keeps whatever XML the
      ' template has at that time.
      If iTe.XML IsNot Nothing Then
        mDocType = iTe.XML.DocType
        mXMLString = iTe.XML.ToString
      End If
      mTemplateState = iTe.TemplateState.Clone
      mTemplatetype = iTe.TemplateType
    End Sub

    Friend Sub restore(ByVal iT As WebTemplate)
      ' Goes through the TechName property, so a name differing from a non-empty current name
      ' triggers rename processing during restore.
      iT.TechName = TechName
      iT.TxtLG = TxtLG
      iT.Owner = Owner
      iT.LastChangedBy = LastChangedBy
      iT.LastChangedOn = LastChangedOn
      If iT.XML IsNot Nothing Then
        iT.XML.DocType = mDocType
      End If
      ' When an XML string was captured, SetXMLFromStringDirect runs after this and sets XMLValid
      ' True and XMLAbout False again, replacing these restored flags.
      iT.TemplateState = mTemplateState.Clone
      iT.TemplateType = mTemplatetype
      iT.TemplateTexts = CType(mTemplateTexts.Copy, wadconst.WADTmplLocalTexts.LOCALTEXTDataTable)
      If mXMLString IsNot Nothing Then
        iT.SetXMLFromStringDirect(mXMLString)
      End If
      ' Assigned last because SetXMLFromStringDirect sets oDocumentText to Nothing.
      iT.oDocumentText = mDocumentText
    End Sub
  End Class
#End Region
#End Region
#End Region
#Region "(new Approach) TE HTML Loading and XML Compaction (c.f. Representation Handling)"
  Public Function FindItemTagNodeByName(ByVal iName As String) As Xml.XmlElement
    If WebTemplateRepresentation Is Nothing Then
      ' The name sits between single quotes in the XPath, so it must not contain an apostrophe.
      ' Without a representation, the accepted XML must be loaded.
      Return CType(XML.SelectSingleNode("//bi:item[@name = '" & iName & "']", BINamespaceManager.xmlnsmgr), Xml.XmlElement)
    Else
      Return WebTemplateRepresentation.GetItem(iName)
    End If
  End Function
  Public Sub TouchItemTagNode(ByVal iName As String)
    ' Without a representation this only performs the lookup. With one, the current tag is pushed
    ' back into it so its display updates.
    Dim lXMLNode As Xml.XmlElement = FindItemTagNodeByName(iName)
    If WebTemplateRepresentation IsNot Nothing Then
      WebTemplateRepresentation.OverwriteItem(lXMLNode, iName)
    End If
  End Sub
  Public Sub TouchItemTagNodeSize(ByVal iName As String, ByVal iNewWidth As Integer, ByVal iNewHeight As Integer)
    Dim lXMLNode As Xml.XmlElement = FindItemTagNodeByName(iName)
    ' Only has an effect when a representation is attached, which resizes by item name.
    If WebTemplateRepresentation IsNot Nothing Then
      WebTemplateRepresentation.ResizeItem(iName, iNewWidth, iNewHeight)
    End If
  End Sub
  Public Sub ResizeParentRecursive(ByVal iElement As mshtml.IHTMLElement)
    If WebTemplateRepresentation IsNot Nothing Then
      WebTemplateRepresentation.ResizeParentRecursive(iElement)
    End If
  End Sub

  Public Sub OverwriteItem(ByVal iXMLNode As Xml.XmlElement, ByVal iName As String)
    ' Without a representation this does nothing, so edits made directly on the XML, as in
    ' ResizeItemAfterImageResized, stay in the XML only.
    If WebTemplateRepresentation IsNot Nothing Then
      WebTemplateRepresentation.OverwriteItem(iXMLNode, iName)
    End If
  End Sub

  ''' <summary>
  ''' The list is created on the first match, so the result is Nothing rather than an empty list
  ''' when no tag references a library item. Duplicates are kept in tag order.
  ''' </summary>
  Public Function UsedItems(ByVal iWithRenderers As Boolean) As ArrayList
    Dim lUsedItems As ArrayList
    Dim lTemplate As WebTemplate = Me
    If Not lTemplate Is Nothing Then
      If iWithRenderers Then
        Log.Debug.Fail("NIY")
      End If
      Dim lIteminTnT As Xml.XmlElement
      For Each lIteminTnT In lTemplate.ItemTags
        If WebItemTag.hasLibItem(lIteminTnT) Then
          If lUsedItems Is Nothing Then lUsedItems = New ArrayList(5)
          lUsedItems.Add(WebItemTag.LibItem(lIteminTnT))
        End If
      Next
      UsedItems = lUsedItems
    End If
  End Function

  ''' <summary>
  ''' Keyed by the library item's tech name, so each library item appears once even if several tags
  ''' use it. The first tag found wins, and the result is an empty table when nothing matches.
  ''' </summary>
  Public Function UsedItemsColl(ByVal iWithRenderers As Boolean) As Hashtable
    Dim lItem As Xml.XmlElement
    Dim lTemplate As WebTemplate = Me
    If Not lTemplate Is Nothing Then
      Dim lUsedItems As New Hashtable

      For Each lTag As Xml.XmlElement In lTemplate.ItemTags
        lItem = WebItemTag.LibItem(lTag)
        If lItem IsNot Nothing AndAlso _
            Not lUsedItems.ContainsKey(WebLibItem.TechName(lItem)) Then
          lUsedItems.Add(WebLibItem.TechName(lItem), lItem)
        End If
      Next
      UsedItemsColl = lUsedItems
    End If
  End Function

  Public Function FindDataProvByName(ByVal iName As String) As wadconst.IWebDataProvider Implements wadconst.IWebTemplate.FindDataProvByName
    ' A new WebDataProvider wrapper is created on each successful call. Nothing means no data
    ' provider has that name.
    For Each lDataProvider As Xml.XmlElement In DataProvider
      If lDataProvider.GetAttribute(cNAMEID) = iName Then
        Return New WebDataProvider(lDataProvider)
      End If
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' returns all Item Tags (de facto all children of bi:item)
  ''' </summary>
  ReadOnly Property ItemTagsXML() As Xml.XmlNode
    Get
      Return CurrentBIXML
    End Get
  End Property

  ReadOnly Property ItemTags() As ArrayList Implements IWebTemplate.ItemTags
    Get
      'Check this for nodes that do not qualify: <bi:item webitem="" ... /> toplevel combined with <bi:item type=TnT..>...</bi:item>
      If ItemTagsXML Is Nothing Then Return Nothing
      ' A path starting with "//" searches the whole owner document, so nested items are included,
      ' in document order. A new ArrayList is built on every access.
      Dim lTagsColl As Xml.XmlNodeList = ItemTagsXML.SelectNodes("//bi:item", BINamespaceManager.xmlnsmgr)
      Dim lTags As New ArrayList
      Dim lTagXML As Xml.XmlNode
      For Each lTagXML In lTagsColl
        lTags.Add(lTagXML)
      Next
      Return lTags
    End Get
  End Property

  ReadOnly Property DataProvider() As Xml.XmlNodeList
    Get
      ' With a representation attached, it must be a WADSplitTemplate, or the cast throws. Without
      ' one, the nodes come from CurrentBestXML, so an about document wins over the accepted one.
      If WebTemplateRepresentation Is Nothing Then
        If CurrentBestXML Is Nothing Then
          Return Nothing
        Else
          Return CurrentBestXML.SelectNodes("//bi:data_provider", BINamespaceManager.xmlnsmgr)
        End If
      Else
        Return CType(WebTemplateRepresentation, WADSplitTemplate).getDataProviders
      End If
    End Get
  End Property

  ReadOnly Property UsedDataProvs() As String()
    Get
      ' Reads the accepted document directly, so an about document or a representation is not
      ' considered.
      Return WADsBIXDoc.GetUniqueAttribValueStringArray(mXMLLastValidAccepted, _
          "//bi:item/bi:param[@name='DISPLAY_DATA_PROVIDER']", "value")
    End Get
  End Property

  Public ReadOnly Property PropertyTagNode() As Xml.XmlElement
    Get
      If XML Is Nothing Then
        Return Nothing
      Else
        ' The parameters tag is found by its type attribute in the accepted XML, not by name.
        Return CType(XML.SelectSingleNode("//bi:item[@type='TEMPLATE_PARAMETERS']", BINamespaceManager.xmlnsmgr), Xml.XmlElement)
      End If
    End Get
  End Property
  Public Function GetItemListDoc(Optional ByVal iHierarchical As Boolean = False) As Xml.XmlDocument
    If WebTemplateRepresentation Is Nothing Then
      Return GetItemListDocFromXML(iHierarchical)
    Else
      Return WebTemplateRepresentation.GetItemListDoc(iHierarchical)
    End If
  End Function

  ''' <summary>
  ''' Builds a flat list with no hierarchy, which is asserted. Every bi-namespace element of the
  ''' accepted XML is visited, and only items and data providers are copied with name, type and an
  ''' icon path.
  ''' </summary>
  Public Function GetItemListDocFromXML(ByVal iHierarchical As Boolean) As Xml.XmlDocument
    Log.Debug.Assert(Not iHierarchical, "NIY")
    Dim lDoc As Xml.XmlDocument = New BExXMLServices.BExXMLDoc
    lDoc.LoadXml("<bi:BIOBJECTS schematypesfn='SchemaTypes.xml' CONTEXTBWURI='' xmlns:bi='http://xml.sap.com/2005/01/bi/wad/bisp'  />")

    Dim lElement As Xml.XmlElement
    For Each lChild As Xml.XmlElement In XML.SelectNodes("//bi:*", BINamespaceManager.xmlnsmgr)
      Select Case lChild.LocalName
        Case "item"
          lElement = lDoc.CreateElement("bi", "item", BINamespaceManager.biuri)
          lDoc.DocumentElement.AppendChild(lElement)
          lElement.SetAttribute(cNAMEID, lChild.GetAttribute(cNAMEID))
          Dim lType As String = lChild.GetAttribute("type")
          lElement.SetAttribute("type", lType)
          ' Icon paths follow the type. For example, type T gives "MDITEM/T/T_ICON.gif" for an
          ' item and "MDITEM/T/T.gif" for a data provider.
          lElement.SetAttribute("icongif", "MDITEM/" & lType & "/" & lType & "_ICON.gif")
        Case "data_provider"
          lElement = lDoc.CreateElement("bi", "data_provider", BINamespaceManager.biuri)
          lDoc.DocumentElement.AppendChild(lElement)
          lElement.SetAttribute(cNAMEID, lChild.GetAttribute(cNAMEID))
          Dim lType As String = lChild.GetAttribute("type")
          lElement.SetAttribute("type", lType)
          lElement.SetAttribute("icongif", "MDITEM/" & lType & "/" & lType & ".gif")
      End Select
    Next
    Return lDoc
  End Function
#End Region
#Region "Properties chain properties / object Locking"
  Public Property IsNew() As Boolean Implements IWebTemplate.IsNew
    Get
      IsNew = oIsNew
    End Get
    Set(ByVal Value As Boolean)
      oIsNew = Value
    End Set
  End Property

  Public Property IsModified() As Boolean Implements IWebTemplate.IsModified
    Get
      ' OrElse runs the XML comparison first on every read. That comparison sets oIsModified to
      ' True when the documents differ, so the flag stays set until the setter clears it.
      IsModified = isStoredXmlHasChanged() OrElse oIsModified
    End Get
    Set(ByVal Value As Boolean)
      oIsModified = Value
    End Set
  End Property

  Public Property IsEdited() As Boolean
    Get
      IsEdited = oIsEdited
    End Get
    Set(ByVal Value As Boolean)
      oIsEdited = Value
    End Set
  End Property

  Public ReadOnly Property IsInitial() As Boolean
    Get
      ' And does not short-circuit, so all three parts are evaluated and ItemTags is built twice.
      ' For example, a template without item tags, with an empty tech name and no changes, is
      ' initial.
      IsInitial = ((ItemTags Is Nothing OrElse ItemTags.Count = 0) And Len(TechName) = 0 And Not IsModified)
    End Get
  End Property

  Public Property ForValidation() As Boolean Implements wadconst.IWebTemplate.ForValidation
    Get
      ForValidation = oForValidation
    End Get
    Set(ByVal Value As Boolean)
      oForValidation = Value
    End Set
  End Property
#End Region
  Public Sub SetDocumentText(ByVal iStr As String)
    ' Sets the raw text without touching the state flags. ValidDocumentText returns it only when
    ' neither XMLValid nor XMLAbout is set.
    oDocumentText = iStr
  End Sub
  Public Property Orig3XDocumentText() As String
    Get
      Return mOrig3xDocumentText
    End Get
    Set(ByVal Value As String)
      mOrig3xDocumentText = Value
    End Set
  End Property

  ' Textmode Servicess
  Public ReadOnly Property ValidDocumentText() As String
    Get
      ' XMLValid returns the accepted document indented; XMLAbout returns the about document
      ' indented; otherwise the raw text is returned. In the XMLAbout state mXMLAbout must not be
      ' Nothing.
      If Not TemplateState.XMLValid Then
        If TemplateState.XMLAbout Then
          Return mXMLAbout.ToIndentString
        Else
          Return oDocumentText
        End If
      Else
        Return mXMLLastValidAccepted.ToIndentString
      End If
    End Get
  End Property
#Region "XML Services"
  Public Function isXMLDoc(ByVal iDoc As Xml.XmlDocument) As Boolean
    ' False whenever no representation is attached.
    If Not Me.WebTemplateRepresentation Is Nothing Then
      Return Me.WebTemplateRepresentation.IsXMLDoc(iDoc)
    Else
      Return False
    End If
  End Function
  Public ReadOnly Property XML() As BExXMLServices.BExXMLDoc
    Get
      ' Always the accepted document, even while an about document is current. Use CurrentBestXML
      ' to follow the state.
      Return mXMLLastValidAccepted
    End Get
  End Property
  Public ReadOnly Property XMLAbout() As BExXMLServices.BExXMLDoc
    Get
      Return mXMLAbout
    End Get
  End Property
  Public Sub SetXMLFromStringDirect(ByVal iParsedString As String)
    ' The existing instance is reloaded rather than replaced. After that the about document and
    ' raw text are discarded and the state becomes valid. A parse error propagates to the caller.
    If mXMLLastValidAccepted Is Nothing Then mXMLLastValidAccepted = New BExXMLServices.BExXMLDoc
    mXMLLastValidAccepted.LoadXml(iParsedString)
    mXMLAbout = Nothing
    oDocumentText = Nothing
    SetTemplateStateValidXML()
  End Sub
  Private Sub SetXMLAboutFromString(ByVal iParsedString As String)
    If mXMLAbout Is Nothing Then
      mXMLAbout = New BExXMLServices.BExXMLDoc
      mXMLAbout.LoadXml(iParsedString)
    Else
      ' The lock is taken on the existing about document while it is reloaded in place.
      SyncLock mXMLAbout
        mXMLAbout.LoadXml(iParsedString)
      End SyncLock
    End If
    SetTemplateStateXMLAbout()
  End Sub
  Private Sub SetXMLAboutToDoc(ByVal iDoc As BExXMLServices.BExXMLDoc)
    Log.Debug.Assert(iDoc IsNot Nothing, "iDoc nothing? ")
    If mXMLAbout Is Nothing Then
      mXMLAbout = iDoc
    Else
      ' The lock is on the old instance, and the field then points to the caller's document, so
      ' later changes the caller makes to it show through mXMLAbout.
      SyncLock mXMLAbout
        mXMLAbout = iDoc
      End SyncLock
    End If
    SetTemplateStateXMLAbout()
  End Sub
  Public Function TrySetXML(ByVal iString As String, _
      Optional ByVal iRaiseEx As Boolean = False) As Boolean
    ' Passing "" instead of Nothing as the trace folder means a failure writes
    ' "xmlloadexception.txt" with an empty folder prefix.
    TrySetXML = TryLoadTemplateString(iRaiseEx, True, iString, False, "")
  End Function
  Public Function TrySetXMLFromDocument(ByVal iDocument As BExXMLServices.BExXMLDoc, _
      Optional ByVal iRaiseEx As Boolean = False) As Boolean
    TrySetXMLFromDocument = TryLoadTemplateDocument(iRaiseEx, True, iDocument, False, "")
  End Function

  Public Function TrySetXMLAbout(ByVal iString As String) As Boolean
    ' Never throws, and because it is an about load no message box appears on failure. The result
    ' is False then.
    TrySetXMLAbout = TryLoadTemplateString(False, True, iString, True, "")
  End Function

  ''' <summary>
  ''' Callers here pass the literal False for iIgnoreAll, so any value the delegate assigns to it is
  ''' discarded.
  ''' </summary>
  Public Delegate Sub DelegXMLPreprocess(ByVal iXMLDoc As Xml.XmlDocument, ByRef iIgnoreAll As Boolean)

  Public Function TryLoadTemplateString(ByVal iRaisingException As Boolean, _
                            ByVal iDeCompact As Boolean, _
                            ByVal iParsedString As String, _
                            ByVal iXMLAbout As Boolean, _
                            Optional ByVal iTraceFoldername As String = Nothing, _
                            Optional ByVal idelegXMLPreprocess As DelegXMLPreprocess = Nothing) As Boolean
    ' A temporary document is parsed first, so a parse failure leaves the current documents and
    ' state flags as they were.
    Dim lXdocTmp As New BExXMLServices.BExXMLDoc
    Dim lXdocDist As BExXMLServices.BExXMLDoc

    Try
      lXdocTmp.LoadXml(iParsedString)
      If Not idelegXMLPreprocess Is Nothing Then
        idelegXMLPreprocess(lXdocTmp, False)
      End If

      ' Compact XML is converted to the generic form and then arranged against this template
      ' before it is stored.
      If iDeCompact Then
        lXdocDist = Compact2GenericRepresentation(lXdocTmp)
        ArrangeTemplate(lXdocDist, Me)
      Else
        lXdocDist = lXdocTmp
      End If

      Log.Push("$ TryLoadTemplateFromString successful")
      If iXMLAbout Then
        SetXMLAboutToDoc(lXdocDist)
      Else
        ' Accepted documents are stored through an OuterXml round trip into mXMLLastValidAccepted.
        ' An about document keeps the converted object itself.
        SetXMLFromStringDirect(lXdocDist.OuterXml)
      End If

      TryLoadTemplateString = True

    Catch ex As Exception
      ' When the caller asks for exceptions, it is rethrown before any logging, trace file or
      ' message happens.
      If iRaisingException Then
        Throw ex
      End If
      Log.Push("$ XMLLoad of ParsedString Failed")
      Log.Debug.Exception("Error:", ex)

      If iTraceFoldername IsNot Nothing Then
        BExFileServices.StringToFile(iTraceFoldername & "xmlloadexception.txt", ex.Message)
      End If
      ' Verbose tracing dumps the failing input both line-numbered and raw.
      If BExTrace.TrcApp.TraceVerbose Then
        BExTrace.Write("--------------------------" & vbLf)
        BExTrace.WriteLineNumber(iParsedString, TraceLevel.Info)
        BExTrace.Write("--------------------------" & vbLf)
        BExTrace.Write("STring is: >>" & vbLf)
        BExTrace.Write(iParsedString & vbLf & "<< Parsed STring" & vbLf)
      End If
      ' Only non-about loads show the error message; a failed about load fails silently apart from
      ' logging.
      If Not iXMLAbout Then
        Message.MsgBox(WADR3Text.WADText("V01", "An XML error occurred during parsing the template. Please undo your last operation."))
      End If
    End Try

  End Function

  ''' <summary>
  ''' a clone of TryLoadTemplateString to be used by external TU
  ''' operations where we have already a document object with an external
  ''' TU
  ''' </summary>
  ''' <param name="idelegXMLPreprocess">only called whenever iDecompact is true as these
  ''' two operations are always used together.</param>
  Public Function TryLoadTemplateDocument(ByVal iRaisingException As Boolean, _
                            ByVal iDeCompact As Boolean, _
                            ByVal iDocument As BExXMLServices.BExXMLDoc, _
                            ByVal iXMLAbout As Boolean, _
                            Optional ByVal iTraceFoldername As String = Nothing, _
                            Optional ByVal idelegXMLPreprocess As DelegXMLPreprocess = Nothing) As Boolean
    ' Unlike the string variant, the caller's document is changed in place by the preprocess
    ' delegate. If no conversion is requested, the caller's object becomes mXMLAbout itself for
    ' about loads. A failure shows the message box even for about loads.
    Dim lXdocDist As BExXMLServices.BExXMLDoc

    Try
      If Not idelegXMLPreprocess Is Nothing Then
        idelegXMLPreprocess(iDocument, False)
      End If

      If iDeCompact Then
        lXdocDist = Compact2GenericRepresentation(iDocument)
        ArrangeTemplate(lXdocDist, Me)
      Else
        lXdocDist = iDocument
      End If

      Log.Push("$ TryLoadTemplateFromString successful")
      If iXMLAbout Then
        SetXMLAboutToDoc(lXdocDist)
      Else
        SetXMLFromStringDirect(lXdocDist.OuterXml)
      End If

      TryLoadTemplateDocument = True

    Catch ex As Exception
      If iRaisingException Then
        Throw ex
      End If
      Log.Push("$ XMLLoad of ParsedString Failed")
      Log.Debug.Exception("Error:", ex)

      If iTraceFoldername IsNot Nothing Then
        BExFileServices.StringToFile(iTraceFoldername & "xmlloadexception.txt", ex.Message)
      End If
      Message.MsgBox(WADR3Text.WADText("V01", "An XML error occurred during parsing the template. Please undo your last operation."))
    End Try

  End Function


  Public ReadOnly Property CurrentBestXML() As BExXMLServices.BExXMLDoc
    Get
      ' Or does not short-circuit, but both operands are cheap. For example, an about state with
      ' an about document returns it, and an invalid state with no about document returns the last
      ' accepted one.
      If mTemplateState.XMLValid Or mXMLAbout Is Nothing Then
        Return mXMLLastValidAccepted
      Else
        Return mXMLAbout
      End If
    End Get
  End Property
  Public ReadOnly Property CurrentBIXML() As BExXMLServices.BExXMLDoc
    Get
      ' An attached representation owns the authoritative BI XML. Otherwise the state-driven best
      ' document is used.
      If WebTemplateRepresentation Is Nothing Then
        Return CurrentBestXML
      Else
        Return WebTemplateRepresentation.BIXML
      End If
    End Get
  End Property

  Public Function getDefaultDataProvider() As String Implements IWebTemplate.getDefaultDataProvider
    ' The remembered name is returned only if a data provider with that name still exists. If a
    ' name is remembered but missing, the result is "" instead of the first provider. Without a
    ' remembered name, the first provider's name is used.
    Dim lDataProvList As Xml.XmlNodeList = DataProvider
    If (mLastUserDP <> String.Empty) AndAlso (lDataProvList IsNot Nothing) Then
      For Each lNode As Xml.XmlElement In lDataProvList
        If lNode.GetAttribute(cNAMEID) = mLastUserDP Then
          Return mLastUserDP
        End If
      Next
    ElseIf (lDataProvList IsNot Nothing) AndAlso lDataProvList.Count > 0 Then
      Return CType(lDataProvList.Item(0), Xml.XmlElement).GetAttribute(cNAMEID)
    End If
    Return String.Empty
  End Function

  ''' <summary>
  ''' Kind "DP" accepts any provider, "DQ" only QUERY_VIEW_DATA_PROVIDER, and "DS" query-view or
  ''' selector providers. If a remembered name is set but not in the list, the function ends without
  ''' an explicit Return and yields Nothing.
  ''' </summary>
  Function getDefaultDataProviderByType(ByVal iType As String) As String Implements IWebTemplate.getDefaultDataProviderByType
    Dim lDataProvList As Xml.XmlNodeList = DataProvider
    If (mLastUserDP <> String.Empty) AndAlso (lDataProvList IsNot Nothing) Then
      For Each lNode As Xml.XmlElement In lDataProvList
        If lNode.GetAttribute(cNAMEID) = mLastUserDP Then
          Select Case iType
            Case "DP"
              Return mLastUserDP
            Case "DQ"
              Const lXpathstring As String = "//bi:data_provider[@name='"
              ' The remembered provider is looked up in CurrentBestXML, even when the list came
              ' from a representation, and its type decides the DQ result.
              Dim lDataProv As Xml.XmlNode = Me.CurrentBestXML.DocumentElement.SelectSingleNode(lXpathstring & mLastUserDP & "']", BINamespaceManager.xmlnsmgr)
              If TypeOf lDataProv Is Xml.XmlElement Then
                If CType(lDataProv, Xml.XmlElement).GetAttribute("type").Equals("QUERY_VIEW_DATA_PROVIDER") Then
                  Return mLastUserDP
                Else
                  Return ""
                End If
              Else
                ' If the lookup found no element, the remaining list entries are checked.
                Continue For
              End If

            Case "DS"
              Return mLastUserDP
            Case Else
              Return ""
          End Select
        End If
      Next

    ElseIf (lDataProvList IsNot Nothing) AndAlso lDataProvList.Count > 0 Then
      ' Without a remembered name, the first provider in document order that fits the kind wins,
      ' and "" means none fits.
      For Each lNode As Xml.XmlNode In lDataProvList
        If TypeOf lNode Is Xml.XmlElement Then
          Dim lMDItemTag As Xml.XmlElement = CType(lNode, Xml.XmlElement)
          Log.Trace.Assert(lMDItemTag.LocalName.ToUpper.Equals("DATA_PROVIDER"), "The DP list does contain a element that is not a DP?!?")
          Select Case iType
            Case "DP"
              Return lMDItemTag.GetAttribute(cNAMEID)
            Case "DS"
              If (lMDItemTag.GetAttribute("type").Equals("QUERY_VIEW_DATA_PROVIDER")) OrElse _
                (lMDItemTag.GetAttribute("type").Equals("SELECTOR_DATA_PROVIDER")) Then
                Return lMDItemTag.GetAttribute(cNAMEID)
              End If
            Case "DQ"
              If (lMDItemTag.GetAttribute("type").Equals("QUERY_VIEW_DATA_PROVIDER")) Then
                Return lMDItemTag.GetAttribute(cNAMEID)
              End If
            Case Else
              Log.Trace.Fail("Should not get here! Wrong F4Type for DataProvider is there!")
          End Select
        End If
      Next
      Return ""
    End If
  End Function

  Sub setDefaultDataProvider(ByVal iName As String) Implements IWebTemplate.setDefaultDataProvider
    ' Empty names, names containing '?' and the literal "%NV%" are ignored, so the previous choice
    ' stays. For example, "DP_1" is stored but "DP_?" is not.
    If iName <> String.Empty AndAlso _
       iName.IndexOf("?"c) <= -1 AndAlso _
       iName <> "%NV%" Then
      mLastUserDP = iName
    End If
  End Sub

  Public Sub SetTemplateTextsFromR3Table(ByVal itTemplateTexts As Communication.RZX2.RSZW_X_TEMPLATETEXTTable)
    ' BeginLoadData suspends notifications and constraint checks during the bulk load. EndLoadData
    ' and AcceptChanges then mark all rows as unchanged, so the table starts with no pending
    ' changes.
    TemplateTexts.BeginLoadData()
    TemplateTexts.Clear()

    For i As Integer = 0 To itTemplateTexts.Count - 1
      ' Rows with key "???" are skipped. The fourth column joins key and text, for example "TITLE"
      ' and "Sales" give "TITLE:Sales".
      If itTemplateTexts.Item(i).TEXT_KEY <> "???" Then
        Dim lKey As String = itTemplateTexts.Item(i).TEXT_KEY
        Dim lKeyValue As String = itTemplateTexts.Item(i).TEXT
        Dim lLangu As String
        lLangu = itTemplateTexts.Item(i).LANGU
        TemplateTexts.AddLOCALTEXTRow(lKey, lLangu, lKeyValue, lKey & ":" & lKeyValue)
      End If
    Next
    TemplateTexts.EndLoadData()
    TemplateTexts.AcceptChanges()
  End Sub

  Public Sub GetTemplateTextsFromR3Table(ByRef ctTemplateTexts As Communication.RZX2.RSZW_X_TEMPLATETEXTTable) Implements IWebTemplate.GetTemplateTextsFromR3Table
    ' The ByRef table is created when the caller passes Nothing and is cleared otherwise, so it
    ' holds only this template's texts afterwards.
    If ctTemplateTexts Is Nothing Then ctTemplateTexts = New Communication.RZX2.RSZW_X_TEMPLATETEXTTable
    ctTemplateTexts.Clear()
    Dim lRow As wadconst.WADTmplLocalTexts.LOCALTEXTRow
    For Each lRow In TemplateTexts.Rows
      If lRow.KEY <> "???" Then

        Dim lX3RowDyn As Communication.RZX2.RSZW_X_TEMPLATETEXT = CType(ctTemplateTexts.CreateNewRow, Communication.RZX2.RSZW_X_TEMPLATETEXT)
        ' A missing language is taken from the connection's BW language and also written back into
        ' the local row, so the local table changes as a side effect.
        If lRow.IsLANGNull OrElse lRow.LANG = String.Empty Then
          lX3RowDyn.LANGU = Communication.CommunicationFactory.SAPConnection.BWLanguage
          lRow.LANG = lX3RowDyn.LANGU
        Else
          lX3RowDyn.LANGU = lRow.LANG
        End If
        lX3RowDyn.TEXT_KEY = lRow.KEY
        lX3RowDyn.TEXT = lRow._TEXT
        lX3RowDyn.TEXT_ORDNUMC = "000"
        lX3RowDyn.TMPLID = ""
        ctTemplateTexts.Add(lX3RowDyn)
      End If
    Next
  End Sub

  Public Sub SetTemplateHeadTxtFromR3Table(ByVal itTemplateTexts As Communication.RZX2.RSDT_X_HEADTXTTable)
    ' Head texts are kept as a plain ADO DataTable converted from the typed table.
    TemplateHeadTxts = itTemplateTexts.ToAdoDataTable(GetType(Communication.RZX2.RSDT_X_HEADTXT))
  End Sub

  Public Sub GetTemplateHeadTxtFromR3Table(ByRef ctTemplateTexts As Communication.RZX2.RSDT_X_HEADTXTTable)
    If System.Diagnostics.Debugger.IsAttached Then System.Diagnostics.Debugger.Break()
  End Sub

  ''' <summary>
  ''' Creates the compact representation of the generic template XML.
  ''' It must always be possible to send compacted TnT and
  ''' generic TnT Representation via WebTemplate.
  ''' </summary>
  Public Function CompactRepresentation() As BExXMLServices.BExXMLDoc
    ' TrimTextNodes changes the live accepted document before the transform, so compacting also
    ' normalizes its text nodes.
    Dim lParams As New BExXMLServices.BExXSLTArgumentList
    lParams.AddFileParam("TAGLISTFILE", wadconst.Resources.TagListFile.TagListFileLocation)
    TrimTextNodes(XML)
    CompactRepresentation = XML.TransformByRule(wadconst.rules.Generic2Compact.Rule, lParams)
  End Function

  ''' <summary>
  ''' Recursive over all descendants and only changes XmlText nodes. For example, "  a" &amp; vbCrLf
  ''' &amp; "b  " is trimmed to "a" &amp; vbCrLf &amp; "b", then CR and LF each become a space,
  ''' giving "a  b".
  ''' </summary>
  Private Sub TrimTextNodes(ByVal iXMLNode As Xml.XmlNode)
    Dim lChildXMLText As Xml.XmlNode
    For Each lChildXMLText In iXMLNode.ChildNodes
      If lChildXMLText.NodeType = System.Xml.XmlNodeType.Text Then
        lChildXMLText.InnerText = lChildXMLText.InnerText.Trim.Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbCrLf, " ")
      End If
      TrimTextNodes(lChildXMLText)
    Next

  End Sub
  ''' <summary>
  ''' Shared, so it can convert documents before any template holds them. It returns a new document
  ''' produced by the Compact2Generic transform.
  ''' </summary>
  Public Shared Function Compact2GenericRepresentation(ByVal iGenericXDOC As BExXMLServices.BExXMLDoc) As BExXMLServices.BExXMLDoc
    Dim lParams As New BExXMLServices.BExXSLTArgumentList
    lParams.AddFileParam("TAGLISTFILE", wadconst.Resources.TagListFile.TagListFileLocation)
    Return iGenericXDOC.TransformByRule(wadconst.rules.Compact2Generic.Rule, lParams)
  End Function

  Private Shared Sub ArrangeTemplate(ByVal iDoc As BExXMLServices.BExXMLDoc, _
                                     ByRef iWebTemplate As IWebTemplate)
    WADsPrepareParameterSet.ArrangeDocument(iDoc, iWebTemplate)
  End Sub
  Public Sub ArrangeTemplate() Implements IWebTemplate.ArrangeTemplate
    ' Exceptions are traced and swallowed, so a failed arrangement leaves the document as far as
    ' it got.
    Try
      ArrangeTemplate(CurrentBestXML, Me)

    Catch ex As Exception
      Log.Trace.Exception(ex)
    End Try
  End Sub

  Public Property WebTemplateRepresentation() As IWADAlternativeTemplateRepresentation Implements wadconst.IWebTemplate.WebTemplateRepresentation
    Get
      Return mAltRepr
    End Get
    Set(ByVal Value As IWADAlternativeTemplateRepresentation)
      ' Assigning the WithEvents field rewires the handlers below to the new representation.
      If Value IsNot mAltRepr Then
        mAltRepr = Value
      End If
      Log.Push("$ Raise Event TemplateRepresentation Changed " & (Not Value Is Nothing).ToString)
      ' Raised on every assignment, even with the same value. The flag says whether a
      ' representation is now attached.
      RaiseEvent TemplateRepresentationChanged(Me, mAltRepr IsNot Nothing)
    End Set
  End Property
  Private WithEvents mAltRepr As IWADAlternativeTemplateRepresentation
  ''' <summary>
  ''' Creates a Copy of the XML Document if possible
  ''' </summary>
  Public Function CleanseTnTBeforeSave() As BExXMLServices.BExXMLDoc
    ' Works on a fresh parse of ValidDocumentText and prunes the inline content of include items
    ' against their cached sources. If anything throws, a plain reparse is tried, and if that also
    ' fails the result is Nothing, for example when the raw text is not well-formed.
    Dim lRetDoc As BExXMLServices.BExXMLDoc
    Try
      lRetDoc = New BExXMLServices.BExXMLDoc
      Dim lDocString As String = ValidDocumentText
      lRetDoc.LoadXml(ValidDocumentText)

      Dim lListOfIncludeTemplates As Xml.XmlNodeList = lRetDoc.SelectNodes("//bi:item[@type='TEMPLATE_INCLUDE_ITEM']", BINamespaceManager.xmlnsmgr)
      If lListOfIncludeTemplates.Count > 0 Then
        Dim lNode As Xml.XmlNode
        For Each lNode In lListOfIncludeTemplates
          If TypeOf lNode Is Xml.XmlElement Then
            Dim lIncludeItem As Xml.XmlElement = CType(lNode, Xml.XmlElement)
            Dim lParamInclude As Xml.XmlElement = CType(lIncludeItem.SelectSingleNode("bi:param[@name='TEMPLATE']", BINamespaceManager.xmlnsmgr), Xml.XmlElement)
            If lParamInclude IsNot Nothing Then
              Dim lTechName As String = lParamInclude.GetAttribute("value")
              Dim lItemName As String = lIncludeItem.GetAttribute("webitem")
              If Not lTechName Is Nothing AndAlso Not lTechName.Equals(String.Empty) Then
                Dim lIncludeSourceDoc As BExXMLServices.BExXMLDoc = CType(IncludeTemplateSources.Item(lTechName), BExXMLServices.BExXMLDoc)
                If Not lIncludeSourceDoc Is Nothing Then
                  Me.checkAndRemoveEmptyItemAndDPTags(lIncludeItem, lIncludeSourceDoc)
                End If
              Else
                Log.Debug.Fail("Item does not have a name? Can not find a corresponding Template Include Item then.")
              End If
              ' The "resolved" marker is removed from every include item that has a TEMPLATE
              ' parameter, whether or not its source was cached.
              lIncludeItem.RemoveAttribute("resolved")
            Else
              Log.Debug.Fail("Item TnT without parameter 'TEMPLATE'. Cannot be resolved.")
            End If
          End If
        Next
      Else
        ' Without include items the accepted document itself is returned, not the fresh parse, so
        ' callers get the live object and not a copy.
        Return mXMLLastValidAccepted
      End If
      CleanseTnTBeforeSave = lRetDoc

    Catch ex As Exception
      Log.Trace.Exception(ex)
      Try
        lRetDoc = New BExXMLServices.BExXMLDoc
        Dim lDocString As String = ValidDocumentText
        lRetDoc.LoadXml(ValidDocumentText)
        CleanseTnTBeforeSave = lRetDoc
      Catch ex2 As Exception
        Log.Trace.Exception(ex2, "Seccond try failed")
        CleanseTnTBeforeSave = Nothing
      End Try
    End Try
  End Function
  ''' <summary>
  ''' Shared by all templates. Each new cache is appended, and caches are emptied after use but stay
  ''' in the list, so its count equals the number of caches ever created.
  ''' </summary>
  Private Shared CacheCounter As Integer = 0
  Private Shared msDeletionCaches As New ArrayList
  ''' <summary>
  ''' returns the Cache ID of the newly created
  ''' collection / cache.
  ''' </summary>
  Private Shared Function InitializeNewDeletionCache() As Integer
    ' Insert at CacheCounter appends, because the counter always equals the list's count. For
    ' example, the first call returns 0 and the next returns 1.
    Dim lActiveCache As New ArrayList
    msDeletionCaches.Insert(CacheCounter, lActiveCache)
    InitializeNewDeletionCache = CacheCounter
    CacheCounter += 1
  End Function
  ''' <summary>
  ''' Cache is an element in the cache array list
  ''' that has been initialized with InitializeNewDeletionCache
  ''' </summary>
  Private Shared Sub markForDeletion(ByVal iCacheID As Integer, ByRef iXmlElement As Xml.XmlElement)
    ' Deletions are collected and done afterwards instead of while iterating a node list. A
    ' duplicate mark is ignored.
    Dim lActiveCache As ArrayList = CType(msDeletionCaches.Item(iCacheID), ArrayList)
    If Not lActiveCache.Contains(iXmlElement) Then
      lActiveCache.Add(iXmlElement)
    End If
  End Sub

  Private Shared Sub deleteMarkedElements(ByVal iCacheId As Integer)
    Dim lXmlElement As Xml.XmlElement
    Dim lActivatedCache As ArrayList = CType(msDeletionCaches.Item(iCacheId), ArrayList)
    For Each lXmlElement In lActivatedCache
      ' Each marked element is detached from its parent. TrimToSize then releases the emptied
      ' list's storage.
      lXmlElement.ParentNode.RemoveChild(lXmlElement)
    Next
    lActivatedCache.Clear()
    lActivatedCache.TrimToSize()
  End Sub

  ''' <summary>
  ''' This function recursively checks for empty elements that do
  ''' not require certain children.
  ''' The element given by the call is the
  ''' TemplateIncludeItem that is currently under update.
  ''' The reference template should be a subset of the original template
  ''' to pick up only the elements which are strictly connected to the
  ''' TemplateIncludeItems. Data providers and items that are empty are
  ''' deleted from the inline template as well as their children.
  ''' If data providers contain other data providers and items, these
  ''' are checked against the reference template before the data provider would be deleted.
  ''' Reference is checked by name and by type.
  ''' </summary>
  ''' <param name="iRealTnTElement">The template include item element.</param>
  ''' <param name="iReferenceTemplate">The reference template.</param>
  Private Sub checkAndRemoveEmptyItemAndDPTags(ByRef iRealTnTElement As Xml.XmlElement, _
                                               ByRef iReferenceTemplate As BExXMLServices.BExXMLDoc)
    ' Only direct child data providers and items of the include item are examined. Data providers
    ' are processed and deleted before items.
    Dim lListOfDps As Xml.XmlNodeList = iRealTnTElement.SelectNodes("bi:data_provider", BINamespaceManager.xmlnsmgr)
    Dim lListOfItems As Xml.XmlNodeList = iRealTnTElement.SelectNodes("bi:item", BINamespaceManager.xmlnsmgr)
    Dim lNode As Xml.XmlNode
    Dim lElement As Xml.XmlElement
    Dim lDeletionCache As Integer

    lDeletionCache = InitializeNewDeletionCache()
    For Each lNode In lListOfDps
      If TypeOf lNode Is Xml.XmlElement Then
        lElement = CType(lNode, Xml.XmlElement)
        If checkAndRemoveEmptyDpElementsBelow(lElement, iReferenceTemplate, 1) Then
          'remove whole node
          markForDeletion(lDeletionCache, lElement)
        End If
      End If
    Next
    deleteMarkedElements(lDeletionCache)

    lDeletionCache = InitializeNewDeletionCache()
    For Each lNode In lListOfItems
      If TypeOf lNode Is Xml.XmlElement Then
        lElement = CType(lNode, Xml.XmlElement)
        If checkAndRemoveEmptyItemElementsBelow(lElement, iReferenceTemplate) Then
          'remove whole node
          markForDeletion(lDeletionCache, lElement)
        End If
      End If
    Next
    deleteMarkedElements(lDeletionCache)
  End Sub

  ''' <summary>
  ''' iMode 1 checks data providers, iMode 2 checks items.
  ''' </summary>
  Private Function checkAndRemoveEmptyDpElementsBelow(ByRef iDpElement As Xml.XmlElement, _
                                                      ByRef iReferenceTemplate As BExXMLServices.BExXMLDoc, _
                                                      Optional ByVal iMode As Integer = 1) As Boolean
    ' Compares the element against the same-named element in the reference template. A missing
    ' reference or a different type keeps it; no children removes it; inline bi:param children
    ' keep it. Otherwise, children are pruned recursively and the element goes only if nothing
    ' remains.
    Dim lSimilarElement As Xml.XmlElement
    Dim lReturnValue As Boolean = False
    Dim lName As String = iDpElement.GetAttribute(cNAMEID)
    Dim lRefEntryobject As Xml.XmlNode
    If iMode = 1 Then
      lRefEntryobject = iReferenceTemplate.SelectSingleNode("//bi:data_provider[@name='" & lName & "']", BINamespaceManager.xmlnsmgr)
    ElseIf iMode = 2 Then
      lRefEntryobject = iReferenceTemplate.SelectSingleNode("//bi:item[@name='" & lName & "']", BINamespaceManager.xmlnsmgr)
    Else
      Log.Trace.Fail("Unacceptable mode")
    End If

    ' An unknown iMode leaves the reference as Nothing, so it takes this keep branch.
    If lRefEntryobject Is Nothing Then
      Log.Debug.Fail("There has to be a node with the correct name in the inside TnT.")
      Return False
    Else
      If TypeOf lRefEntryobject Is Xml.XmlElement Then
        lSimilarElement = CType(lRefEntryobject, Xml.XmlElement)
        Dim lType1 As String = iDpElement.GetAttribute("type")
        Dim lType2 As String = lSimilarElement.GetAttribute("type")
        If Not lType1.Equals(lType2) Then
          lReturnValue = False
        Else
          ' Example: <bi:data_provider name="DP_1" type="T"/> with a reference DP_1 of type T has
          ' no children and is removed.
          If iDpElement.ChildNodes.Count = 0 Then
            'reference (and real template) are true, no children are there. both can be removed.
            lReturnValue = True
          ElseIf iDpElement.SelectNodes("bi:param", BINamespaceManager.xmlnsmgr).Count > 0 Then
            'the IDPElement has inline parameters - it is real.
            'it does not matter whether the reference has the element or not.
            'we will not delete this one.
            lReturnValue = False
          Else
            'reference and realTnT both have a DataProvider. check the real ones children
            'they may have to be removed. they cannot be in the TnT if they are not in the reference.
            Dim lListOfDps As Xml.XmlNodeList = iDpElement.SelectNodes("bi:data_provider", BINamespaceManager.xmlnsmgr)
            Dim lDeletionCache As Integer
            Dim lNode As Xml.XmlNode
            lDeletionCache = InitializeNewDeletionCache()
            For Each lNode In lListOfDps
              If TypeOf lNode Is Xml.XmlElement Then
                Dim lElement As Xml.XmlElement = CType(lNode, Xml.XmlElement)
                lReturnValue = checkAndRemoveEmptyDpElementsBelow(lElement, iReferenceTemplate, 1)
                If lReturnValue Then
                  'remove whole node
                  markForDeletion(lDeletionCache, lElement)
                End If
              End If
            Next
            deleteMarkedElements(lDeletionCache)

            Dim lListOfItems As Xml.XmlNodeList = iDpElement.SelectNodes("bi:item", BINamespaceManager.xmlnsmgr)
            lDeletionCache = InitializeNewDeletionCache()
            For Each lNode In lListOfItems
              If TypeOf lNode Is Xml.XmlElement Then
                Dim lElement As Xml.XmlElement = CType(lNode, Xml.XmlElement)
                lReturnValue = checkAndRemoveEmptyItemElementsBelow(lElement, iReferenceTemplate)
                If lReturnValue Then
                  'remove whole node
                  markForDeletion(lDeletionCache, lElement)
                End If
              End If
            Next
            deleteMarkedElements(lDeletionCache)
            'at the end check result. evaluate whether there are children or not childeren at the end.
            'REMEMBER: no parameters!! at this point of the application.
            If iDpElement.ChildNodes Is Nothing OrElse iDpElement.ChildNodes.Count = 0 Then
              lReturnValue = True
            Else
              lReturnValue = False
            End If
          End If
        End If
      End If
      Return lReturnValue
    End If
  End Function

  Private Function checkAndRemoveEmptyItemElementsBelow(ByRef iItemElement As Xml.XmlElement, _
                                    ByRef iReferenceTemplate As BExXMLServices.BExXMLDoc) As Boolean
    ' Items follow the same rules, with the reference looked up among bi:item elements.
    Return checkAndRemoveEmptyDpElementsBelow(iItemElement, iReferenceTemplate, 2)
  End Function

  ''' <summary>
  ''' Holds the xml representation of the last xml storage operation. If the Xml changes somehow, this variable will
  ''' not change. It reflects the actual status when the saving was done, regardless of template physical state
  ''' or name.
  ''' </summary>
  Public Property LastStoredXml() As BExXMLServices.BExXMLDoc
    Get
      ' Nothing means no save has happened yet, which isStoredXmlHasChanged reports as changed.
      Return mLastStoredXml
    End Get
    Set(ByVal Value As BExXMLServices.BExXMLDoc)
      ' A copy is stored, so later edits to the passed document leave the saved baseline
      ' unchanged.
      mLastStoredXml = CloneXmlDoc(Value)
    End Set
  End Property
  Private mLastStoredXml As BExXMLServices.BExXMLDoc
  Private Shared pRememberNodeB As Xml.XmlNode
  Private Function CloneXmlDoc(ByVal iBexXmlDoc As BExXMLServices.BExXMLDoc) As BExXMLServices.BExXMLDoc
    ' Nothing in gives Nothing out. A document without an owner is reparsed from its outer XML;
    ' otherwise a BExXMLDoc is built from the owner document's root.
    If iBexXmlDoc Is Nothing Then
      Return Nothing
    Else
      Dim lReturnDoc As BExXMLServices.BExXMLDoc
      If iBexXmlDoc.OwnerDocument Is Nothing Then
        lReturnDoc = New BExXMLServices.BExXMLDoc
        lReturnDoc.LoadXml(iBexXmlDoc.OuterXml)
      Else
        lReturnDoc = New BExXMLServices.BExXMLDoc(iBexXmlDoc.OwnerDocument.DocumentElement)
      End If
      Return lReturnDoc
    End If
  End Function

  Public Function isStoredXmlHasChanged() As Boolean
    Try
      ' Errors are refreshed before the comparison. The comparison runs only when a valid accepted
      ' state can be obtained; otherwise the function returns False. Any exception returns True.
      WebTemplateFactory.ForceErrorsUpdate(Me)
      If Me.ObtainValidAcceptedXMLState Then
        Dim lCurrentXML As BExXMLServices.BExXMLDoc = CurrentBestXML
        Try
          ' Both documents are arranged before comparing so that differences from arrangement
          ' alone do not count. Arranging changes the current document in place.
          ArrangeTemplate(lCurrentXML, Me)

        Catch ex As Exception
          Log.Trace.Exception(ex)
        End Try
        Dim lStoredXml As BExXMLServices.BExXMLDoc
        lStoredXml = LastStoredXml


        If lStoredXml Is Nothing Then ' not calling isNew when the serialization takes place.
          Return True
        Else
          Try
            ArrangeTemplate(lStoredXml, Me)

          Catch ex As Exception
            Log.Debug.Exception(ex)
          End Try
        End If

        ' Large data is injected into both documents before comparing, so it takes part in the
        ' check, and extracted again on each result path below.
        WADsLargeData.injectLargeData(lCurrentXML)
        WADsLargeData.injectLargeData(lStoredXml)

        ' The cheap node-count check runs first. Only with equal counts are the full trees walked,
        ' ignoring namespace attributes and the meta tag.
        If TemplateHasBigChange(lStoredXml, lCurrentXML) Then
          WADsLargeData.extractLargeData(lCurrentXML)
          WADsLargeData.extractLargeData(lStoredXml)
          Return True

        ElseIf TreeIsEqual(lCurrentXML.DocumentElement, lStoredXml.DocumentElement, True, True) Then
          WADsLargeData.extractLargeData(lCurrentXML)
          WADsLargeData.extractLargeData(lStoredXml)
          Return False
        Else
          WADsLargeData.extractLargeData(lCurrentXML)
          WADsLargeData.extractLargeData(lStoredXml)
          ' A found difference is also recorded in oIsModified, so IsModified stays True after
          ' later calls.
          oIsModified = True
          Return True
        End If
      End If

    Catch
      Return True
    End Try
  End Function

  Private Function TemplateHasBigChange(ByVal iLastStoredXml As BExXMLServices.BExXMLDoc, _
                                        ByVal iCurrentXml As BExXMLServices.BExXMLDoc) As Boolean

    ' Counts params, items, commands and data providers in the whole document. For example, 12
    ' params stored against 13 current means a big change without walking the trees. Equal counts
    ' do not prove equality.
    If iLastStoredXml.SelectNodes("//bi:param", BINamespaceManager.xmlnsmgr).Count <> _
        iCurrentXml.SelectNodes("//bi:param", BINamespaceManager.xmlnsmgr).Count Then
      Return True

    ElseIf iLastStoredXml.SelectNodes("//bi:item", BINamespaceManager.xmlnsmgr).Count <> _
        iCurrentXml.SelectNodes("//bi:item", BINamespaceManager.xmlnsmgr).Count Then
      Return True

    ElseIf iLastStoredXml.SelectNodes("//bi:command", BINamespaceManager.xmlnsmgr).Count <> _
        iCurrentXml.SelectNodes("//bi:command", BINamespaceManager.xmlnsmgr).Count Then
      Return True

    ElseIf iLastStoredXml.SelectNodes("//bi:data_provider", BINamespaceManager.xmlnsmgr).Count <> _
        iCurrentXml.SelectNodes("//bi:data_provider", BINamespaceManager.xmlnsmgr).Count Then
      Return True
    End If
    Return False
  End Function

  ''' <summary>
  ''' Checks the attributes for the two xmlElements. They need to be identical.
  ''' If the number of Attributes differs, only namespaces can be added or removed. if iIgnoreXmlns is set,
  ''' differences between the attributes amount will be forgiven.
  ''' Attributes DESIGNWIDTH and DESIGNHEIGHT are always ignored.
  ''' </summary>
  ''' <param name="iIgnoreXmlns">If set to true, differences in xmlns attributes will be ignored.
  ''' If set to false then removing or adding XMLNS attributes makes two elements comparing as different.</param>
  ''' <param name="iIgnoreMetaTagAndItsAttributes">Whether to ignore the meta tag or not.</param>
  Private Shared Function AttributesAreEqual(ByRef iRootA As Xml.XmlElement, _
                                              ByRef iRootB As Xml.XmlElement, _
                                              Optional ByVal iIgnoreXmlns As Boolean = False, _
                                              Optional ByVal iIgnoreMetaTagAndItsAttributes As Boolean = False) As Boolean
    ' Attribute names DESIGNWIDTH and DESIGNHEIGHT are skipped in any case. With both flags set,
    ' as isStoredXmlHasChanged uses them, other differences are tolerated only for xmlns
    ' attributes or on elements named META.
    Dim lAttributesDiffer As Boolean = False
    Dim lNumberOfAttributesA As Integer = iRootA.Attributes.Count
    Dim lNumberOfAttributesB As Integer = iRootB.Attributes.Count

    'Check the attributenames and values.
    If lNumberOfAttributesA <> lNumberOfAttributesB Then
      ' With different counts, the larger attribute set is walked and each name is looked up on
      ' the other element. A missing attribute reads as "", so it counts as a difference unless
      ' tolerated.
      lAttributesDiffer = True
      If Not iIgnoreXmlns Then
        Return False
      End If
    End If

    Dim lTheCollection As Xml.XmlAttributeCollection
    Dim lKey As String
    Dim lCurrentValue As String
    Dim lsecondValue As String
    Dim lRootAProcessed As Boolean = False
    'Check all attributes of iRootA against all attributes of iRootB
    If lAttributesDiffer Then
      If lNumberOfAttributesA > lNumberOfAttributesB Then
        lTheCollection = iRootA.Attributes
      Else
        lTheCollection = iRootB.Attributes
        lRootAProcessed = True
      End If
    Else
      lTheCollection = iRootA.Attributes
    End If
    For Each lattrib As Xml.XmlAttribute In lTheCollection
      lKey = lattrib.Name
      lCurrentValue = lattrib.Value
      If lRootAProcessed Then
        lsecondValue = iRootA.GetAttribute(lKey)
      Else
        lsecondValue = iRootB.GetAttribute(lKey)
      End If

      If (Not lKey.ToUpper.Equals("DESIGNWIDTH")) AndAlso _
          (Not lKey.ToUpper.Equals("DESIGNHEIGHT")) AndAlso _
          Not lCurrentValue.Equals(lsecondValue) Then
        ' Example with iIgnoreXmlns: <bi:item name="A" xmlns:h="u"/> against <bi:item name="A"/>
        ' has 2 and 1 attributes. The missing xmlns:h differs, but it starts with XMLNS and is
        ' tolerated, so the result is True.
        If iIgnoreXmlns OrElse iIgnoreMetaTagAndItsAttributes Then ', or just the meta tag and its attributes can be ignored.
          If iIgnoreXmlns AndAlso Not iIgnoreMetaTagAndItsAttributes AndAlso Not lKey.ToUpper.StartsWith("XMLNS") Then
            Return False
          End If
          If iIgnoreMetaTagAndItsAttributes AndAlso Not iIgnoreXmlns Then
            'The attribute belongs to the meta tag. Only then it does not bother.
            If lRootAProcessed Then
              If iRootB.Name.ToUpper.StartsWith("META") Then
                'proceed
              Else
                Return False
              End If
            Else
              If iRootA.Name.ToUpper.StartsWith("META") Then
                'proceed

              Else
                Return False
              End If
            End If
          End If
          'only have a false when testing the appropriate element
          Dim lfalsereturnallowed As Boolean = False
          ' The META test uses the element whose attributes are not being walked.
          If lRootAProcessed Then
            If Not iRootB.Name.ToUpper.StartsWith("META") Then
              lfalsereturnallowed = True
            End If
          Else
            If Not iRootA.Name.ToUpper.StartsWith("META") Then
              lfalsereturnallowed = True
            End If
          End If
          If Not lfalsereturnallowed OrElse lKey.ToUpper.StartsWith("XMLNS") Then
          Else
            Return False
          End If
        Else
          Return False
        End If
      End If
    Next
    Return True
  End Function

  ''' <summary>
  ''' Returns true if the element shall be ignored in the comparison: a meta tag
  ''' (when meta tags are ignored) or an empty TEMPLATE_PARAMETERS element.
  ''' </summary>
  ''' <param name="iXmlElement">Contains the element to be checked.</param>
  ''' <param name="iIgnoreXmlns">True if differences in namespace attributes may be ignored.</param>
  ''' <param name="iIgnoreMetaTagAndItsAttributes">True if the meta tag and its attributes may be ignored.</param>
  Private Shared Function CheckElementIsToBeIgnored(ByRef iXmlElement As Xml.XmlElement, _
                                                Optional ByVal iIgnoreXmlns As Boolean = False, _
                                                Optional ByVal iIgnoreMetaTagAndItsAttributes As Boolean = False) As Boolean
    'only returns true if the element shall be ignored
    Dim lReturnValue As Boolean = False
    ' Matches only an element whose full name is META in any case, so a prefixed name such as
    ' h:meta is not skipped.
    If iIgnoreMetaTagAndItsAttributes Then
      'ignore the metatag.
      If iXmlElement.Name.ToUpper.Equals("META") Then
        lReturnValue = True
      End If
    End If
    ' Example: <bi:item name="TEMPLATE_PARAMETERS"/> without bi:param descendants is skipped, so a
    ' document that has it compares equal to one that lacks it.
    If Not lReturnValue Then
      'ignore empty templateparameters elements.
      If iXmlElement.GetAttribute(cNAMEID).ToUpper.Equals("TEMPLATE_PARAMETERS") AndAlso iXmlElement.GetElementsByTagName("bi:param").Count = 0 Then
        'ignore this element too!
        lReturnValue = True
      End If
    End If
    Return lReturnValue
  End Function

  ''' <summary>
  ''' Moves the iterator on until an xmlText, xmlComment or relevant xmlElement is found.
  ''' The node is returned in one of the parameters.
  ''' The boolean gives back the state of the iterator. True: a node was found. False: no further nodes.
  ''' </summary>
  ''' <param name="iIgnoreXmlns">True if differences in namespace attributes may be ignored.</param>
  ''' <param name="iIgnoreMetaTagAndItsAttributes">True if the meta tag and its attributes may be ignored.</param>
  Private Shared Function DetermineRelevantNode(ByRef iIterator As IEnumerator, _
                                          ByRef eXmlText As Xml.XmlText, _
                                          ByRef eXmlComment As Xml.XmlComment, _
                                          ByRef eXmlElement As Xml.XmlElement, _
                                          Optional ByVal iIgnoreXmlns As Boolean = False, _
                                          Optional ByVal iIgnoreMetaTagAndItsAttributes As Boolean = False) As Boolean

    ' Advances the iterator to the next text, comment or non-ignored element, and skips ignored
    ' elements and any other node type, such as a whitespace node, CDATA or a processing
    ' instruction, by recursion. False means the end of the list.
    eXmlText = Nothing
    ' Outputs are reset first, so on True exactly one of the three is set and on False none is.
    ' ChildrenAreEqual's pairwise checks rely on this.
    eXmlComment = Nothing
    eXmlElement = Nothing
    Dim lHasMoreElements As Boolean = False

    lHasMoreElements = iIterator.MoveNext
    If Not lHasMoreElements Then
      Return lHasMoreElements
    End If
    'checking for elements to be relevant.
    Dim lCurrentNode As Xml.XmlNode = CType(iIterator.Current, Xml.XmlNode)
    If TypeOf lCurrentNode Is Xml.XmlText Then
      eXmlText = CType(lCurrentNode, Xml.XmlText)
      Return True
    ElseIf TypeOf lCurrentNode Is Xml.XmlComment Then
      eXmlComment = CType(lCurrentNode, Xml.XmlComment)
      Return True
    ElseIf TypeOf lCurrentNode Is Xml.XmlElement Then
      eXmlElement = CType(lCurrentNode, Xml.XmlElement)
      If CheckElementIsToBeIgnored(eXmlElement, iIgnoreXmlns, iIgnoreMetaTagAndItsAttributes) Then
        Return DetermineRelevantNode(iIterator, eXmlText, eXmlComment, eXmlElement, iIgnoreXmlns, iIgnoreMetaTagAndItsAttributes)
      Else
        Return True
      End If
    Else
      Return DetermineRelevantNode(iIterator, eXmlText, eXmlComment, eXmlElement, iIgnoreXmlns, iIgnoreMetaTagAndItsAttributes)
    End If

  End Function

  ''' <summary>
  ''' Checks the Children Tree below the two Elements. It does this recursive.
  ''' </summary>
  ''' <param name="iRootA">the first Element.</param>
  ''' <param name="iRootB">the second element</param>
  ''' <param name="iIgnoreXmlns">True if differences in namespace attributes may be ignored.</param>
  ''' <param name="iIgnoreMetaTagAndItsAttributes">True if the meta tag and its attributes may be ignored.</param>
  Private Shared Function ChildrenAreEqual(ByRef iRootA As Xml.XmlElement, _
                        ByRef iRootB As Xml.XmlElement, _
                         Optional ByVal iIgnoreXmlns As Boolean = False, _
                        Optional ByVal iIgnoreMetaTagAndItsAttributes As Boolean = False) As Boolean

    ' Raw child counts include whitespace nodes. A different count fails at once unless meta tags
    ' are ignored; otherwise both lists are walked in step over relevant nodes only.
    Dim lIsEqual As Boolean

    Dim haveDifferentAmountOfChildren As Boolean = False
    Dim lChildren As Xml.XmlNodeList
    Dim lOtherChildren As Xml.XmlNodeList
    Dim lnumberChildrenA As Integer = iRootA.ChildNodes.Count
    Dim lnumberChildrenB As Integer = iRootB.ChildNodes.Count
    If lnumberChildrenA <> lnumberChildrenB Then
      If iIgnoreMetaTagAndItsAttributes Then
        haveDifferentAmountOfChildren = True
      Else
        Return False
      End If
    End If
    If haveDifferentAmountOfChildren Then
      ' The longer list goes first. Both lists are walked to their end in any case, so this only
      ' decides which iterator runs first.
      If lnumberChildrenA > lnumberChildrenB Then
        lChildren = iRootA.ChildNodes
        lOtherChildren = iRootB.ChildNodes
      Else
        lOtherChildren = iRootA.ChildNodes
        lChildren = iRootB.ChildNodes
      End If
    Else
      lChildren = iRootA.ChildNodes
      lOtherChildren = iRootB.ChildNodes
    End If


    'Compare First Child Node relations
    Dim lNode1Text As Xml.XmlText
    Dim lNode2Text As Xml.XmlText
    Dim lNode1Comment As Xml.XmlComment
    Dim lNode2Comment As Xml.XmlComment
    Dim lElement1 As Xml.XmlElement
    Dim lElement2 As Xml.XmlElement
    Dim lIterator1 As IEnumerator = lChildren.GetEnumerator
    Dim lIterator2 As IEnumerator = lOtherChildren.GetEnumerator
    Dim lIterationFinished As Boolean = False

    While Not lIterationFinished
      lNode1Text = Nothing
      lNode1Comment = Nothing
      lElement1 = Nothing
      lNode2Text = Nothing
      lNode2Comment = Nothing
      lElement2 = Nothing
      ' Example: with meta ignored, children [meta, item] against [item] skip the meta, pair the
      ' two items and continue.
      Dim lFoundAMatch1 As Boolean = DetermineRelevantNode(lIterator1, lNode1Text, lNode1Comment, lElement1, iIgnoreXmlns, iIgnoreMetaTagAndItsAttributes)
      Dim lFoundAMatch2 As Boolean = DetermineRelevantNode(lIterator2, lNode2Text, lNode2Comment, lElement2, iIgnoreXmlns, iIgnoreMetaTagAndItsAttributes)
      If Not lFoundAMatch1 AndAlso Not lFoundAMatch2 Then
        'no more elements => leave the loop.
        lIterationFinished = True
      Else
        ' Relevant nodes left on one side only mean the trees differ.
        If lFoundAMatch1 AndAlso Not lFoundAMatch2 Then
          Return False
        End If
        If Not lFoundAMatch1 AndAlso lFoundAMatch2 Then
          Return False
        End If
        If Not lNode1Text Is Nothing AndAlso Not lNode2Text Is Nothing Then
          ' Text is compared after trimming, so indentation differences do not count. Comments
          ' must match exactly.
          If lNode1Text.Value.Trim.Equals(lNode2Text.Value.Trim) Then
            'no necessity to end the whole loop
          Else
            Return False
          End If

        ElseIf Not lNode1Comment Is Nothing AndAlso Not lNode2Comment Is Nothing Then
          If lNode1Comment.Value.Equals(lNode2Comment.Value) Then
            'no necessity to end the whole loop
          Else
            Return False
          End If

        ElseIf Not lElement1 Is Nothing AndAlso Not lElement2 Is Nothing Then
          ' Child elements are compared by recursion back into TreeIsEqual.
          lIsEqual = TreeIsEqual(lElement1, lElement2, iIgnoreXmlns, iIgnoreMetaTagAndItsAttributes)
          If lIsEqual Then
            'no necessity to end the whole loop
          Else
            Return lIsEqual
          End If

        Else
          ' A pair of different kinds, such as text against an element, means the trees differ.
          Return False
        End If
      End If
    End While

    Return True
  End Function

  ''' <summary>
  ''' Compares the complete outer xml of both elements.
  ''' </summary>
  ''' <returns>True if the two elements are the same, false if they differ.</returns>
  Private Shared Function ShortcutForIsEqual(ByRef iRootA As Xml.XmlElement, _
                          ByRef iRootB As Xml.XmlElement, _
                          Optional ByVal iIgnoreXmlns As Boolean = False, _
                          Optional ByVal iIgnoreMetaTagAndItsAttributes As Boolean = False) As Boolean
    ' The whole subtree is serialized. Example: value='Dp_1' and value='DP_1' differ.
    Return iRootA.OuterXml.Equals(iRootB.OuterXml)
  End Function

  ''' <summary>
  ''' Checks the two nodes for node equality. On equality, the method returns true.
  ''' The method investigates the attributes and then the children.
  ''' </summary>
  ''' <param name="iIgnoreXMLNS">If a namespace change is to be ignored, this is set to true.</param>
  ''' <param name="iIgnoreMetaTagAndItsAttributes">Whether or not the meta tag and its attributes will be ignored.</param>
  Private Shared Function TreeIsEqual(ByRef iRootA As Xml.XmlElement, _
                  ByRef iRootB As Xml.XmlElement, _
                  Optional ByVal iIgnoreXMLNS As Boolean = False, _
                  Optional ByVal iIgnoreMetaTagAndItsAttributes As Boolean = False) As Boolean
    ' The shortcut runs first. Two trees with the same text count as equal without any attribute
    ' or child check.
    Dim lIsEqual As Boolean

    ' Attribute checks run before children, so an attribute difference stops the walk before any
    ' recursion.
    If ShortcutForIsEqual(iRootA, iRootB, iIgnoreXMLNS, iIgnoreMetaTagAndItsAttributes) Then
      Return True
    End If

    lIsEqual = AttributesAreEqual(iRootA, iRootB, iIgnoreXMLNS, iIgnoreMetaTagAndItsAttributes)
    If Not lIsEqual Then
      'don´t have to go any further
      Return lIsEqual
    End If
    lIsEqual = ChildrenAreEqual(iRootA, iRootB, iIgnoreXMLNS, iIgnoreMetaTagAndItsAttributes)
    If Not lIsEqual Then
      'don´t have to go any further
      Return lIsEqual
    End If

    Return True
  End Function

  ''' <summary>
  ''' Callback that tells whether a valid accepted XML state can be obtained. When it is registered,
  ''' it replaces the local state flag in ObtainValidAcceptedXMLState.
  ''' </summary>
  Public Property ObtainRepresentationCallbackAT() As IWebTemplate.DelegObtainRepresentationCallback Implements wadconst.IWebTemplate.ObtainRepresentationCallbackAT
    Get
      Return mDelegORCB
    End Get
    Set(ByVal Value As IWebTemplate.DelegObtainRepresentationCallback)
      mDelegORCB = Value
    End Set
  End Property

  Private mDelegORCB As IWebTemplate.DelegObtainRepresentationCallback

  Function ObtainValidAcceptedXMLState() As Boolean Implements wadconst.IWebTemplate.ObtainValidAcceptedXMLState
    ' With a callback registered, its answer for True is returned. Without one, the local XMLValid
    ' flag decides.
    If Not mDelegORCB Is Nothing Then
      Dim lIsValidAccepted As Boolean = mDelegORCB(True)
      If Not lIsValidAccepted AndAlso _
          Log.TraceLevel = Log.Level.SUPER Then
        Log.Debug.Assert(IsValidAcceptedXMLState, "Wrong return of ORCBW")
      End If
      Return lIsValidAccepted
    Else
      Return IsValidAcceptedXMLState()
    End If
  End Function

  Function ObtainXMLRepresentationAlternateThread(ByVal iValidAcceptedXML As Boolean) As BExXMLServices.BExXMLDoc
    ' A callback answering True for True returns XML, and one answering True for False returns
    ' Nothing. With no callback, or one answering False, XML is returned.
    If Not mDelegORCB Is Nothing AndAlso mDelegORCB(iValidAcceptedXML) Then
      If iValidAcceptedXML Then
        Return XML
      Else
        Return Nothing
      End If
    Else
      Return XML
    End If
  End Function

  Public Function SetCurrentItemTag(ByVal iWebItemTag As Xml.XmlElement) As Boolean Implements wadconst.IWebTemplate.SetCurrentItemTag

  End Function

  Public Function InjectMDItem(ByVal iXMLNode As Xml.XmlElement) As Xml.XmlElement Implements wadconst.IWebTemplate.InjectMDItem
    ' Without a representation, a deep imported copy is inserted as the first child of h:body, or
    ' of the root when there is no body. The copy is returned, not the argument. With no XML, the
    ' result is Nothing.
    If Me.WebTemplateRepresentation Is Nothing Then
      If Me.XML IsNot Nothing Then
        'htmlbody could be nothing if the parameters are only thing in the xml document
        Dim lBodyNode As Xml.XmlNode = Me.XML.SelectSingleNode("//h:body", BINamespaceManager.xmlnsmgr)
        If lBodyNode Is Nothing Then
          lBodyNode = Me.XML.DocumentElement
        End If
        Dim lRetItem As Xml.XmlElement = CType(Me.XML.ImportNode(iXMLNode, True), Xml.XmlElement)
        If lBodyNode.HasChildNodes Then
          lBodyNode.InsertBefore(lRetItem, lBodyNode.FirstChild)
        Else
          lBodyNode.AppendChild(lRetItem)
        End If
        injectMDItem = lRetItem
      Else
        Log.Debug.Fail("Need to insert better!")
      End If
    Else
      injectMDItem = WebTemplateRepresentation.injectMDItem(iXMLNode)
    End If
  End Function

  ''' <summary>
  ''' Checks whether there are item or data provider nodes with an empty name, no names, or the same name as another element.
  ''' </summary>
  ''' <returns>ArrayList containing all the nodes that have duplicate names or no unique names.
  ''' If the list does not contain any elements, the namings are unique.</returns>
  Public Function CheckItemAndDataproviderNamesAllowed() As ArrayList
    ' Collects items and data providers whose name is empty or "??", and those sharing a name
    ' outside template include items. An empty list means all names are usable. Each element is
    ' added at most once.
    Dim lReturnValue As New ArrayList
    Dim lItemTagsColl As Xml.XmlNodeList = Me.CurrentBestXML.SelectNodes("//bi:item", BINamespaceManager.xmlnsmgr)

    For Each lNode As Xml.XmlNode In lItemTagsColl
      Dim lItemTag As Xml.XmlElement
      Dim lName As String
      Dim lPotentiallyAllowed As Boolean = True

      If TypeOf lNode Is Xml.XmlElement Then
        lItemTag = CType(lNode, Xml.XmlElement)
        lName = lItemTag.GetAttribute(cNAMEID)
        If lPotentiallyAllowed AndAlso lName Is Nothing Then
          Log.Debug.Fail("Items with no name are not allowed!")
        End If
        If lPotentiallyAllowed AndAlso lName.Equals(String.Empty) Then
          'no uniqueness defined for names of blank string. This is intended
          lReturnValue.Add(lItemTag)
          lPotentiallyAllowed = False
        End If
        If lPotentiallyAllowed AndAlso lName.Equals("??") Then
          lReturnValue.Add(lItemTag)
          lPotentiallyAllowed = False
        End If
        If lPotentiallyAllowed Then
          Dim listOfItemsWithSameName As Xml.XmlNodeList
          Try
            ' The name sits in double quotes in the XPath. If the query throws, the list stays
            ' Nothing and this name is not checked for duplicates.
            listOfItemsWithSameName = CurrentBestXML.SelectNodes("//bi:item[@name=""" & lName & """]", BINamespaceManager.xmlnsmgr)
          Catch ex As Exception

          End Try
          If listOfItemsWithSameName IsNot Nothing AndAlso listOfItemsWithSameName.Count > 1 Then
            Dim helpList As New Hashtable
            For Each lItemFromSameName As Xml.XmlNode In listOfItemsWithSameName
              Dim lIsInclude As Boolean = False
              Dim parentNode As Xml.XmlNode = lItemFromSameName.ParentNode
              Dim parentItemReference As Xml.XmlElement
              'Check here whether the current item tag has a template include item as parent.
              Do While Not parentNode Is lItemTag.OwnerDocument.DocumentElement AndAlso Not lIsInclude
                If TypeOf parentNode Is Xml.XmlElement Then
                  Dim typeName As String = Nothing
                  parentItemReference = CType(parentNode, Xml.XmlElement)
                  typeName = parentItemReference.GetAttribute("type")
                  If Not typeName Is Nothing AndAlso Not typeName.Equals(String.Empty) Then
                    If typeName.ToUpper.Equals("TEMPLATE_INCLUDE_ITEM") Then
                      lIsInclude = True
                    Else
                      parentNode = parentItemReference.ParentNode
                    End If
                  Else
                    parentNode = parentItemReference.ParentNode
                  End If
                Else
                  parentNode = parentItemReference.ParentNode
                End If
              Loop
              If Not lIsInclude AndAlso TypeOf lItemFromSameName Is Xml.XmlElement Then
                Dim referenceItemTag As Xml.XmlElement = CType(lItemFromSameName, Xml.XmlElement)
                Dim refItem_name As String = referenceItemTag.GetAttribute(cNAMEID)
                If Not refItem_name Is Nothing AndAlso _
                    Not refItem_name.Equals(String.Empty) Then
                  ' Example: two top-level items named "CHART_1" both end up in the result, but
                  ' one inside an include item does not.
                  If helpList.ContainsKey(refItem_name) Then
                    If Not lReturnValue.Contains(referenceItemTag) Then
                      lReturnValue.Add(referenceItemTag)
                    End If
                    Dim lDupActualElement As Xml.XmlElement = CType(helpList.Item(refItem_name), Xml.XmlElement)
                    If Not lReturnValue.Contains(lDupActualElement) Then
                      lReturnValue.Add(lDupActualElement)
                    End If
                    lPotentiallyAllowed = False
                  Else
                    helpList.Add(refItem_name, lItemFromSameName)
                    lPotentiallyAllowed = False
                  End If
                End If
              End If
            Next
          End If
        End If
      End If
    Next


    Dim lDataProvidersColl As Xml.XmlNodeList = Me.CurrentBestXML.SelectNodes("//bi:data_provider", BINamespaceManager.xmlnsmgr)
    For Each lNode As Xml.XmlNode In lDataProvidersColl
      Dim lDataProviderNode As Xml.XmlElement
      Dim lName As String
      Dim lPotentiallyAllowed As Boolean = True

      If TypeOf lNode Is Xml.XmlElement Then
        lDataProviderNode = CType(lNode, Xml.XmlElement)
        lName = lDataProviderNode.GetAttribute(cNAMEID)
        If lPotentiallyAllowed AndAlso lName Is Nothing Then
          Log.Debug.Fail("Items with no name are not allowed!")
        End If
        If lPotentiallyAllowed AndAlso lName.Equals(String.Empty) Then
          'no uniqueness defined for names of blank string. This is intended
          lReturnValue.Add(lDataProviderNode)
          lPotentiallyAllowed = False
        End If
        If lPotentiallyAllowed AndAlso lName.Equals("??") Then
          lReturnValue.Add(lDataProviderNode)
          lPotentiallyAllowed = False
        End If
        If lPotentiallyAllowed Then
          ' The same rules as for items apply, but this query has no Try, so an XPath error on a
          ' name propagates.
          Dim listOfItemsWithSameName As Xml.XmlNodeList = Me.CurrentBestXML.SelectNodes("//bi:data_provider[@name=""" & lName & """]", BINamespaceManager.xmlnsmgr)
          If listOfItemsWithSameName.Count > 1 Then
            Dim helpList As New Hashtable
            For Each lItemFromSameName As Xml.XmlNode In listOfItemsWithSameName
              Dim lIsInclude As Boolean = False
              Dim parentNode As Xml.XmlNode = lItemFromSameName.ParentNode
              Dim parentItemReference As Xml.XmlElement
              'Check here whether the current data provider has a template include item as parent.
              Do While Not parentNode Is lDataProviderNode.OwnerDocument.DocumentElement AndAlso Not lIsInclude
                If TypeOf parentNode Is Xml.XmlElement Then
                  Dim typeName As String = Nothing
                  parentItemReference = CType(parentNode, Xml.XmlElement)
                  typeName = parentItemReference.GetAttribute("type")
                  If Not typeName Is Nothing AndAlso Not typeName.Equals(String.Empty) Then
                    If typeName.ToUpper.Equals("TEMPLATE_INCLUDE_ITEM") Then
                      lIsInclude = True
                    Else
                      parentNode = parentItemReference.ParentNode
                    End If
                  Else
                    parentNode = parentItemReference.ParentNode
                  End If
                Else
                  parentNode = parentItemReference.ParentNode
                End If
              Loop
              If Not lIsInclude AndAlso TypeOf lItemFromSameName Is Xml.XmlElement Then
                Dim referenceItemTag As Xml.XmlElement = CType(lItemFromSameName, Xml.XmlElement)
                Dim refItem_name As String = referenceItemTag.GetAttribute(cNAMEID)
                If Not refItem_name Is Nothing AndAlso _
                    Not refItem_name.Equals(String.Empty) Then
                  If helpList.ContainsKey(refItem_name) Then
                    If Not lReturnValue.Contains(referenceItemTag) Then
                      lReturnValue.Add(referenceItemTag)
                    End If
                    Dim lDupActualElement As Xml.XmlElement = CType(helpList.Item(refItem_name), Xml.XmlElement)
                    If Not lReturnValue.Contains(lDupActualElement) Then
                      lReturnValue.Add(lDupActualElement)
                    End If
                    lPotentiallyAllowed = False
                  Else
                    helpList.Add(refItem_name, lItemFromSameName)
                    lPotentiallyAllowed = False
                  End If
                End If
              End If
            Next
          End If
        End If
      End If
    Next
    Return lReturnValue
  End Function
  ''' <summary>
  ''' Running counter shared by CreateUniqueSensefulItemOrDpName and ProposeName. The first proposal
  ''' of each name search resets it.
  ''' </summary>
  Private pCounter As Integer = 0
  ''' <summary>
  ''' Tries suffix 1, 2, and so on until no other element of the same kind carries the proposal. For
  ''' example, an item with a webitem attribute next to existing WEBITEM_1 and WEBITEM_2 receives
  ''' WEBITEM_3.
  ''' </summary>
  Public Function CreateUniqueSensefulItemOrDpName(ByRef iXmlElement As Xml.XmlElement) As String
    Dim preliminaryName As String
    Dim listOfExistingElements As Xml.XmlNodeList
    Dim OrigName As String = iXmlElement.GetAttribute(cNAMEID)
    If Me.CurrentBestXML Is Nothing Then
      Log.Debug.Fail("no currentBestXml available for this template?")
    End If
    Dim DocumentElement As Xml.XmlElement
    If Me.CurrentBestXML.OwnerDocument Is Nothing Then
      DocumentElement = Me.CurrentBestXML.DocumentElement
    Else
      DocumentElement = Me.CurrentBestXML.OwnerDocument.DocumentElement
    End If
    Select Case iXmlElement.Name.ToUpper
      Case "BI:ITEM"
        ' The element kind is taken from its qualified name, so only the bi prefix is recognized.
        listOfExistingElements = DocumentElement.SelectNodes("//bi:item", BINamespaceManager.xmlnsmgr)
      Case "BI:DATA_PROVIDER"
        listOfExistingElements = DocumentElement.SelectNodes("//bi:data_provider", BINamespaceManager.xmlnsmgr)
    End Select

    Dim found As Boolean = False
    preliminaryName = ProposeName(iXmlElement, True)
    Do While Not found
      found = True
      For Each lItemOrDP As Xml.XmlNode In listOfExistingElements
        If TypeOf lItemOrDP Is Xml.XmlElement Then
          Dim referenceElement As Xml.XmlElement = CType(lItemOrDP, Xml.XmlElement)
          Dim BufferName As String = referenceElement.GetAttribute(cNAMEID)
          ' An element is skipped only when it is the argument itself with its original name, so
          ' an element can keep the name it already has.
          If Not BufferName.Equals(OrigName) OrElse Not (iXmlElement Is referenceElement) OrElse (Not referenceElement Is iXmlElement) Then
            If BufferName.Equals(preliminaryName) Then
              found = False
              Exit For
            End If
          End If
        End If
      Next
      If Not found Then
        preliminaryName = ProposeName(iXmlElement)
      End If
    Loop
    CreateUniqueSensefulItemOrDpName = preliminaryName
  End Function
  Private Function ProposeName(ByRef iXmlElement As Xml.XmlElement, Optional ByVal iInitializeCounter As Boolean = False) As String
    ' Prefix rules: an item with webitem gives "WEBITEM_", an item with type T gives "T_", any
    ' other item gives "ITEM_", and a data provider gives "DATA_PROVIDER_". Each call increments
    ' the counter.
    If iInitializeCounter Then
      pCounter = 0
    End If
    pCounter = pCounter + 1
    Dim lPrefix As String
    If iXmlElement.Name.ToUpper.StartsWith("BI:ITEM") Then
      Dim itemtagname_buffer As String = iXmlElement.GetAttribute("webitem")
      Dim itemtagtype_buffer As String = iXmlElement.GetAttribute("type")
      If Not itemtagname_buffer Is Nothing AndAlso Not itemtagname_buffer.Equals(String.Empty) Then
        lPrefix = "WEBITEM_"
      ElseIf Not itemtagtype_buffer Is Nothing AndAlso Not itemtagtype_buffer.Equals(String.Empty) Then
        lPrefix = itemtagtype_buffer & "_"
      Else
        lPrefix = "ITEM_"
        Log.Debug.Fail("WEBITEM and TYPE provided? What kind of item is this?!?")
      End If
    ElseIf iXmlElement.Name.ToUpper.StartsWith("BI:DATA_PROVIDER") Then
      lPrefix = "DATA_PROVIDER_"
    End If
    Return lPrefix & pCounter
  End Function
  ''' <summary>
  ''' Returns False and changes nothing while more than one element still carries the old name.
  ''' Otherwise, params whose value equals the old name are rewritten to the element's new name,
  ''' except params inside the renamed element itself.
  ''' </summary>
  Public Function UpdateItemAndDataproviderReferences(ByRef iXmlElement As Xml.XmlElement, ByVal iOldName As String) As Boolean
    Dim rootElement As Xml.XmlElement
    If Me.CurrentBestXML.OwnerDocument Is Nothing Then
      rootElement = Me.CurrentBestXML.DocumentElement
    Else
      rootElement = Me.CurrentBestXML.OwnerDocument.DocumentElement
    End If
    Dim listOfPossibleReferences As Xml.XmlNodeList
    If iXmlElement.Name.ToUpper.Equals("BI:ITEM") Then
      listOfPossibleReferences = rootElement.SelectNodes("//bi:item[@name=""" & iOldName & """]", BINamespaceManager.xmlnsmgr)
    ElseIf iXmlElement.Name.ToUpper.Equals("BI:DATA_PROVIDER") Then
      listOfPossibleReferences = rootElement.SelectNodes("//bi:data_provider[@name=""" & iOldName & """]", BINamespaceManager.xmlnsmgr)
    Else
      Log.Debug.Fail("can only update references of items and dataproviders, not of: " & iXmlElement.Name)
    End If
    If Not listOfPossibleReferences Is Nothing AndAlso listOfPossibleReferences.Count > 1 Then
      Return False
    Else

      'first: get list of parameters which were referring to the bi:item or bi:dataprovider item.
      'second: check for parameters. check whether it refers to the same object. case 1 parameter was set before renamed item, case 2 parameter was set before update.
      '        in both cases, only rename if the parameter refers to the item current.
      'third: rename the items´references.
      Dim newName As String = iXmlElement.GetAttribute(cNAMEID)
      Log.Debug.Assert(Not newName Is Nothing AndAlso _
                       Not newName.Equals(String.Empty), "No information provided")
      Dim listOfReferencingParameters As Xml.XmlNodeList = rootElement.SelectNodes("//bi:param[@value=""" & iOldName & """]", BINamespaceManager.xmlnsmgr)
      For Each lParamNode1 As Xml.XmlNode In listOfReferencingParameters
        If TypeOf lParamNode1 Is Xml.XmlElement Then
          Dim lParameterToItemTag As Xml.XmlElement = CType(lParamNode1, Xml.XmlElement)
          'C1 case: if the parameter was inside the Item which is the updated one, we already have changed the reference there during the rename correctly. Therefore, leave it.
          Dim lIsFromNewItem As Boolean = False
          Dim currentElement As Xml.XmlElement = lParameterToItemTag
          Dim checkedDocElement As Boolean = False
          ' Climbs from the param toward the root and marks it when an ancestor is the renamed
          ' element.
          While Not checkedDocElement AndAlso Not lIsFromNewItem
            If currentElement.ParentNode Is iXmlElement Then lIsFromNewItem = True
            If currentElement.ParentNode Is rootElement Then
              checkedDocElement = True
              Exit While
            Else
              currentElement = CType(currentElement.ParentNode, Xml.XmlElement)
            End If
          End While
          If Not lIsFromNewItem Then
            'if it was from the item to update, update it and everything is fine.
            'if not, leave it for now to be updated later.
            Dim lParameterNodeName As String = lParameterToItemTag.GetAttribute(cNAMEID)
            ' Matching uses the param's name. Example: renaming data provider DP_1 to DP_2 updates
            ' a param named DATA_PROVIDER with value DP_1, but leaves a param named TEXT with the
            ' same value unchanged.
            If iXmlElement.Name.ToUpper.Equals("BI:ITEM") AndAlso _
                lParameterNodeName.ToUpper.IndexOf("ITEM") <> -1 Then
              lParameterToItemTag.SetAttribute("value", newName)
            End If
            If lParameterNodeName.ToUpper.IndexOf("DATAPROVIDER") <> -1 OrElse
                lParameterNodeName.ToUpper.IndexOf("DATA_PROVIDER") <> -1 Then
              If iXmlElement.Name.ToUpper.Equals("BI:DATA_PROVIDER") Then
                lParameterToItemTag.SetAttribute("value", newName)
              End If
            End If
          End If
        End If
      Next

      Return True
    End If
  End Function


  Public Sub ChangeDataProvider(ByVal eDPNode As System.Xml.XmlElement, ByVal iNewTechName As String, ByVal iOldTechName As String)
    ' Only announces the rename; the XML is not changed here.
    RaiseEvent DataproviderRenamed(eDPNode, iNewTechName, iOldTechName)
  End Sub

  Public Event ItemTagUpdated(ByVal iWebItemTag As Xml.XmlElement)
  Public Event NewItemTag(ByVal iWebTemplate As WebTemplate, ByVal iItemTag As Xml.XmlElement)
  Public Event ItemTagChildrenChanged(ByVal iWebTemplate As WebTemplate, ByVal iParentItemTag As Xml.XmlElement)

  'Remove Item is not meant to remove the items itselves but their representation in the Template.
  Public Sub RemoveItemTag(ByVal iMItemTag As Xml.XmlElement)
    ' Select Case True takes the first matching predicate, so data provider checks come before
    ' item checks. With a representation, a False result from removeMItem cancels the removal and
    ' no event is raised. The name is read before removal so the event can carry it.
    Select Case True
      Case WADsBIXDoc.isDPNode(iMItemTag, False)

        Dim lDPName As String = iMItemTag.GetAttribute(cNAMEID)
        If Not Me.WebTemplateRepresentation Is Nothing Then
          If Not WebTemplateRepresentation.removeMItem(iMItemTag) Then
            Exit Sub
          End If
        Else
          Log.Debug.Assert(Me.CurrentBIXML Is iMItemTag.OwnerDocument, "No information provided")
          If Not iMItemTag.ParentNode Is Nothing Then
            iMItemTag.ParentNode.RemoveChild(iMItemTag)
          End If
        End If
        RaiseEvent DataproviderRemoved(Me, lDPName)
      Case WADsBIXDoc.isItemNode(iMItemTag, False)

        Dim itemName As String = iMItemTag.GetAttribute(cNAMEID)
        If Not Me.WebTemplateRepresentation Is Nothing Then
          If Not WebTemplateRepresentation.removeMItem(iMItemTag) Then
            Exit Sub
          End If
        Else
          Log.Debug.Assert(Me.CurrentBIXML Is iMItemTag.OwnerDocument, "No information provided")
          If Not iMItemTag.ParentNode Is Nothing Then
            iMItemTag.ParentNode.RemoveChild(iMItemTag)
          End If
        End If
        RaiseEvent ItemRemoved(Me, itemName)
      Case Else
        Log.Debug.Fail("No Item or DP MItem Tag", iMItemTag.OuterXml)
    End Select
  End Sub

  ''' <summary>
  ''' Only use to search the node. Does not check for removing
  ''' </summary>
  Public Function GetItemTag(ByVal iItemName As String) As Xml.XmlElement
    ' Without a representation, TEMPLATE_PARAMETERS is found by its type attribute and other items
    ' by name in CurrentBestXML. A representation is asked by name in both cases.
    If iItemName = "TEMPLATE_PARAMETERS" Then
      If Not Me.WebTemplateRepresentation Is Nothing Then
        Return Me.WebTemplateRepresentation.GetItem(iItemName)
      Else
        Return CType(Me.CurrentBestXML.SelectSingleNode("//bi:item[@type='TEMPLATE_PARAMETERS']", BINamespaceManager.xmlnsmgr), Xml.XmlElement)
      End If
    Else
      'use the direct approach
      If Not Me.WebTemplateRepresentation Is Nothing Then
        Return Me.WebTemplateRepresentation.GetItem(iItemName)
      Else
        Return CType(Me.CurrentBestXML.SelectSingleNode("//bi:item[@name='" & iItemName & "']", BINamespaceManager.xmlnsmgr), Xml.XmlElement)
      End If
    End If
  End Function

  Public Function GetTemplateParametersCreating() As Xml.XmlElement
    ' Returns the existing parameters tag, or creates an empty one named and typed
    ' TEMPLATE_PARAMETERS. It is inserted through InjectMDItem, which returns the inserted copy.
    Dim doc As Xml.XmlDocument = Me.CurrentBIXML
    Log.Debug.Assert(Not doc Is Nothing, "No information provided")
    Dim node As Xml.XmlElement = Nothing
    If Not doc Is Nothing Then
      node = CType(doc.SelectSingleNode("//bi:item[@type='TEMPLATE_PARAMETERS']", BINamespaceManager.xmlnsmgr), Xml.XmlElement)
    End If
    If node Is Nothing Then

      Dim lTemplateParametersDoc As New BExXMLServices.BExXMLDoc
      lTemplateParametersDoc.LoadXml("<bi:item name='TEMPLATE_PARAMETERS' type='TEMPLATE_PARAMETERS' xmlns:bi='http://xml.sap.com/2005/01/bi/wad/bisp' />")

      node = Me.InjectMDItem(lTemplateParametersDoc.DocumentElement)
    End If
    Return node
  End Function
  Private Sub SetTemplateProperties(ByVal iLibItem As Xml.XmlElement)
    ' The ItemTagUpdated event fires even when the template has no parameters tag, in which case
    ' its argument is Nothing.
    If Not (iLibItem Is Nothing) Then

      If Not PropertyTagNode Is Nothing Then
        WADsBIXDoc.CopyBIParam(PropertyTagNode, iLibItem)
      End If

      RaiseEvent ItemTagUpdated(PropertyTagNode)
    End If
  End Sub


  Public Sub RaiseEventItemTagUpdated(ByVal IWebItemTag As System.Xml.XmlElement) Implements IWebTemplate.RaiseEventItemTagUpdated
    RaiseEvent ItemTagUpdated(IWebItemTag)
  End Sub

#End Region
#Region "Changing Template Name and Text"
  ''' <summary>
  ''' The TechName setter already runs rename processing when the old name was non-empty.
  ''' TemplateTechNameAltered then updates the controller's registrations, and a final
  ''' ProcessTemplateRenaming call with the new name on both sides runs in every case.
  ''' </summary>
  Public Sub UpdateTemplateTextAndName(ByVal iTechName As String, Optional ByVal iText As String = "") Implements wadconst.IWebTemplate.UpdateTemplateTextAndName
    If iText <> Me.TxtLG Then
      Me.TxtLG = iText
    End If
    If iTechName <> Me.TechName Then
      Dim lOldTechName As String = Me.TechName
      Me.TechName = iTechName

      ' This function will make the controller take care for all the registered templates.
      WebTemplateFactory.TemplateTechNameAltered(Me, lOldTechName, iTechName)
    End If
    WebTemplateFactory.ProcessTemplateRenaming(Me, iTechName, iTechName)
  End Sub


#End Region

#Region "Handling TCI Errors"
  'When we initialize templates (Create, Open, loadfrom R3) then we load TCI Errors.
  'These errors need to be kept. Even if the template contains errors, we keep the Errors and
  '   we update them, when we update TCI.

  Private mParseErrorURLFN As String = ""
  Public Property LastErrorURLFN() As String Implements wadconst.IWebTemplate.LastErrorURLFN
    Get
      Return mParseErrorURLFN
    End Get
    Set(ByVal Value As String)
      mParseErrorURLFN = Value
    End Set
  End Property

  Friend ReadOnly Property ParseErrorsXML() As BExXMLServices.BExXMLDoc
    Get
      Return mParseErrors
    End Get
  End Property

  Private mParseErrors As BExXMLServices.BExXMLDoc
  Public Sub SetErrors(ByVal ixdoErrors As BExXMLServices.BExXMLDoc) Implements wadconst.IWebTemplate.SetErrors
    mParseErrors = ixdoErrors
  End Sub
  ''' <summary>
  ''' Parse notes count as no error when Nothing, empty, or just an empty BIHTMLPARSENOTES element,
  ''' in any case and after trimming. False is returned only if, in addition, a validation document
  ''' exists with no children under TEMPLATEERRORS/SAPBICHECK.
  ''' </summary>
  Public Function HasErrors() As Boolean Implements wadconst.IWebTemplate.HasErrors
    If Me.mParseErrors Is Nothing OrElse mParseErrors.OuterXml = String.Empty OrElse (Me.mParseErrors.OuterXml.Trim.ToUpper.Equals("<BIHTMLPARSENOTES />")) Then
      If Not Me.mValidationErrors Is Nothing AndAlso Me.mValidationErrors.SelectNodes("//bi:TEMPLATEERRORS/BE:SAPBICHECK/*", BINamespaceManager.xmlnsmgr).Count = 0 Then
        Return False
      Else
        Return True
      End If
    Else
      Return True
    End If
  End Function

  'Also Validation Errors must be kept.


  Public Sub ForceErrorsUpdate() Implements wadconst.IWebTemplate.ForceErrorsUpdate
    ' Delegates to WebTemplateFactory, which isStoredXmlHasChanged also calls before comparing.
    WebTemplateFactory.ForceErrorsUpdate(Me)
  End Sub

  Friend ReadOnly Property ValidationErrorsXML() As BExXMLServices.BExXMLDoc
    Get
      Return mValidationErrors
    End Get
  End Property
  Private mValidationErrors As BExXMLServices.BExXMLDoc
  ''' <summary>
  ''' Sets the validation errors that are expressed as to_be_errors.
  ''' </summary>
  Public Sub SetValidationErrors(ByVal ixPrexecErrors As BExXMLServices.BExXMLDoc) Implements wadconst.IWebTemplate.SetValidationErrors
    ' The transformed result is stored, not the passed document, and Nothing clears the validation
    ' errors.
    If ixPrexecErrors Is Nothing Then
      mValidationErrors = Nothing
    Else
      ixPrexecErrors.AssureCached()
      mValidationErrors = ixPrexecErrors.TransformByRule(wadconst.rules.Template2Errors.RSWAD_PREXEC_TOBEERROR, Nothing)
    End If
  End Sub
  Friend ReadOnly Property GetValidationErrorsURN() As String
    Get
      ' Empty string when there are no validation errors. Otherwise the document is cached first
      ' so that it has a URN.
      If mValidationErrors IsNot Nothing Then
        mValidationErrors.AssureCached()
        Return mValidationErrors.URN
      Else
        Return String.Empty
      End If
    End Get
  End Property
#End Region

#Region "XML Loading"
  Public Shared Sub LoadXMLForcingNamespaces(ByVal r As BExXMLServices.BExXMLDoc, ByRef aParsedString As String, ByVal iNamespaces As Hashtable)
    ' Nothing selects the shared namespace table. The input string also serves as the sample from
    ' which namespaces are taken, and the ByRef string receives any patched text.
    If iNamespaces Is Nothing Then
      iNamespaces = msNamespaceHash
    End If
    LoadXMLForcingNamespaces(r, aParsedString, aParsedString, iNamespaces, 0)
  End Sub
  Friend Sub LoadXMLForcingNS(ByVal r As BExXMLServices.BExXMLDoc, ByRef aParsedString As String)
    ' Uses this template's own namespace table instead of the shared one.
    LoadXMLForcingNamespaces(r, aParsedString, aParsedString, NamespaceHash, 0)
  End Sub
  Private Shared Sub LoadXMLForcingNamespaces(ByVal r As BExXMLServices.BExXMLDoc, ByRef aParsedString As String, _
                              ByVal iSample As String, _
                              ByVal iNamespaces As Hashtable, _
                              Optional ByVal idepth As Integer = 0)
    Try
      r.LoadXml(aParsedString)
    Catch ex As Xml.XmlException
      ' an undeclared namespace prefix is declared on the root element and the load is retried.
      Dim lMatch As System.Text.RegularExpressions.Match = _
        System.Text.RegularExpressions.Regex.Match(ex.Message, "'([^']+)' is an undeclared")
      ' The prefix is parsed from the parser's message text. At most 10 prefixes are added, from
      ' depth 0 to 9, before the exception is rethrown. Only the first level passes the original
      ' sample for namespace extraction; retries pass "".
      If lMatch.Success AndAlso idepth < 10 Then
        WADsBIXDoc.SupersedeExtractedNamespaces(iNamespaces, iSample)

        Dim lToBeCreatedNSSHORTCUT As String = lMatch.Groups(1).Value
        Dim lToBeCreatedNS As String
        If iNamespaces.ContainsKey(lToBeCreatedNSSHORTCUT) Then
          lToBeCreatedNS = CType(iNamespaces.Item(lToBeCreatedNSSHORTCUT), String)

        Else
          ' A prefix with no known URI is bound to the BI namespace.
          lToBeCreatedNS = BINamespaceManager.biuri
        End If
        Log.Push("Replacing unknown Namespace " & lToBeCreatedNSSHORTCUT & " with " & lToBeCreatedNS)
        ' Example: a document starting with <bi:x> whose error names prefix h becomes <bi:x
        ' xmlns:h="..." >, with the URI taken from the namespace table.
        Dim lnewParsedString As String = System.Text.RegularExpressions.Regex.Replace(aParsedString, "^\s*(<[^?][^>]+)>", "$1 xmlns:" & lToBeCreatedNSSHORTCUT & "=""" & lToBeCreatedNS & """ >")
        ' the document may start with an xml head followed by the root element.
        lnewParsedString = System.Text.RegularExpressions.Regex.Replace(lnewParsedString, "^\s*(<\?[^>]+\?>\s*<[^?][^>]+)>", "$1 xmlns:" & lToBeCreatedNSSHORTCUT & "=""" & lToBeCreatedNS & """ >")
        ' If neither pattern changed the text, the declaration could not be placed and the
        ' original exception is rethrown.
        If lnewParsedString = aParsedString Then
          Log.Push("Replacement failed! " & aParsedString)
          Throw ex
        End If

        aParsedString = lnewParsedString
        LoadXMLForcingNamespaces(r, aParsedString, "", iNamespaces, idepth + 1)
      Else
        Throw ex
      End If
    End Try
  End Sub
#End Region
#Region "Namespace handling caches. Static unloading and serialization handling."
#Region "Namespace Cache"
  ''' <summary>
  ''' Shared default namespace table for the public loader. NamespaceHash below is the per-template
  ''' table used by LoadXMLForcingNS.
  ''' </summary>
  Private Shared msNamespaceHash As New Hashtable
  Public NamespaceHash As New Hashtable

  Private Sub CreateLibItemTagForLibItem(ByVal iWebLibItem As Xml.XmlElement) Implements IWebTemplate.CreateLibItemTagForLibItem
  End Sub

  ''' <summary>
  ''' An empty version removes the patternversion attribute. toolversion is set from the entry
  ''' assembly's file version on every call. Accepted XML must be loaded.
  ''' </summary>
  Public Sub SetPattern_and_Tool_Version(ByVal iPatternVersion As String)
    If iPatternVersion <> String.Empty Then
      XML.DocumentElement.SetAttribute("patternversion", iPatternVersion)
    ElseIf XML.DocumentElement.HasAttribute("patternversion") Then
      XML.DocumentElement.RemoveAttribute("patternversion")
    End If
    XML.DocumentElement.SetAttribute("toolversion", BExFileServices.GetEntryAssemblyFileVersion())
  End Sub

  Private mCWFN As String = ""
  Property CWFileName() As String
    Get
      Return mCWFN
    End Get
    Set(ByVal Value As String)
      mCWFN = Value
    End Set
  End Property

  ''' <summary>
  ''' For complete web report and initial pattern templates only bi:pattern is read. Other types
  ''' fall back to bi:initialpattern. The result is "" when neither exists, and accepted XML must be
  ''' loaded.
  ''' </summary>
  Public ReadOnly Property CWTypeName() As String
    Get
      If Me.TemplateType = wadconst.IWebTemplate.EnumTemplateType.CompleteWebReport_Template Then
        Dim lNode As Xml.XmlNode = Me.XML.SelectSingleNode("//bi:pattern", wadconst.BINamespaceManager.xmlnsmgr)
        If lNode Is Nothing Then
          Return String.Empty
        Else
          Return CType(lNode, Xml.XmlElement).GetAttribute("type")
        End If
      ElseIf Me.TemplateType = wadconst.IWebTemplate.EnumTemplateType.InitialPattern_Template Then
        Dim lNode As Xml.XmlNode = Me.XML.SelectSingleNode("//bi:pattern", wadconst.BINamespaceManager.xmlnsmgr)
        If lNode Is Nothing Then
          Return String.Empty
        Else
          Return CType(lNode, Xml.XmlElement).GetAttribute("type")
        End If
      Else
        Dim lNode As Xml.XmlNode = Me.XML.SelectSingleNode("//bi:pattern", wadconst.BINamespaceManager.xmlnsmgr)
        If Not lNode Is Nothing Then
          Return CType(lNode, Xml.XmlElement).GetAttribute("type")
        Else
          lNode = Me.XML.SelectSingleNode("//bi:initialpattern", wadconst.BINamespaceManager.xmlnsmgr)
          If lNode Is Nothing Then
            Return String.Empty
          Else
            Return CType(lNode, Xml.XmlElement).GetAttribute("type")
          End If
        End If
      End If
    End Get
  End Property

#End Region

#End Region

  Public Event DataproviderAdded(ByVal eSender As Object, ByVal eDPNode As Xml.XmlElement)
  Public Event DataproviderRemoved(ByVal eSender As Object, ByVal iTechName As String)
  Public Event ItemAdded(ByVal eSender As Object, ByVal eDPNode As Xml.XmlElement)
  Public Event DataproviderRenamed(ByVal eDPNode As System.Xml.XmlElement, ByVal iNewTechName As String, ByVal iOldTechName As String)
  Public Event ItemRenamed(ByVal eDPNode As System.Xml.XmlElement, ByVal iNewTechName As String, ByVal iOldTechName As String)

  ''' <summary>
  ''' Attribute name used for every item, data provider and param name lookup in this class.
  ''' </summary>
  Private Const cNAMEID As String = "name"

#Region "implementierung IWebtemplateControllerCalls"
  ' Method which renames a dataprovider (called by the controller)
  Private Sub IWebTemplateControllerCalls_RenameDataprovider(ByVal iMItemNode As System.Xml.XmlElement, ByVal iNewTechName As String, _
                                                          ByVal iOldTechName As String, ByVal iAlignReferences As Boolean) Implements IWebTemplateControllerCalls.RenameDataprovider

    ' The attribute is written only when it differs. MassUpdateInProgress is raised around the
    ' write and then set back to its previous value, so an enclosing mass update stays active.
    If iMItemNode.GetAttribute(cNAMEID) <> iNewTechName Then

      Dim objXDoc As BExXMLServices.BExXMLDoc
      Dim blnMUIP As Boolean
      If TypeOf (iMItemNode.OwnerDocument) Is BExXMLServices.BExXMLDoc Then
        objXDoc = CType((iMItemNode.OwnerDocument), BExXMLServices.BExXMLDoc)
        blnMUIP = objXDoc.MassUpdateInProgress
        objXDoc.MassUpdateInProgress = True
      End If
      iMItemNode.SetAttribute(cNAMEID, iNewTechName)
      If TypeOf (iMItemNode.OwnerDocument) Is BExXMLServices.BExXMLDoc Then
        objXDoc = CType((iMItemNode.OwnerDocument), BExXMLServices.BExXMLDoc)
        objXDoc.MassUpdateInProgress = blnMUIP
      End If
    End If

    ' References are rewritten only for params whose F4 type is "DP". The rename event is raised
    ' whether or not anything changed.
    If iAlignReferences Then
      Me.alignReferences(iMItemNode.OwnerDocument, iOldTechName, iNewTechName, "DP")
    End If

    RaiseEvent DataproviderRenamed(iMItemNode, iNewTechName, iOldTechName)

  End Sub

  Private Sub alignReferences(ByVal iDoc As Xml.XmlDocument, ByVal iOldTechName As String, ByVal iNewTechname As String, _
                              ByVal iReferenceType As String)

    ' Empty old names and names containing '?' are not aligned. The old name sits in single quotes
    ' in the XPath.
    If iOldTechName <> String.Empty AndAlso iOldTechName.IndexOf("?"c) <= -1 Then

      Dim lReferringItems As New ArrayList
      Dim lParaList As Xml.XmlNodeList = iDoc.SelectNodes("//bi:param[@value='" & iOldTechName & "']", wadconst.BINamespaceManager.xmlnsmgr)
      For Each lParam As Xml.XmlElement In lParaList
        ' Example: renaming DP_1 to DP_2 rewrites a param with value DP_1 and F4 type DP, and its
        ' enclosing BI element is collected so the representation can refresh it.
        If lParam.HasAttribute(cNAMEID) AndAlso WADcMDParam.getMDParam(lParam).F4TYPE.ToString = iReferenceType Then
          lParam.SetAttribute("value", iNewTechname)
          lReferringItems.Add(WADsBIXDoc.GetBIContextElement(lParam, False))
        End If
      Next
      If Not Me.WebTemplateRepresentation Is Nothing Then
        For Each lItem As Xml.XmlElement In lReferringItems
          If Not lItem Is Nothing Then
            ' Touching each referring item pushes its updated tag into the representation.
            Me.TouchItemTagNode(lItem.GetAttribute(cNAMEID))
          End If
        Next
      End If


    End If
  End Sub

  Private Sub IWebTemplateControllerCalls_AnnounceNewDataprovider(ByVal iDPNode As System.Xml.XmlElement) Implements IWebTemplateControllerCalls.AnnounceNewDataprovider
    RaiseEvent DataproviderAdded(Me, iDPNode)
  End Sub

  Private Sub IWebTemplateControllerCalls_RenameItem(ByVal iMItemNode As System.Xml.XmlElement, ByVal iNewTechName As String, ByVal iOldTechName As String, ByVal iAlignReferences As Boolean) Implements IWebTemplateControllerCalls.RenameItem

    ' The representation is renamed before the XML attribute, then params with F4 type "IN" are
    ' aligned.
    If Not Me.WebTemplateRepresentation Is Nothing Then
      Me.WebTemplateRepresentation.renameItem(iMItemNode, iNewTechName, iOldTechName)
    End If

    If iMItemNode.GetAttribute(cNAMEID) <> iNewTechName Then

      Dim objXDoc As BExXMLServices.BExXMLDoc
      Dim blnMUIP As Boolean
      If TypeOf (iMItemNode.OwnerDocument) Is BExXMLServices.BExXMLDoc Then
        objXDoc = CType((iMItemNode.OwnerDocument), BExXMLServices.BExXMLDoc)
        blnMUIP = objXDoc.MassUpdateInProgress
        objXDoc.MassUpdateInProgress = True
      End If
      iMItemNode.SetAttribute(cNAMEID, iNewTechName)
      If TypeOf (iMItemNode.OwnerDocument) Is BExXMLServices.BExXMLDoc Then
        objXDoc = CType((iMItemNode.OwnerDocument), BExXMLServices.BExXMLDoc)
        objXDoc.MassUpdateInProgress = blnMUIP
      End If
    End If

    If iAlignReferences Then
      Me.alignReferences(iMItemNode.OwnerDocument, iOldTechName, iNewTechName, "IN")
    End If

    RaiseEvent ItemRenamed(iMItemNode, iNewTechName, iOldTechName)

  End Sub

  Friend Sub AnnounceItem(ByVal iDPNode As System.Xml.XmlElement)
    RaiseEvent ItemAdded(Me, iDPNode)
  End Sub

  Private Sub IWebTemplateControllerCalls_AnnounceNewItem(ByVal iDPNode As System.Xml.XmlElement) Implements IWebTemplateControllerCalls.AnnounceNewItem
    Me.AnnounceItem(iDPNode)
  End Sub

#End Region
#Region "Handling TE Initial Creation and Copy"
  ' Method which "copies" the content (xml and texts)
  Public Sub CopyContentFromTemplate(ByVal iTemplate As WebTemplate)

    ' Copies from the source's CurrentBIXML, so an attached representation's XML wins. The copy
    ' goes through SetXMLFromStringDirect, which sets this template's state to valid.
    Me.SetXMLFromStringDirect(iTemplate.CurrentBIXML.ToString)

    If Not iTemplate.TemplateHeadTxts Is Nothing Then
      TemplateHeadTxts = iTemplate.TemplateHeadTxts.Copy
    End If
    If Not iTemplate.TemplateTexts Is Nothing Then
      ' Source rows are imported into a fresh local-text table, so the two templates do not share
      ' rows. When the source has no texts, this template keeps its own.
      Dim lLocalTexts As New wadconst.WADTmplLocalTexts
      Me.TemplateTexts = lLocalTexts.LOCALTEXT

      For Each lRow As DataRow In iTemplate.TemplateTexts.Rows
        Me.TemplateTexts.ImportRow(lRow)
      Next
    End If

  End Sub
#End Region

#Region "Events raised trough this Class - Template Representation is Set"
  Public Event ItemRemoved(ByVal eSender As Object, ByVal iTechName As String)
#End Region


  ''' <summary>
  ''' Removal events from the representation are re-raised with this template as sender, so
  ''' listeners subscribe only to the template.
  ''' </summary>
  Private Sub mAltRepr_DataprovidersRemoved() Handles mAltRepr.DataprovidersRemoved
    RaiseEvent DataprovidersRemoved(Me)
  End Sub

  Private Sub mAltRepr_DataproviderRemoved(ByVal iTechname As String) Handles mAltRepr.DataproviderRemoved
    RaiseEvent DataproviderRemoved(Me, iTechname)
  End Sub

  Private Sub mAltRepr_ItemsRemoved() Handles mAltRepr.ItemsRemoved
    RaiseEvent ItemsRemoved(Me)
  End Sub

  Private Sub mAltRepr_ItemRemoved(ByVal iTechName As String) Handles mAltRepr.ItemRemoved
    RaiseEvent ItemRemoved(Me, iTechName)
  End Sub

  Public Event ItemsRemoved(ByVal iSender As Object)
  Public Event DataprovidersRemoved(ByVal iSender As Object)

#Region "Handle Target Schema Elements Uniqueness"
  ''' <summary>
  ''' IsUniqueName checks the uniqueness of a proposed name
  ''' against the current template XML.
  ''' </summary>
  Public Function IsUniqueName(ByVal iNameType As WADsBIXDoc.EnumNameType, _
                                ByVal iNameProposal As String, _
                      Optional ByVal iCurrentNode As Xml.XmlElement = Nothing) As Boolean
    ' Checks against CurrentBIXML, so an attached representation's XML is used. iCurrentNode is
    ' passed through as given.
    Return WADServices.WADsBIXDoc.IsUniqueName(CurrentBIXML, iNameType, iNameProposal, iCurrentNode)
  End Function
#End Region

End Class
