' WebLibItem wraps an XML element that describes a web item and exposes its name, text, type and
' state attributes as properties. Shared overloads read and write the same attributes on any
' element without a wrapper. One constructor binds to the caller's element directly. Another
' copies it into its own document through ImportNode, and a third edits the given element in
' place. Two local text tables, HeadTexts and ItemTexts, are filled either by CopyTexts from a
' template text table or by SetTextFromR3Table, and GetTextIntoR3Table writes the item texts back
' out. The instance IsNew and IsModified flags live only in memory and feed ToBeSaved, separate
' from the isnew and ismodified attributes.
Imports System.Xml
Imports BExSystem.BExGAll
Imports BExSystem.BExCA
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.RZX2
Imports com.sap.bi.et.annotations
Imports com.sap.bi.et.wad
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.wad.snapshots
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.BExXMLServices


Public Class WebLibItem

    ''' <summary>
    ''' Backing field of pNode. The attribute properties call GetAttribute on it, so TechName, Type
    ''' and Text throw a NullReferenceException while it is Nothing.
    ''' </summary>
    Protected opNode As XmlElement
    Protected oTechName As String
    Protected oText As String
    Protected oIsNew As Boolean
    ''' <summary>
    ''' oIsLocked and oRenderer are read back only when pNode is Nothing; otherwise the getters read
    ''' the element's attributes.
    ''' </summary>
    Protected oIsLocked As Boolean
    Protected oIsModified As Boolean
    Protected oRenderer As String
    Protected oChartBlob As IChartBlobInfo3x

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Usage: existing Webtemplate Item during InitObjects
    ''' </summary>
    ''' <param name="iXMLEl">backed to real Webitem -> Everything synchronized</param>
    ''' <remarks>!! No copying involved -> Use ImportNode to wrap iXMLEL into new XMLDOC </remarks>
    Public Sub New(ByVal iXMLEl As XmlElement)
        ' The element is shared, not copied, so every setter below changes the caller's document
        ' directly.
        pNode = iXMLEl
    End Sub
    ''' <summary>
    ''' Create new Web Item from given (Web Library) XML Element used as Template
    ''' </summary>
    ''' <param name="ipNode"></param>
    ''' <param name="iTechname"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal ipNode As XmlElement, ByVal iTechname As String, Optional ByVal iTemplateTexts As WADTmplLocalTexts.LOCALTEXTDataTable = Nothing) 'As from content
        ' CopyTexts reads ipNode itself, so it can run before pNode is assigned; with ipNode
        ' Nothing it returns at once and pNode stays Nothing.
        CopyTexts(ipNode, iTemplateTexts)
        pNode = ipNode 'no import necessary
        If Me.pNode Is Nothing Then
            Log.Debug.Fail("NIY, ")
        Else
            ' Name and webitem always get the same value here, and again in the copying
            ' constructor.
            Me.pNode.SetAttribute("name", iTechname)
            Me.pNode.SetAttribute("webitem", iTechname)
        End If
    End Sub
    ''' <summary>
    ''' Create new Web Item from a copy of the given (Web Library) XML Element
    ''' </summary>
    ''' <param name="iTechname"></param>
    ''' <param name="ipNode"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal iTechname As String, ByVal ipNode As XmlElement, Optional ByVal iTemplateTexts As WADTmplLocalTexts.LOCALTEXTDataTable = Nothing)
        CopyTexts(ipNode, iTemplateTexts)
        ' Unlike the constructor above, the item works on a private copy that is also marked
        ' islibitem="true", so the source library element is left unchanged.
        ImportNode(ipNode)
        If Me.pNode Is Nothing Then
            Log.Debug.Fail("NIY, ")
        Else
            Me.pNode.SetAttribute("name", iTechname)
            Me.pNode.SetAttribute("webitem", iTechname)
        End If
    End Sub
    ' [PERFORMANCE] Make the texts local instead of referring to the part
    Private Sub CopyTexts(ByVal ipNode As XmlElement, iTemplateTexts As WADTmplLocalTexts.LOCALTEXTDataTable)
        ' When either argument is Nothing, mItemTexts is not touched and stays as it was, which is
        ' Nothing in a new instance.
        If ipNode Is Nothing OrElse iTemplateTexts Is Nothing Then
            Exit Sub
        End If
        Try
            ' The leading ".//" selects bi:text elements at any depth below ipNode; the bi prefix
            ' is resolved through the shared namespace manager.
            Dim textsOfPart = ipNode.SelectNodes(".//bi:text", BINamespaceManager.xmlnsmgr)
            ' ItemTexts is replaced even when nothing matches, so a given template table always
            ' leaves an empty table rather than Nothing.
            mItemTexts = WADStatics.New_TMPLTEXTTABLE()
            For Each textNode As XmlNode In textsOfPart
                If Not textNode.Attributes.GetNamedItem("localkey") Is Nothing AndAlso Not textNode.Attributes.GetNamedItem("localkey").Value = String.Empty Then
                    ' Every row with a matching key is added, so one key with several languages
                    ' yields several rows. Example: localkey "K1" with rows (K1, EN, "Sales") and
                    ' (K1, DE, "Umsatz") adds two rows whose fourth column is "K1:Sales" and
                    ' "K1:Umsatz".
                    For Each row As WADTmplLocalTexts.LOCALTEXTRow In iTemplateTexts.Rows
                        If row.KEY = textNode.Attributes.GetNamedItem("localkey").Value Then
                            Dim key, value, lang As String
                            key = row.KEY
                            value = row._TEXT
                            lang = row.LANG
                            ' Arguments go in the order key, lang, value, then the combined
                            ' "key:value" string.
                            ItemTexts.AddLOCALTEXTRow(key, lang, value, key + ":" + value)
                        End If

                    Next
                End If
            Next
        Catch ex As Exception
            ' Any exception is logged and swallowed, so construction goes on with whatever rows
            ' were added before the failure.
            Log.Trace.Exception(ex)
        End Try
    End Sub

    'Needed
    Public Shared Property TechName(ByVal iLibItem As XmlElement) As String
        Get
            Return iLibItem.GetAttribute("name")
        End Get
        Set(ByVal Value As String)
            iLibItem.SetAttribute("name", Value)
        End Set
    End Property

    Public Sub ImportNode(ixmlel As XmlElement)
        ' Serializing to OuterXml and reparsing gives a deep copy owned by a new BExXMLDoc, so
        ' later edits never reach the element that was passed in.
        Dim domDocument As New BExXMLDoc()
        domDocument.LoadXml(ixmlel.OuterXml)
        Me.pNode = domDocument.DocumentElement
        pNode.SetAttribute("islibitem", "true")
    End Sub

    ''' <summary>
    ''' copies deep (parameters and more) in any case including text
    ''' scipping target provider etc. - no problem if id's are missmatching
    ''' dom sync: iTarget changes
    ''' </summary>
    ''' <param name="iTarget">changing - id's adjusted to targetprovider</param>
    ''' <param name="iSrc">not changing - library content itself</param>
    ''' <remarks></remarks>
    Public Shared Sub copyData(ByVal iTarget As XmlElement, ByVal iSrc As XmlElement)
        Log.Debug.Assert(iTarget.GetAttribute("name") = iSrc.GetAttribute("name"), "No information provided")
        ' Copying an element onto itself would first delete the children it is about to copy, so
        ' that case is skipped.
        If Not iTarget Is iSrc Then
            ' The target's children are replaced, not merged, with the source's children.
            BExXMLShared.removeAllChildren(iTarget)
            WADServices.WADsBIXDoc.CopyChildren(iTarget, iSrc)
            ' When the source has no text attribute, the target keeps its own text.
            If iSrc.HasAttribute("text") Then
                iTarget.SetAttribute("text", iSrc.GetAttribute("text"))
            Else
                Log.Trace.Fail("Web Item without Description?")
            End If
            iTarget.SetAttribute("islibitem", "true")
            ' The purge count is expected to be zero, meaning the copied children carry no
            ' non-reusable item parameters.
            Log.Debug.Assert(WebLibItemFactory.PurgeNonReusableItemParameters(iTarget) = 0, "Remaining Non-Reusable Web Item Parameters")
        End If
    End Sub

    Public Property pNode() As XmlElement
        Get
            Return Me.opNode
        End Get
        Set(ByVal Value As XmlElement)
            Me.opNode = Value
        End Set
    End Property


    Public Property TechName() As String
        Get
            Return Me.pNode.GetAttribute("name")
        End Get
        Set(ByVal Value As String)
            ' Assigning the current name is a no-op. Only a real change writes the attribute and
            ' reaches the debug failure.
            If Me.pNode.GetAttribute("name") <> Value Then
                Me.pNode.SetAttribute("name", Value)
                Log.Debug.Fail("NIY: RENAMEING TRIGGER!")
            End If
        End Set
    End Property

    Public ReadOnly Property Type() As String
        Get
            Return Me.pNode.GetAttribute("type")
        End Get
    End Property

    Public Shadows Property Text() As String
        Get
            Dim l_sText As String = Me.pNode.GetAttribute("text")
            ' The fallback shows the name in brackets. Example: name "CHART_1" with no text gives
            ' "[CHART_1]". The shared overload below returns "No text: CHART_1" instead.
            Return If(l_sText <> String.Empty, l_sText, "[" + Me.pNode.GetAttribute("name") + "]")
        End Get
        Set(ByVal Value As String)
            Me.pNode.SetAttribute("text", Value)
        End Set

    End Property

    Public Shared Shadows Property Text(iWebLibItem As XmlElement) As String
        Get
            Dim l_sText As String = iWebLibItem.GetAttribute("text")
            Return If(l_sText <> String.Empty, l_sText, "No text: " + iWebLibItem.GetAttribute("name"))
        End Get
        Set(ByVal Value As String)
            iWebLibItem.SetAttribute("text", Value)
        End Set
    End Property

    Public ReadOnly Property IsRenderer() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Shared ReadOnly Property IsRenderer(iLibItem As XmlElement) As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property WebTemplate() As IWebTemplate
        Get
            ' Resolved from pNode on every call; nothing is cached.
            Return WebTemplateFactory.FindTemplateByOwnerDocument(Me.pNode)
        End Get
    End Property

    ''' <summary>
    ''' The instance flag is a field only and never reads or writes the isnew attribute, so the two
    ''' can disagree.
    ''' </summary>
    Public Property IsNew() As Boolean
        Get
            Return Me.oIsNew
        End Get
        Set(ByVal Value As Boolean)
            Me.oIsNew = Value
        End Set
    End Property


    Public Shared Property IsNew(ByVal iLI As XmlElement) As Boolean
        Get
            Try
                ' A missing attribute gives "", which Boolean.Parse rejects, so the getter returns
                ' False. The setter writes "True" or "False", which Parse reads back
                ' case-insensitively.
                Return Boolean.Parse(iLI.GetAttribute("isnew"))
            Catch
                Return False 'default
            End Try
        End Get

        Set(ByVal Value As Boolean)
            iLI.SetAttribute("isnew", Value.ToString)
        End Set
    End Property

    Public Property IsLocked() As Boolean
        Get
            If Me.pNode IsNot Nothing Then
                ' The instance form reads the attribute as the shared form does; the field is
                ' used only when there is no element.
                Return WebLibItem.IsLocked(Me.pNode)
            Else
                Return Me.oIsLocked
            End If
        End Get
        Set(ByVal Value As Boolean)
            Log.Debug.Assert(Me.pNode IsNot Nothing, "No information provided")
            ' The field is written as well, so the value is still returned if pNode is later set
            ' to Nothing.
            WebLibItem.IsLocked(Me.pNode) = Value
            Me.oIsLocked = Value
        End Set
    End Property

    Public Shared Property IsLocked(ByVal iLI As XmlElement) As Boolean
        Get
            Try
                Return Boolean.Parse(iLI.GetAttribute("islocked"))
            Catch
                Return False 'default
            End Try

        End Get
        Set(ByVal Value As Boolean)
            iLI.SetAttribute("islocked", Value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' Like IsNew, this is a memory-only flag separate from the ismodified attribute read by the
    ''' shared overload.
    ''' </summary>
    Public Property IsModified() As Boolean
        Get
            Return Me.oIsModified
        End Get
        Set(ByVal Value As Boolean)
            Me.oIsModified = Value
        End Set
    End Property


    Public Shared Property IsModified(ByVal iLI As XmlElement) As Boolean
        Get
            Try
                Return Boolean.Parse(iLI.GetAttribute("ismodified"))
            Catch
                Return False 'default
            End Try
        End Get

        Set(ByVal Value As Boolean)
            iLI.SetAttribute("ismodified", Value.ToString)
        End Set
    End Property


    Public Property Renderer() As String
        Get
            If Not Me.pNode Is Nothing Then
                ' Reads the same type attribute as the Type property, so Renderer and Type agree
                ' whenever pNode is set.
                Return Me.pNode.GetAttribute("type")
            Else
                Return Me.oRenderer
            End If
        End Get
        Set(ByVal Value As String)
            ' The field is always stored; the attribute is written only when an element is
            ' present.
            Me.oRenderer = Value
            If Not Me.pNode Is Nothing Then
                Me.pNode.SetAttribute("type", Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The chart blob lives only in memory and is not reflected in the XML.
    ''' </summary>
    Public Property ChartBlob() As IChartBlobInfo3x
        Get
            Return Me.oChartBlob
        End Get
        Set(ByVal Value As IChartBlobInfo3x)
            Me.oChartBlob = Value
        End Set
    End Property


    Public ReadOnly Property RendType() As String
        Get
            Return "01"
        End Get
    End Property

    Public Shared ReadOnly Property RendType(ByVal iLibItem As XmlElement) As String
        Get
            'hard-coded in bapi !!!
            Return "01"
        End Get
    End Property

    Public ReadOnly Property RendDescr() As String
        Get
            Return "Todo: WebLIbItem: Get Renderer Description"
        End Get
    End Property

    Public Function AddOverwriteParam(ByVal iName As String, ByVal iValueKey As String, Optional ByVal iText As String = Nothing) As Boolean
        ' Works on opNode directly and returns True only when the helper returns a created node.
        Return WADServices.WADsBIXDoc.CreateOverwriteParam(Me.opNode, iName, iValueKey, iText) IsNot Nothing
    End Function

    Public Function ToBeSaved() As Boolean
        ' Uses the in-memory flags only, not the isnew or ismodified attributes.
        Return Me.IsNew Or Me.IsModified
    End Function

    'visual function
    Public Function TechText() As String
        Dim myText As String = Me.Text
        ' Example: Text "Sales Chart" with TechName "CHART_1" gives "Sales Chart [CHART_1]". With
        ' no text attribute the result is "[CHART_1] [CHART_1]", because Text already falls back
        ' to the bracketed name.
        If Len(Me.TechName) > 0 Then
            myText = myText & " [" & Me.TechName & "]"
        End If
        Return myText

    End Function

    Public Sub RemoveNonLibItemValuesXXX()
        ' In XPath a leading "//" selects matches anywhere in the document that contains pNode,
        ' not only beneath it.
        WADServices.WADsBIXDoc.RemoveXPathNodes(Me.pNode, "//bi:param[@name='ITEM_REF']")
        WADServices.WADsBIXDoc.RemoveXPathNodes(Me.pNode, "//bi:param[@name='TARGET_DATA_PROVIDER_REF']")
        WADServices.WADsBIXDoc.RemoveXPathNodes(Me.pNode, "//bi:param[@name='TARGET_DATA_PROVIDER_REF_LIST']")
        WADServices.WADsBIXDoc.RemoveXPathNodes(Me.pNode, "//bi:param[@name='DISPLAY_DATA_PROVIDER_REF']")
    End Sub

    Public Function GetParamNode(ByVal iName As String) As XmlElement
        Message.MsgBox("NIY")
    End Function
    Public Function GetAttribDeep(ByVal iName As String) As XmlElement
        Message.MsgBox("NIY")
    End Function

    ''' <summary>
    ''' Schreibt die Texte der Vorlage in die Datastructur GlobLocTextTable, die zwischen
    ''' den SnaphsotID´s der Vorlage und der Webvorlage synchronisiert werden kann
    ''' </summary>
    ''' <param name="itHeadTxt">Vorlage HeadTexte (GESTEMP_X_TEMPLATE-Struktur)</param>
    ''' <param name="itItemTexts">Vorlage AphsotTexte (GESTEMP_X_LTEXTS-Struktur)</param>
    ''' <remarks></remarks>
    Public Sub SetTextFromR3Table(itHeadTxt As RSDT_X_HEADTXTTable, itItemTexts As RSZW_X_TEMPLATETEXTTable)
        ' Both tables are rebuilt from scratch, and a Nothing input yields an empty table, so
        ' after this call neither HeadTexts nor ItemTexts is Nothing.
        If Not itHeadTxt Is Nothing Then
            mHeadTexts = WADStatics.New_TMPLTEXTTABLE()
            mHeadTexts.BeginLoadData()
            mHeadTexts.Clear()


            For i As Integer = 0 To itHeadTxt.Count - 1
                ' Rows whose key is the literal "???" are skipped, in this loop and in the other
                ' text loops.
                If Not itHeadTxt(i).OBJID = "???" Then
                    Dim key, value, lang As String
                    key = itHeadTxt(i).OBJID
                    value = itHeadTxt(i).TXTLG
                    lang = itHeadTxt(i).LANGU
                    ' HeadTexts returns mHeadTexts, so rows land in the table that was just
                    ' created.
                    HeadTexts.AddLOCALTEXTRow(key, lang, value, key + ":" + value)
                End If

            Next
            mHeadTexts.EndLoadData()
            ' AcceptChanges marks the loaded rows as unchanged, so only later edits appear as
            ' modifications.
            mHeadTexts.AcceptChanges()
        Else
            mHeadTexts = WADStatics.New_TMPLTEXTTABLE()
        End If
        If Not itItemTexts Is Nothing Then
            mItemTexts = WADStatics.New_TMPLTEXTTABLE()
            mItemTexts.BeginLoadData()
            mItemTexts.Clear()

            For i As Integer = 0 To itItemTexts.Count - 1
                If Not itItemTexts(i).TEXT_KEY = "???" Then
                    'Werte aus Itemtexttabelle nach WEbLibItem objecttextable
                    Dim key, value, lang As String
                    key = itItemTexts(i).TEXT_KEY
                    value = itItemTexts(i).TEXT
                    lang = itItemTexts(i).LANGU
                    ' The fourth column again combines key and value, as in CopyTexts.
                    ItemTexts.AddLOCALTEXTRow(key, lang, value, key + ":" + value)
                End If
            Next

            mItemTexts.EndLoadData()
            mItemTexts.AcceptChanges()
        Else
            mItemTexts = WADStatics.New_TMPLTEXTTABLE()
        End If
    End Sub

    ''' <summary>
    ''' Übergibt die Text von GlobLocTextTable zurück an die Rückgabestrukturen für GESTEMP_X_TEMPLATE, GESTEMP_X_LTEXTS
    ''' </summary>
    ''' <param name="ctHeadTxt">Rückgabeparameter für GESTEMP_X_TEMPLATE</param>
    ''' <param name="ctItemTexts">Rückgabeparameter für GESTEMP_X_LTEXTS</param>
    ''' <remarks></remarks>
    Public Sub GetTextIntoR3Table(ByRef ctHeadTxt As RSDT_X_HEADTXTTable, _
                       ByRef ctItemTexts As RSZW_X_TEMPLATETEXTTable) 'bapi2_ implementation
        Dim objtext As WADTmplLocalTexts.LOCALTEXTRow
        Dim l_ItemTextRow As RSZW_X_TEMPLATETEXT

        ' Both ByRef tables are created when Nothing, so the caller always gets non-Nothing tables
        ' back.
        If ctHeadTxt Is Nothing Then
            ctHeadTxt = New RSDT_X_HEADTXTTable
        End If


        If ctItemTexts Is Nothing Then
            ctItemTexts = New RSZW_X_TEMPLATETEXTTable
        End If
        ' Rows already in the item table are discarded, so the output holds only this item's
        ' texts.
        ctItemTexts.Clear()
        If Not Me.ItemTexts Is Nothing Then
            For Each objtext In Me.ItemTexts.Rows
                If objtext.KEY <> "???" Then
                    l_ItemTextRow = CType(ctItemTexts.CreateNewRow, RSZW_X_TEMPLATETEXT)
                    If objtext.IsLANGNull OrElse objtext.LANG = String.Empty Then
                        ' A row without a language gets the connection's BW language. The item's
                        ' own row is updated too, so later calls find a language there.
                        l_ItemTextRow.LANGU = CommunicationFactory.SAPConnection.BWLanguage
                        objtext.LANG = l_ItemTextRow.LANGU
                    Else
                        l_ItemTextRow.LANGU = objtext.LANG
                    End If
                    l_ItemTextRow.TEXT_KEY = objtext.KEY
                    l_ItemTextRow.TEXT = objtext._TEXT
                    ' Every exported row gets order "000" and an empty TMPLID.
                    l_ItemTextRow.TEXT_ORDNUMC = "000"
                    l_ItemTextRow.TMPLID = ""
                    ctItemTexts.Add(l_ItemTextRow)
                End If
            Next
        End If

    End Sub
    ' [PERFORMANCE]
    Private mHeadTexts As WADTmplLocalTexts.LOCALTEXTDataTable

    ReadOnly Property HeadTexts() As WADTmplLocalTexts.LOCALTEXTDataTable
        Get
            Return mHeadTexts
        End Get
    End Property
    ' [PERFORMANCE]
    Private mItemTexts As WADTmplLocalTexts.LOCALTEXTDataTable
    ReadOnly Property ItemTexts() As WADTmplLocalTexts.LOCALTEXTDataTable
        Get
            Return mItemTexts
        End Get
    End Property

End Class
