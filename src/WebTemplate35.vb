' Holds the in-memory state of a web template: its technical name and long text, the editor view,
' flags for newness and modification, the document text, chart blobs and namespace tables. New
' instances come from CreateNewTemplate, which fills in a default name and text when no name is
' given. The text stored by SetDocumentText is what ValidDocumentText returns and what WriteToFile
' and WriteToFileFN write out. XML loading goes through LoadXMLForcingNamespaces, which parses
' repeatedly and adds an xmlns declaration to the root tag for each undeclared prefix the parser
' reports.
Imports System
Imports System.Text.RegularExpressions
Imports com.sap.bi.et.common
Imports com.sap.bi.et.wad.pageobjects.CSIs
Imports com.sap.bi.et.wad.snapshots
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.wad.wadconst
Imports ITemplateInternalState = com.sap.bi.et.wad.wadconst.IWebTemplate.ITemplateInternalState
Imports EnumTemplateType = com.sap.bi.et.wad.wadconst.IWebTemplate.EnumTemplateType
Imports System.Xml
Imports com.sap.bi.et.wad.WADServices
Imports System.Collections.Generic
Imports BExCATypes = com.sap.bi.et.BExComplexContent.BExCATypes
Imports System.CodeDom
Imports com.sap.bi.et.Communication.RZX2
Imports Microsoft.VisualBasic.CompilerServices
Imports com.sap.bi.et.wad.pageobjects.BIXMLElement
Imports com.sap.bi.et.common.BExXMLServices
Public Class WebTemplate35

    ''' <summary>
    ''' Starts at cNewTemplate (-5); only cTabLayout (0) makes isPropertyGridCapableView True.
    ''' </summary>
    Private mCurrentView As Integer = WADViewState.cNewTemplate
    ''' <summary>
    ''' The two negative constants mark template states rather than tabs, while 0 and 1 name the
    ''' layout and XHTML tabs.
    ''' </summary>
    Public Class WADViewState
        Public Const cRestoredTemplate As Integer = -4
        Public Const cNewTemplate As Integer = -5
        Public Const cTabLayout As Integer = 0
        Public Const cTabXhtml As Integer = 1
    End Class


    Public Property CurrentView() As Integer
        Get
            Return mCurrentView
        End Get
        Set(ByVal value As Integer)
            mCurrentView = value
        End Set
    End Property

    ''' <summary>
    ''' True only for exactly cTabLayout; the XHTML tab and the new or restored states all give
    ''' False.
    ''' </summary>
    Public ReadOnly Property isPropertyGridCapableView() As Boolean
        Get
            Return (mCurrentView = WADViewState.cTabLayout)
        End Get
    End Property

    ''' <summary>
    ''' Set in the constructor; SetTemplateStateValidXML dereferences it, so setting it to Nothing
    ''' through the property makes that call throw.
    ''' </summary>
    Private mTemplateState As ITemplateInternalState
    Public Property TemplateState() As ITemplateInternalState
        Get
            Return mTemplateState
        End Get
        Set(ByVal value As ITemplateInternalState)
            mTemplateState = value
        End Set
    End Property
    Private mTemplateType As EnumTemplateType
    Public Property TemplateType() As EnumTemplateType
        Get
            Return mTemplateType
        End Get
        Set(ByVal value As EnumTemplateType)
            mTemplateType = value
        End Set
    End Property
    Private mSrcFile As Boolean
    Public Property SrcFile() As Boolean
        Get
            Return mSrcFile
        End Get
        Set(ByVal value As Boolean)
            mSrcFile = value
        End Set
    End Property
    Private mTEXTMODE As Boolean = False
    Public Property TEXTMODE() As Boolean
        Get
            Return mTEXTMODE
        End Get
        Set(ByVal value As Boolean)
            mTEXTMODE = value
        End Set
    End Property
    Private mIs35Wiz As Boolean = False
    Public Property Is35Wiz() As Boolean
        Get
            Return mIs35Wiz
        End Get
        Set(ByVal value As Boolean)
            mIs35Wiz = value
        End Set
    End Property

    ''' <summary>
    ''' Marks the XML as valid and clears XMLAbout; the result is True on every call.
    ''' </summary>
    Public Function SetTemplateStateValidXML() As Boolean
        With mTemplateState
            .XMLValid = True
            .XMLAbout = False
        End With
        Return True
    End Function

    Private mBEKnown As Boolean = False
    Public Property BEKnown() As Boolean
        Get
            Return mBEKnown
        End Get
        Set(ByVal value As Boolean)
            mBEKnown = value
        End Set
    End Property
    Private mFragment As Boolean
    Public Property Fragment() As Boolean
        Get
            Return mFragment
        End Get
        Set(ByVal value As Boolean)
            mFragment = value
        End Set
    End Property

    'REORG_XTEMP_DEPdue Dependencies to Texts in reorg_properties
    Private oTechName As String = Nothing
    ''' <summary>
    ''' TechnameIsNew compares names against this prefix, and the default name "NewTemplate_1" from
    ''' DefaultTextAndTechName matches it.
    ''' </summary>
    Public Const cNEWTEMPLATETECHNAMEPREFIX As String = "NewTemplate"
    Public Property TechName() As String
        Get
            Return oTechName
        End Get
        Set(ByVal value As String)
            oTechName = value
        End Set
    End Property

    'REORG_XTEMP_DEP, was used to check if templatename changed
    Public Function TechnameIsNew() As Boolean
        Return TechnameIsNew(oTechName)
    End Function
    ''' <summary>
    ''' In VB, Nothing compares equal to String.Empty, so both Nothing and "" return True;
    ''' "NewTemplate_1" gives True and "SALES_01" gives False, and the prefix check is
    ''' case-sensitive.
    ''' </summary>
    Public Function TechnameIsNew(ByVal iStr As String) As Boolean
        If iStr = String.Empty Then Return True
        Return iStr.StartsWith(cNEWTEMPLATETECHNAMEPREFIX)
    End Function

    Public ReadOnly Property IsFSTechName() As Boolean
        Get
            ' True when the name contains BExFileServices.cDirSep; IndexOf on a Nothing name
            ' throws, so TechName must be set before this is read.
            Return Not oTechName.IndexOf(BExFileServices.cDirSep) = -1
        End Get
    End Property

    Protected oTxtLG As String
    Public Property TxtLG() As String
        Get
            Return oTxtLG
        End Get
        Set(ByVal value As String)
            oTxtLG = value
        End Set
    End Property
    ''' <summary>
    ''' With TxtLG "Sales" and TechName "SALES_01" the result is "Sales [SALES_01]"; an empty
    ''' TechName leaves just "Sales", and an empty TxtLG returns TechName alone.
    ''' </summary>
    Public Function TechText() As String
        If Not TxtLG = String.Empty Then
            Dim lRc As String = TxtLG
            If TechName <> String.Empty Then lRc &= " [" & TechName & "]"
            Return lRc
        End If
        Return TechName
    End Function

#Region "WebTemplate Document and wadapsvc methods"
    ''' <summary>
    ''' Writes whatever SetDocumentText last stored; the True result says nothing about success, so
    ''' failures can only show up as exceptions.
    ''' </summary>
    Public Function WriteToFile(ByVal fn As String) As Boolean
        BExFileServices.StringToFile(fn, ValidDocumentText)
        Return True
    End Function


    Public Function WriteToFileFN(ByVal ifnFull As String) As Boolean
        BExFileServices.StringToFileFN(ifnFull, ValidDocumentText)
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Being Friend, code outside the assembly has to obtain instances through CreateNewTemplate.
    ''' </summary>
    Friend Sub New()
        Initialize()
        mTemplateState = New WebTemplate.CTemplateInternalState
    End Sub

    Private Sub Initialize()
        TxtLG = ""
        IsNew = False
        IsModified = False
        ' Evaluated once at construction, so a later change of BExTrace.APPPrefix does not update
        ' Is35Wiz.
        Is35Wiz = BExTrace.APPPrefix = "TWIZ"
    End Sub

    Protected oIsNew As Boolean
    Public Property IsNew() As Boolean
        Get
            Return oIsNew
        End Get
        Set(ByVal Value As Boolean)
            oIsNew = Value
        End Set
    End Property

    Protected oIsModified As Boolean
    Public Property IsModified() As Boolean
        Get
            Return oIsModified
        End Get
        Set(ByVal Value As Boolean)
            oIsModified = Value
        End Set
    End Property

    Protected oIsEdited As Boolean
    Public Property IsEdited() As Boolean
        Get
            IsEdited = oIsEdited
        End Get
        Set(ByVal Value As Boolean)
            oIsEdited = Value
        End Set
    End Property

    Protected oIsItemLib As Boolean
    Public Property IsItemLib() As Boolean
        Get
            Return oIsItemLib
        End Get
        Set(ByVal Value As Boolean)
            oIsItemLib = Value
        End Set
    End Property

    Protected oIsWithFrameSet As Boolean
    Public Property IsWithFrameSet() As Boolean
        Get
            IsWithFrameSet = oIsWithFrameSet
        End Get
        Set(ByVal Value As Boolean)
            oIsWithFrameSet = Value
        End Set
    End Property

    Protected oForValidation As Boolean
    Public Property ForValidation() As Boolean
        Get
            Return oForValidation
        End Get
        Set(ByVal Value As Boolean)
            oForValidation = Value
        End Set
    End Property

    Protected oDocumentText As String
    ''' <summary>
    ''' Stored as given; ValidDocumentText returns it unchanged.
    ''' </summary>
    Public Sub SetDocumentText(ByVal iStr As String)
        oDocumentText = iStr
    End Sub

    'REORG_XTEMP_DEP
    'Move from WebTemplate
    Public ReadOnly Property ValidDocumentText() As String
        Get
            Return oDocumentText
        End Get
    End Property

    ''' <summary>
    ''' Maps a chart name to its ChartBlobInfo3x.
    ''' </summary>
    Private mChartBlobs As New Hashtable
    Private Sub CreateBlobFromTables(ByVal itBlobInfo As Object, _
                               ByVal itBlobData As Object)
        ' Passes this template and Nothing as the first two arguments to the shared chart back-end
        ' routine.
        ChartBlobInfo3x.WADBackendServicesChart35.CreateBlobFromTables(Me, Nothing, itBlobInfo, itBlobData)
    End Sub

    Private Sub SetChartBlob(ByVal iName As String, _
                              ByVal iChartBlob As ChartBlobInfo3x)
        ' Removing first means a repeated name replaces the earlier blob, where Hashtable.Add
        ' alone would throw on the duplicate key.
        If mChartBlobs.ContainsKey(iName) Then mChartBlobs.Remove(iName)
        mChartBlobs.Add(iName, iChartBlob)
    End Sub


    ''' <summary>
    ''' XML counterpart of the name-keyed overload: it drops any existing CHARTINFO bi:iip child and
    ''' then adds a fresh one carrying the length and encoded data.
    ''' </summary>
    Private Shared Sub SetChartBlob(ByVal iNode As XmlElement, _
                              ByVal iChartBlob As ChartBlobInfo3x)
        Dim lNewCHI As XmlElement
        Try
            ' When there is no CHARTINFO child, SelectSingleNode yields Nothing and RemoveChild
            ' throws; the empty Catch absorbs this so the new element is still added.
            iNode.RemoveChild(iNode.SelectSingleNode("bi:iip[@name='CHARTINFO']", BINamespaceManager.xmlnsmgr))
        Catch ex As Exception

        End Try
        lNewCHI = iNode.OwnerDocument.CreateElement("bi", "iip", BINamespaceManager.biuri)
        ' A Nothing reference child makes InsertAfter put the new element first among iNode's
        ' children.
        iNode.InsertAfter(lNewCHI, Nothing)
        lNewCHI.SetAttribute("name", "CHARTINFO")
        lNewCHI.SetAttribute("datalen", iChartBlob.ByteLen.ToString)
        ' A zero length writes an empty data attribute instead of encoding the blob.
        If iChartBlob.ByteLen > 0 Then
            lNewCHI.SetAttribute("data", EscapingServices.EncStringUTF7(iChartBlob.Data))
        Else
            lNewCHI.SetAttribute("data", "")
        End If

    End Sub

    'REORG_XTEMP_DEP
    'from WebTemplate
    Public Sub UpdateTemplateTextAndName(ByVal iTechName As String, Optional ByVal iText As String = "")
        ' Because iText defaults to "", calling with only a technical name clears a non-empty
        ' TxtLG.
        If iText <> TxtLG Then
            TxtLG = iText
        End If
        If iTechName <> TechName Then
            TechName = iTechName
        End If
    End Sub

    Public Shared Sub LoadXMLForcingNamespaces(ByVal r As BExXMLDoc, ByRef aParsedString As String, ByVal iNamespaces As Hashtable)
        ' With no table supplied, the shared msNamespaceHash is used; the text being parsed also
        ' serves as the sample.
        If iNamespaces Is Nothing Then iNamespaces = msNamespaceHash
        LoadXMLForcingNamespaces(r, aParsedString, aParsedString, iNamespaces)

    End Sub

    Friend Sub LoadXMLForcingNS(ByVal r As BExXMLDoc, ByRef aParsedString As String)
        ' Uses this instance's NamespaceHash instead of the shared table.
        LoadXMLForcingNamespaces(r, aParsedString, aParsedString, NamespaceHash)
    End Sub

    ''' <summary>
    ''' Retries r.LoadXml up to 10 more times, each time declaring the prefix named by the
    ''' XmlException on the root tag. Only a message matching the "is an undeclared"
    ''' pattern is handled; any other exception is rethrown unchanged. The patched text is
    ''' handed back through aParsedString.
    ''' </summary>
    Private Shared Sub LoadXMLForcingNamespaces(ByVal r As BExXMLDoc, ByRef aParsedString As String, ByVal iSample As String, ByVal iNamespaces As Hashtable, Optional ByVal idepth As Integer = 0)
        Dim lMsg As String
        Dim lMat As Match
        Try
            r.LoadXml(aParsedString)
        Catch ex As XmlException
            lMsg = ex.Message
            ' Takes the quoted prefix from the parser message, so "'bi' is an undeclared prefix"
            ' yields "bi".
            lMat = Regex.Match(lMsg, "'([^']+)' is an undeclared")
            If lMat.Success AndAlso idepth < 10 Then
                ' Only the first call passes the original text as the sample; recursive calls pass
                ' "".
                WADServices.WADsBIXDoc.SupersedeExtractedNamespaces(iNamespaces, iSample)
                Dim lPrefix As String = lMat.Groups(1).Value
                Dim lNamespaceURI As String
                ' Prefixes missing from the table fall back to BINamespaceManager.biuri.
                If iNamespaces.ContainsKey(lPrefix) Then
                    lNamespaceURI = CType(iNamespaces(lPrefix), String)
                Else : lNamespaceURI = BINamespaceManager.biuri
                End If
                Log.Push("Replacing unknown Namespace " & lPrefix & " with " & lNamespaceURI)
                ' The first pattern handles text that starts directly with an element, turning
                ' <bi:page a="1"> into <bi:page a="1" xmlns:bi="…" >. The second handles a leading
                ' <?…?> declaration. At most one of them can change the text, because the first
                ' cannot match a tag that starts with "<?".
                Dim lParsedString As String = Regex.Replace(aParsedString, "^\s*(<[^?][^>]+)>", "$1 xmlns:" & lPrefix & "=""" & lNamespaceURI & """ >")
                lParsedString = Regex.Replace(lParsedString, "^\s*(<\?[^>]+\?>\s*<[^?][^>]+)>", "$1 xmlns:" & lPrefix & "=""" & lNamespaceURI & """ >")
                ' Unchanged text means neither pattern found a root tag, so the original exception
                ' is rethrown and the method does not recurse without progress.
                If lParsedString = aParsedString Then
                    Log.Push("Replacement failed! " & aParsedString)
                    Throw ex
                End If
                aParsedString = lParsedString
                LoadXMLForcingNamespaces(r, aParsedString, "", iNamespaces, idepth + 1)

            Else
                Throw ex
            End If
        End Try
    End Sub

    Private mCWFN As String = ""

    Public Property CWFileName() As String
        Get
            Return mCWFN
        End Get
        Set(ByVal value As String)
            mCWFN = value
        End Set
    End Property

    ''' <summary>
    ''' With an empty iTechName, the name is "NewTemplate_1" and the text is the default unless
    ''' iText is non-empty. With a name given, iText is used as is, even when it is empty.
    ''' </summary>
    Private Shared Function MakeNewTemplate(ByVal iAsFragment As Boolean, _
                 Optional ByVal iTechName As String = "", _
                 Optional ByVal iText As String = "") As WebTemplate35

        Dim lRc As New WebTemplate35
        Dim lNM, lTxt As String
        ' Only IsItemLib reflects iAsFragment; the Fragment property is left at its default.
        lRc.IsItemLib = iAsFragment
        With lRc
            If iTechName = String.Empty Then
                DefaultTextAndTechName(lTxt, lNM)
                If Len(iText) > 0 Then lTxt = iText
            Else
                lNM = iTechName
                lTxt = iText
            End If
            .TxtLG = lTxt
            .TechName = lNM
            .IsNew = True
            .IsModified = False
        End With
        Return lRc

    End Function


    ''' <summary>
    ''' Every default template gets the same name, "NewTemplate_1", and its text ends with a
    ''' trailing space appended to the looked-up text.
    ''' </summary>
    Private Shared Function DefaultTextAndTechName(ByRef iText As String, ByRef iTechName As String) As Boolean

        iText = WADR3Text.R3Text("ID_WP_TMPL_DEFAULT_TEXT", "New Template") & " "

        iTechName = "NewTemplate_1"

    End Function

    Public Shared Function CreateNewTemplate(ByVal iAsFragment As Boolean,
        Optional ByVal iTechName As String = "",
        Optional ByVal iText As String = "") As WebTemplate35

        Return MakeNewTemplate(iAsFragment, iTechName, iText)

    End Function

    ''' <summary>
    ''' Clone copies both flags into a new instance, so changing the copy leaves the original
    ''' unaffected.
    ''' </summary>
    Public Class CTemplateInternalState
        Implements ITemplateInternalState

        Private mXMLAbout As Boolean
        Public Property XMLAbout() As Boolean Implements ITemplateInternalState.XMLAbout
            Get
                Return mXMLAbout
            End Get
            Set(ByVal Value As Boolean)
                mXMLAbout = Value
            End Set
        End Property

        Private mXMLValid As Boolean
        Public Property XMLValid() As Boolean Implements ITemplateInternalState.XMLValid
            Get
                Return mXMLValid
            End Get
            Set(ByVal Value As Boolean)
                mXMLValid = Value
            End Set
        End Property

        Public Function Clone() As ITemplateInternalState Implements ITemplateInternalState.Clone
            Dim lRc As New CTemplateInternalState
            With lRc
                .mXMLValid = mXMLValid
                .mXMLAbout = mXMLAbout
            End With
            Return lRc
        End Function

    End Class

    ''' <summary>
    ''' Per-instance table used by LoadXMLForcingNS; msNamespaceHash below is shared by all
    ''' instances and used by the public shared overload when it receives Nothing.
    ''' </summary>
    Public NamespaceHash As New Hashtable
    'REORG_XTEMP_DEP
    Private Shared msNamespaceHash As New Hashtable
End Class
