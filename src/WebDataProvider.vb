' Wraps one XML element of a web template and exposes it as a data provider, reading and writing
' its settings directly in that element with no cached copy. InitialStateType decides the
' provider's kind from an INITIAL_STATE or SELECTOR_INITIAL_STATE child param. TechnicalName,
' Text, ToolTipLongText and TypeDescription all branch on that kind to find the nested param that
' holds their value. Set InitialStateType before TechnicalName or Text, because changing the kind
' rebuilds the state param and drops any name or text stored under the old one.
Imports System.Xml
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.wad
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.wad.wadconst.WADR3Text
Imports com.sap.bi.et.wad.WADServices

''' --------------------------------------------------------------------------------
''' <summary>
'''     Web datasource for all BEx components (Web Items).
'''   </summary>
''' --------------------------------------------------------------------------------
''' <IssueManagerID>52917</IssueManagerID>
Public Class WebDataProvider
    Implements wadconst.IWebDataProvider

    '___________________________________________________________________________________________________________
    '
    '           DECLARATIONS
    '___________________________________________________________________________________________________________

#Region "mDeclarations"

    '''--------------------------------------------------------------------------------
    ''' <summary>
    '''     The N O D E   in the XML-object model for the particular datasource of the        
    '''     Web template.
    '''   </summary>
    ''' --------------------------------------------------------------------------------
    Protected opNode As XmlElement

#End Region


    ''' <exclude/>
    Public Property pNode() As XmlElement
        Get
            ' Returns the same element every other member reads and writes, so edits made through
            ' it show up at once in ID, TechnicalName and the other properties.
            Return opNode
        End Get
        Set(ByVal Value As XmlElement)
            ' Rebinds the provider to another element; every later call works on the new node and
            ' nothing from the old one is carried over.
            opNode = Value
        End Set
    End Property

    ''' <summary>
    ''' The element is stored as given, and every member dereferences it without a null check, so
    ''' callers must pass a real element.
    ''' </summary>
    Public Sub New(ByVal iNode As XmlElement)
        opNode = iNode

    End Sub

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' System wide unique identifier of this data provider in the entire web template.
    ''' </summary>
    ''' <value>String value of the unique data provider identification.</value>
    ''' --------------------------------------------------------------------------------
    Public Property ID() As String Implements wadconst.IWebDataProvider.ID
        Get
            ' Reads the "name" attribute of the element, passing "--" as the fallback argument for
            ' when the attribute is absent.
            Return BExXMLServices.BExXMLShared.ParseAttrStringVal(opNode, "name", "--")
        End Get
        Set(ByVal Value As String)
            ' Writes straight to the XML, so renaming the provider changes the identifier seen by
            ' anything else that reads this element.
            opNode.SetAttribute("name", Value)
        End Set
    End Property

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Reference to the web template in which this web data provider is defined.
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public ReadOnly Property Template() As wadconst.IWebTemplate Implements wadconst.IWebDataProvider.Template
        Get
            ' The template is the XmlDocument that owns the element; the implicit conversion needs
            ' that document object to implement IWebTemplate.
            Return opNode.OwnerDocument
        End Get
    End Property

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Specifies whether the data provider object in the template has been initialized,
    ''' i. e. it may have a valid Member/Query/... assigned, or whether it is empty.
    ''' </summary>
    ''' <returns>Boolean value reflecting whether the data provider object has been initialized.</returns>
    ''' --------------------------------------------------------------------------------
    Public Function ViewIsInitialized() As Boolean Implements wadconst.IWebDataProvider.ViewIsInitialized
        ' An empty name and the marker "%NV%" both count as uninitialized. An empty name occurs
        ' when no name param exists, after Clear, and for the EMPTY and NAMED_PROPERTY_LIST filter
        ' kinds, which never carry one.
        If TechnicalName = String.Empty OrElse TechnicalName = "%NV%" Then
            Return False
        Else
            Return True
        End If
    End Function

    '______________________________________________________________________________________
    '
    '           The wadconst.IWebDataProvider type (query-view, static, infocube, ...)
    '______________________________________________________________________________________


    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Type of data provider.
    ''' </summary>
    ''' <value>String representing the data provider type.</value>
    ''' ----------------------------------------------------------------------------
    Public Property DataProviderType() As String
        Get
            ' Only two type strings are recognised. A missing attribute, which yields "--", or any
            ' other value reads back as QUERY_VIEW_DATA_PROVIDER, so the getter never returns an
            ' unknown type.
            Select Case BExXMLServices.BExXMLShared.ParseAttrStringVal(opNode, "type", "--")
                Case "QUERY_VIEW_DATA_PROVIDER"
                    Return "QUERY_VIEW_DATA_PROVIDER"
                Case "SELECTOR_DATA_PROVIDER"
                    Return "SELECTOR_DATA_PROVIDER"
                Case Else
                    Return "QUERY_VIEW_DATA_PROVIDER"
            End Select
        End Get
        Set(ByVal Value As String)
            ' The setter stores the new type and then strips every child node. The INITIAL_STATE
            ' and SELECTOR_INITIAL_STATE params go with them, so afterwards InitialStateType falls
            ' back to QUERY and TechnicalName reads "".
            opNode.SetAttribute("type", Value)

            ' Removing FirstChild until Count is zero avoids changing the child collection while
            ' walking it with an index.
            While opNode.ChildNodes.Count > 0
                opNode.RemoveChild(opNode.FirstChild)
            End While
        End Set
    End Property

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Reference to the query view
    ''' </summary>
    ''' <value>String value containing query view name.</value>
    ''' --------------------------------------------------------------------------------
    Public Property TechnicalName() As String Implements wadconst.IWebDataProvider.TechnicalName
        Get
            ' The kind selects which outer param name and value to look under. For example, VIEW
            ' reads INITIAL_STATE with value VIEW, then its child param named VIEW, then that
            ' child's value attribute. So a child written as name="VIEW" value="V1" yields "V1".
            Select Case InitialStateType
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.QUERY
                    Return GetTechnicalName("INITIAL_STATE", "QUERY")
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.VIEW
                    Return GetTechnicalName("INITIAL_STATE", "VIEW")
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.INFOPROVIDER
                    Return GetTechnicalName("INITIAL_STATE", "INFOPROVIDER")
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_QUERY
                    Return GetTechnicalName("SELECTOR_INITIAL_STATE", "QUERY")
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_SELECTIONOBJECT
                    Return GetTechnicalName("SELECTOR_INITIAL_STATE", "SELECTION_OBJECT")
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_INFOPROVIDER
                    Return GetTechnicalName("SELECTOR_INITIAL_STATE", "INFOPROVIDER")
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_VIEW
                    Return GetTechnicalName("SELECTOR_INITIAL_STATE", "SELECTOR_VIEW")
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_NAMED_PROPERTY_LIST
                    Return "" 'This validation was set in WADText.cs ''The data provider does not contain a file
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_EMPTY
                    Return "" 'This validation was set in WADText.cs "No technical name"
                Case Else
                    ' Reached only for an enum value with no branch above. It logs a debug failure
                    ' and reports no name instead of throwing.
                    Log.Debug.Fail("NIY", "")
                    Return ""
            End Select
        End Get

        Set(ByVal Value As String)

            ' The mapping mirrors the getter case for case, so a name written under one kind is
            ' read back under that same kind. The two filter kinds with no name are deliberately
            ' left untouched.
            Select Case InitialStateType
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.QUERY
                    SetTechnicalName("INITIAL_STATE", "QUERY", Value)
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.VIEW
                    SetTechnicalName("INITIAL_STATE", "VIEW", Value)
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.INFOPROVIDER
                    SetTechnicalName("INITIAL_STATE", "INFOPROVIDER", Value)
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_QUERY
                    SetTechnicalName("SELECTOR_INITIAL_STATE", "QUERY", Value)
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_SELECTIONOBJECT
                    SetTechnicalName("SELECTOR_INITIAL_STATE", "SELECTION_OBJECT", Value)
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_INFOPROVIDER
                    SetTechnicalName("SELECTOR_INITIAL_STATE", "INFOPROVIDER", Value)
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_VIEW
                    SetTechnicalName("SELECTOR_INITIAL_STATE", "SELECTOR_VIEW", Value)
                ' These two kinds have no nested name param, so a value assigned here is silently
                ' ignored and the getter keeps returning "".
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_NAMED_PROPERTY_LIST
                    ' Cannot be set technical name
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_EMPTY
                    ' Cannot be set technical name
                Case Else
                    Log.Debug.Fail("NIY", "")
            End Select

        End Set

    End Property

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Gets or sets the text of the wadconst.IWebDataProvider.
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Property Text() As String
        Get
            ' Uses the same kind-to-param mapping as TechnicalName, but reads the text attribute
            ' of the nested param instead of the value attribute.
            Select Case InitialStateType
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.QUERY
                    Return GetText("INITIAL_STATE", "QUERY")
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.VIEW
                    Return GetText("INITIAL_STATE", "VIEW")
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.INFOPROVIDER
                    Return GetText("INITIAL_STATE", "INFOPROVIDER")
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_QUERY
                    Return GetText("SELECTOR_INITIAL_STATE", "QUERY")
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_SELECTIONOBJECT
                    Return GetText("SELECTOR_INITIAL_STATE", "SELECTION_OBJECT")
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_INFOPROVIDER
                    Return GetText("SELECTOR_INITIAL_STATE", "INFOPROVIDER")
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_VIEW
                    Return GetText("SELECTOR_INITIAL_STATE", "SELECTOR_VIEW")
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_NAMED_PROPERTY_LIST
                    Return ""     'This validation was set in WADText.cs ''The data provider does not contain a file
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_EMPTY
                    Return ""     'This validation was set in WADText.cs "No technical name"
                Case Else
                    Log.Debug.Fail("NIY", "")
                    Return ""
            End Select

        End Get
        Set(ByVal Value As String)
            ' Stores the text on the same nested param that TechnicalName uses. If no name has
            ' been set yet, the param is created here with only a text attribute.
            Select Case InitialStateType
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.QUERY
                    SetText("INITIAL_STATE", "QUERY", Value)
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.VIEW
                    SetText("INITIAL_STATE", "VIEW", Value)
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.INFOPROVIDER
                    SetText("INITIAL_STATE", "INFOPROVIDER", Value)
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_QUERY
                    SetText("SELECTOR_INITIAL_STATE", "QUERY", Value)
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_SELECTIONOBJECT
                    SetText("SELECTOR_INITIAL_STATE", "SELECTION_OBJECT", Value)
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_INFOPROVIDER
                    SetText("SELECTOR_INITIAL_STATE", "INFOPROVIDER", Value)
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_VIEW
                    SetText("SELECTOR_INITIAL_STATE", "SELECTOR_VIEW", Value)
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_NAMED_PROPERTY_LIST
                    ' Cannot be set text
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_EMPTY
                    ' Cannot be set text

                Case Else
                    Log.Debug.Fail("NIY", "")
            End Select
        End Set

    End Property

#Region "mTechnicalName"

    ''' <summary>
    ''' The caller passes the outer param name in iType and the kind in iObject. iObject is used
    ''' twice: once as the value that the outer param must match, and once as the name of the inner
    ''' param.
    ''' </summary>
    Private Function GetTechnicalName(ByVal iType As String, ByVal iObject As String) As String

        Try

            Dim lValue As Object
            ' The inner value is reached only when the outer param's value equals iObject. A node
            ' left over from another kind therefore yields DBNull rather than a wrong name.
            lValue = WADsBIXDoc.GetXPATHValueorDBNull(opNode, "bi:param[@name='" & iType & "' and @value='" & iObject & "']/bi:param[@name='" & iObject & "']/@value")
            ' A missing node comes back as DBNull and is mapped to "", which is also what
            ' ViewIsInitialized treats as not initialized.
            If lValue Is DBNull.Value Then
                Return ""
            Else
                Return CStr(lValue)
            End If
        Catch ex As System.Exception
            ' Any failure while evaluating the path is logged and reported as an empty name, so
            ' callers see "not initialized" instead of an exception.
            Log.Trace.Exception(ex, Nothing)
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Writes the name and then prunes conflicting state, so only the param for the current kind
    ''' should remain.
    ''' </summary>
    Private Sub SetTechnicalName(ByVal iType As String, ByVal iObject As String, ByVal iValue As String)
        Try
            ' Creating the path sets type CHOICE and the expected value on the outer param in the
            ' same step, keeping it in the shape that InitialStateType and GetTechnicalName look
            ' for.
            WADsBIXDoc.SetXPATHCreating(opNode, "bi:param[@name='" & iType & "' and @value='" & iObject & "' and @type='CHOICE']/bi:param[@name='" & iObject & "']/@value", iValue)
            ' This pruning runs after the write. The param just written has value equal to
            ' iObject, so it escapes the "!=" filter while INITIAL_STATE params with other values
            ' are removed, along with inner params named differently from iObject.
            WADsBIXDoc.RemoveXPathNodes(opNode, "./bi:param[@name='INITIAL_STATE' and @value !='" & iObject & "' ]")
            WADsBIXDoc.RemoveXPathNodes(opNode, "./bi:param[@name='INITIAL_STATE']/bi:param[@name != '" & iObject & "' ]")

            ' The same two pruning passes are applied to SELECTOR_INITIAL_STATE, comparing against
            ' the same iObject string.
            WADsBIXDoc.RemoveXPathNodes(opNode, "./bi:param[@name='SELECTOR_INITIAL_STATE' and @value !='" & iObject & "' ]")
            WADsBIXDoc.RemoveXPathNodes(opNode, "./bi:param[@name='SELECTOR_INITIAL_STATE']/bi:param[@name != '" & iObject & "' ]")
        Catch ex As System.Exception
            Log.Trace.Exception(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Same lookup as GetTechnicalName, but it returns the text attribute. A missing node or any
    ''' failure gives "".
    ''' </summary>
    Private Function GetText(ByVal iType As String, ByVal iObject As String)
        Try
            Dim lValue As Object
            ' The outer value must match iObject here too, so text stored under a different kind
            ' is not returned.
            lValue = WADsBIXDoc.GetXPATHValueorDBNull(opNode, "bi:param[@name='" & iType & "' and @value='" & iObject & "']/bi:param[@name='" & iObject & "']/@text")
            If lValue Is DBNull.Value Then
                Return ""
            Else
                Return CStr(lValue)
            End If
        Catch ex As System.Exception
            Log.Trace.Exception(ex, Nothing)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Unlike SetTechnicalName, this only creates or updates the text attribute and removes no
    ''' other state params.
    ''' </summary>
    Private Function SetText(ByVal iType As String, ByVal iObject As String, ByVal iValue As String)

        Try
            ' If the CHOICE param for this kind does not exist, the creating write adds it. The
            ' text can therefore exist before any technical name does.
            WADsBIXDoc.SetXPATHCreating(opNode, "bi:param[@name='" & iType & "' and @value='" & iObject & "' and @type='CHOICE']/bi:param[@name='" & iObject & "']/@text", iValue)
        Catch ex As System.Exception
            Log.Trace.Exception(ex, Nothing)
        End Try

    End Function


#End Region

    ''' <summary>
    ''' Goes through the InitialStateType setter, which deletes both state params and recreates an
    ''' empty INITIAL_STATE of kind QUERY. Afterwards TechnicalName and Text read "" and
    ''' ViewIsInitialized is False.
    ''' </summary>
    Public Sub Clear() Implements wadconst.IWebDataProvider.Clear
        InitialStateType = wadconst.IWebDataProvider.EnumDataDPInitialStateType.QUERY
    End Sub


    ''' <summary>
    ''' Builds ID, a space, the localized label for the kind, ": ", and the technical name. For
    ''' example, ID "DP_1" of kind QUERY with name "Q1" gives "DP_1 " followed by the query label,
    ''' ": " and "Q1".
    ''' </summary>
    Public ReadOnly Property ToolTipLongText() As String
        Get
            Try
                Dim lLongText As String
                ' The ID comes first in every branch, so a provider with no name attribute starts
                ' with "-- ".
                lLongText = ID & " "
                Select Case InitialStateType
                    Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.QUERY
                        lLongText &= WADText("061", "Query") & ": " & TechnicalName 'Query
                    Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.VIEW
                        lLongText &= WADText("060", "View") & ": " & TechnicalName 'View
                    Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.INFOPROVIDER
                        lLongText &= WADText("063", "InfoProvider") & ": " & TechnicalName 'InfoProvider
                    Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_QUERY
                        ' Filter kinds put the filter label first, then the label of the object
                        ' kind. The two kinds without a name (property list and empty) end after
                        ' their label and show no technical name.
                        lLongText &= WADText("062", "Filter") & ": " & WADText("061", "Query") & ": " & TechnicalName
                    Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_SELECTIONOBJECT
                        lLongText &= WADText("062", "Filter") & ": " & WADText("X56", "Selection Object") & ": " & TechnicalName
                    Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_INFOPROVIDER
                        lLongText &= WADText("062", "Filter") & ": " & WADText("063", "InfoProvider") & ": " & TechnicalName
                    Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_VIEW
                        lLongText &= WADText("062", "Filter") & ": " & WADText("X55", "Selector View") & ": " & TechnicalName
                    Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_NAMED_PROPERTY_LIST
                        lLongText &= WADText("062", "Filter") & ": " & WADText("X54", "Property List")
                    Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_EMPTY
                        lLongText &= WADText("062", "Filter") & ": " & WADText("X53", "Empty")
                    Case Else
                        Log.Debug.Fail("not an option", "")
                End Select

                Return lLongText

            Catch ex As System.Exception
                Log.Trace.Exception(ex, Nothing)
            End Try


        End Get
    End Property

    ''' <summary>
    ''' Same leading ID as ToolTipLongText, but it never includes the technical name. Filter kinds
    ''' add their object label in parentheses, as in "DP_1 " followed by the filter label and "("
    ''' plus the query label plus ")".
    ''' </summary>
    Public ReadOnly Property TypeDescription() As String Implements wadconst.IWebDataProvider.TypeDescription
        Get
            Try
                Dim lLongText As String
                lLongText = ID & " "
                Select Case InitialStateType
                    Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.QUERY
                        lLongText &= WADText("061", "Query") 'Query
                    Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.VIEW
                        lLongText &= WADText("060", "View") 'View
                    Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.INFOPROVIDER
                        lLongText &= WADText("063", "InfoProvider") 'InfoProvider
                    Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_QUERY
                        ' The parenthesised subtype is how the filter kinds are told apart here,
                        ' since they all share the same filter label.
                        lLongText &= WADText("062", "Filter") & " (" & WADText("061", "Query") & ")"
                    Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_SELECTIONOBJECT
                        lLongText &= WADText("062", "Filter") & " (" & WADText("X56", "Selection Object") & ")"
                    Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_INFOPROVIDER
                        lLongText &= WADText("062", "Filter") & " (" & WADText("063", "InfoProvider") & ")"
                    Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_VIEW
                        lLongText &= WADText("062", "Filter") & " (" & WADText("X55", "Selector View") & ")"
                    Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_NAMED_PROPERTY_LIST
                        lLongText &= WADText("062", "Filter") & " (" & WADText("X54", "Named Property List") & ")"
                    Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_EMPTY
                        lLongText &= WADText("062", "Filter") & " (" & WADText("X53", "Empty") & ")"
                    Case Else
                        Log.Debug.Fail("not an option", "")
                End Select
                Return lLongText
            Catch ex As System.Exception
                Log.Trace.Exception(ex, Nothing)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The kind is derived on every read from whichever state param is present. INITIAL_STATE
    ''' values give the query, view and infoprovider kinds, and SELECTOR_INITIAL_STATE values give
    ''' the filter kinds.
    ''' </summary>
    Public Property InitialStateType() As wadconst.IWebDataProvider.EnumDataDPInitialStateType
        Get
            Try
                Dim lStateValue As Object
                Dim lSelectorStateValue As Object
                ' Only the first param of each name is consulted; its value attribute names the
                ' kind.
                lStateValue = WADsBIXDoc.GetXPATHValueorDBNull(opNode, "bi:param[@name='INITIAL_STATE']/@value")
                lSelectorStateValue = WADsBIXDoc.GetXPATHValueorDBNull(opNode, "bi:param[@name='SELECTOR_INITIAL_STATE']/@value")

                ' When neither param has a value, the provider counts as a query. This is why a
                ' freshly created or fully stripped element reports QUERY.
                If (IsNothing(lStateValue) OrElse lStateValue Is DBNull.Value) And (IsNothing(lSelectorStateValue) OrElse lSelectorStateValue Is DBNull.Value) Then
                    'default
                    Return wadconst.IWebDataProvider.EnumDataDPInitialStateType.QUERY
                End If

                Dim lHasState As Boolean = False
                Dim lHasSelectorState As Boolean = False

                If Not IsNothing(lStateValue) AndAlso Not lStateValue Is DBNull.Value Then
                    lHasState = True
                End If

                If Not IsNothing(lSelectorStateValue) AndAlso Not lSelectorStateValue Is DBNull.Value Then
                    lHasSelectorState = True
                End If


                ' If both params are present, the conflict is flagged in debug and QUERY is
                ' chosen, so every caller gets a single definite kind.
                If lHasState Then
                    If lHasSelectorState Then
                        Log.Debug.Fail("Both selected?", "")
                        Return wadconst.IWebDataProvider.EnumDataDPInitialStateType.QUERY
                    End If
                End If

                ' The value strings accepted here must match exactly the ones the setter writes
                ' and the ones TechnicalName uses as inner param names.
                If lHasState Then
                    Select Case CStr(lStateValue)
                        Case "QUERY"
                            Return wadconst.IWebDataProvider.EnumDataDPInitialStateType.QUERY
                        Case "VIEW"
                            Return wadconst.IWebDataProvider.EnumDataDPInitialStateType.VIEW
                        Case "INFOPROVIDER"
                            Return wadconst.IWebDataProvider.EnumDataDPInitialStateType.INFOPROVIDER
                        Case Else
                            Log.Debug.Fail("not an option", "")
                            Return wadconst.IWebDataProvider.EnumDataDPInitialStateType.QUERY

                    End Select
                End If

                ' SELECTOR_VIEW maps to FILTER_VIEW, and EMPTY and NAMED_PROPERTY_LIST map to
                ' filter kinds that carry no inner name param. An unrecognised string falls back
                ' to QUERY after a debug failure.
                If lHasSelectorState Then
                    Select Case CStr(lSelectorStateValue)
                        Case "QUERY"
                            Return wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_QUERY
                        Case "SELECTION_OBJECT"
                            Return wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_SELECTIONOBJECT
                        Case "SELECTOR_VIEW"
                            Return wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_VIEW
                        Case "INFOPROVIDER"
                            Return wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_INFOPROVIDER
                        Case "EMPTY"
                            Return wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_EMPTY
                        Case "NAMED_PROPERTY_LIST"
                            Return wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_NAMED_PROPERTY_LIST

                        Case Else
                            Log.Debug.Fail("not an option", "")
                            Return wadconst.IWebDataProvider.EnumDataDPInitialStateType.QUERY

                    End Select
                End If

                ' Reached only if a value was found but neither flag was set. The default matches
                ' the empty case above.
                Return wadconst.IWebDataProvider.EnumDataDPInitialStateType.QUERY

            Catch ex As System.Exception
                Log.Trace.Exception(ex, Nothing)
            End Try

        End Get

        Set(ByVal Value As wadconst.IWebDataProvider.EnumDataDPInitialStateType)
            ' Each kind maps to one outer param name and value, matching the getter case for case.
            ' For example, FILTER_VIEW writes SELECTOR_INITIAL_STATE with value SELECTOR_VIEW.
            Select Case Value
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.QUERY
                    SetInitialStateType("INITIAL_STATE", "QUERY")
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.VIEW
                    SetInitialStateType("INITIAL_STATE", "VIEW")
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.INFOPROVIDER
                    SetInitialStateType("INITIAL_STATE", "INFOPROVIDER")
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_QUERY
                    SetInitialStateType("SELECTOR_INITIAL_STATE", "QUERY")
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_SELECTIONOBJECT
                    SetInitialStateType("SELECTOR_INITIAL_STATE", "SELECTION_OBJECT")
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_VIEW
                    SetInitialStateType("SELECTOR_INITIAL_STATE", "SELECTOR_VIEW")
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_INFOPROVIDER
                    SetInitialStateType("SELECTOR_INITIAL_STATE", "INFOPROVIDER")
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_EMPTY
                    SetInitialStateType("SELECTOR_INITIAL_STATE", "EMPTY")
                Case wadconst.IWebDataProvider.EnumDataDPInitialStateType.FILTER_NAMED_PROPERTY_LIST
                    SetInitialStateType("SELECTOR_INITIAL_STATE", "NAMED_PROPERTY_LIST")
                Case Else
                    Log.Debug.Fail("not an option", "")
            End Select

        End Set
    End Property

    ''' <summary>
    ''' Replaces the current state param rather than editing it. Any technical name or text stored
    ''' beneath it is therefore discarded. For example, a VIEW provider named "V1" that is switched
    ''' to FILTER_VIEW reads TechnicalName as "" until a name is set again.
    ''' </summary>
    Private Sub SetInitialStateType(ByVal iType As String, ByVal iObject As String)
        Try

            ' Delete previous state
            Dim lNode As XmlElement
            ' Both state params are removed, not just the one for iType, so switching between the
            ' query and filter families cannot leave two state params behind.
            lNode = opNode.SelectSingleNode("./bi:param[@name = 'INITIAL_STATE']", BINamespaceManager.xmlnsmgr)
            If Not lNode Is Nothing Then
                lNode.ParentNode.RemoveChild(lNode)
            End If

            ' SelectSingleNode removes only the first match for each name; the bi prefix is
            ' resolved through the shared namespace manager.
            lNode = opNode.SelectSingleNode("./bi:param[@name = 'SELECTOR_INITIAL_STATE']", BINamespaceManager.xmlnsmgr)
            If Not lNode Is Nothing Then
                lNode.ParentNode.RemoveChild(lNode)
            End If

            ' The param has just been deleted, so this creates a fresh empty param named iType
            ' under the element.
            Dim newParam As XmlElement = WADsBIXDoc.CreateEmptyParamIfMissing(opNode, iType)
            ' The CHOICE type and the value attribute are what TechnicalName and Text include in
            ' their paths and predicates, so a param without them would not be found by those
            ' lookups.
            newParam.SetAttribute("type", "CHOICE")
            newParam.SetAttribute("value", iObject.ToString())



        Catch ex As System.Exception
            Log.Trace.Exception(ex, Nothing)
        End Try

    End Sub

End Class
