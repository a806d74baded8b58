Imports System.Xml
Imports com.sap.bi.et.common
Imports com.sap.bi.et.wad.pageobjects

Namespace Global.com.sap.bi.et.wad.wadconst

    ''' <summary>
    ''' The web template as the other assemblies see it; WebTemplate implements it.
    ''' </summary>
    Public Interface IWebTemplate

        ''' <summary>
        ''' Any implementation must copy both flags in Clone, which the snapshot in
        ''' WebTemplate.InternalState.vb does through the backing fields, so a caller can change the
        ''' copy and leave the template's own state unchanged.
        ''' </summary>
        Interface ITemplateInternalState
            Property XMLAbout() As Boolean
            Property XMLValid() As Boolean
            Function Clone() As ITemplateInternalState
        End Interface

        ''' <summary>
        ''' Fragment is a flag that may be combined with the other kinds.
        ''' </summary>
        <Flags()> Enum EnumTemplateType
            ''' <summary>
            ''' Only Fragment (16) is a single bit meant for Or; the kinds 0, 1 and 2 are plain
            ''' values. For example, CompleteWebReport_Template Or Fragment gives 17, and 17 And
            ''' Fragment gives 16, so it is a fragment. Test the kind after clearing the bit (17 And
            ''' Not Fragment gives 1), because Standard_Template is 0 and cannot be found with And.
            ''' </summary>
            Standard_Template = 0
            CompleteWebReport_Template = 1
            InitialPattern_Template = 2
            Fragment = 16
        End Enum

        ''' <summary>
        ''' ObtainRepresentationCallbackAT below holds an instance of this delegate; it takes one
        ''' Boolean and returns one Boolean.
        ''' </summary>
        Delegate Function DelegObtainRepresentationCallback(ByVal iObtainValidAcceptedXML As Boolean) As Boolean

        Property TemplateState() As ITemplateInternalState
        Property TemplateType() As EnumTemplateType
        Property TextMode() As Boolean
        Property Fragment() As Boolean
        Property TechName() As String
        Property TxtLG() As String
        Property Owner() As String
        Property LastChangedBy() As String
        Property LastChangedOn() As String
        Property IsNew() As Boolean
        Property IsModified() As Boolean
        Property ForValidation() As Boolean
        Property LastErrorURLFN() As String
        Property WebTemplateRepresentation() As IWADAlternativeTemplateRepresentation
        Property ObtainRepresentationCallbackAT() As DelegObtainRepresentationCallback
        ''' <summary>
        ''' The example program treats each entry as an XmlElement and reads its name and type
        ''' attributes, and it casts entry 0 directly, so entries must be elements.
        ''' </summary>
        ReadOnly Property ItemTags() As ArrayList
        Sub Initialize()
        Function FindDataProvByName(ByVal iName As String) As IWebDataProvider
        Function getDefaultDataProvider() As String
        Function getDefaultDataProviderByType(ByVal iType As String) As String
        Sub setDefaultDataProvider(ByVal iName As String)
        ''' <summary>
        ''' The table is passed ByRef, so an implementation may replace the caller's table object,
        ''' not just fill in its rows.
        ''' </summary>
        Sub GetTemplateTextsFromR3Table(ByRef ctTemplateTexts As Communication.RZX2.RSZW_X_TEMPLATETEXTTable)
        Sub ArrangeTemplate()
        Function ObtainValidAcceptedXMLState() As Boolean
        Function SetCurrentItemTag(ByVal iWebItemTag As XmlElement) As Boolean
        Function InjectMDItem(ByVal iXMLNode As XmlElement) As XmlElement
        Sub RaiseEventItemTagUpdated(ByVal IWebItemTag As XmlElement)
        ''' <summary>
        ''' If iText is left out, it is the empty string.
        ''' </summary>
        Sub UpdateTemplateTextAndName(ByVal iTechName As String, Optional ByVal iText As String = "")
        Sub SetErrors(ByVal ixdoErrors As BExXMLServices.BExXMLDoc)
        Function HasErrors() As Boolean
        Sub ForceErrorsUpdate()
        Sub SetValidationErrors(ByVal ixPrexecErrors As BExXMLServices.BExXMLDoc)
        Sub CreateLibItemTagForLibItem(ByVal iWebLibItem As XmlElement)
    End Interface

    ''' <summary>
    ''' A data provider of a template.
    ''' </summary>
    Public Interface IWebDataProvider
        ''' <summary>
        ''' The members have the implicit values 0 to 8 in declaration order, so an unset field of
        ''' this type reads as QUERY (0), and FILTER_EMPTY is 8.
        ''' </summary>
        Enum EnumDataDPInitialStateType
            QUERY
            VIEW
            INFOPROVIDER
            FILTER_QUERY
            FILTER_SELECTIONOBJECT
            FILTER_INFOPROVIDER
            FILTER_VIEW
            FILTER_NAMED_PROPERTY_LIST
            FILTER_EMPTY
        End Enum
        Property ID() As String
        ReadOnly Property Template() As IWebTemplate
        Function ViewIsInitialized() As Boolean
        Property TechnicalName() As String
        Sub Clear()
        ReadOnly Property TypeDescription() As String
    End Interface

    ''' <summary>
    ''' Makes templates; WebTemplateFactory implements it.
    ''' </summary>
    Public Interface IWebTemplateFactory
        Property TheUDController() As WADSnapShots.UDController
        ''' <summary>
        ''' The example program calls this with False and no names, then casts the result to
        ''' WebTemplate and registers it before loading any XML.
        ''' </summary>
        Function CreateNewTemplate(ByVal iAsFragment As Boolean, Optional ByVal iTechName As String = "", Optional ByVal iText As String = "") As IWebTemplate
        Function CreateNewPatternTMPLTemplate(ByVal iTypeName As String, ByVal iPatternVersion As String, Optional ByVal iTechName As String = "", Optional ByVal iText As String = "") As IWebTemplate
    End Interface

End Namespace
