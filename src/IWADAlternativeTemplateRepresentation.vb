' Declares what a template representation offers over its BIXML document. Item elements are
' fetched by key, locked and handed back, overwritten, resized, renamed or removed. Listeners
' learn of removed items and data providers through events that carry no argument or one technical
' name.
Imports System.Xml
Imports com.sap.bi.et.common
Public Interface IWADAlternativeTemplateRepresentation

#Region "BIXML Property of Doc"
    ReadOnly Property BIXML() As BExXMLServices.BExXMLDoc
#End Region

#Region "Item access"
    Function GetItem(ByVal iKey As String) As XmlElement
    ''' <summary>
    ''' Returns an XmlElement of the same type that UnLockItem and UnLockItemUpdating take back as
    ''' their only argument.
    ''' </summary>
    Function GetItemLocking(ByVal iKey As String) As XmlElement
    Sub UnLockItem(ByVal iXMLNode As XmlElement)
    Sub UnLockItemUpdating(ByVal iXMLNode As XmlElement)
    Sub OverwriteItem(ByVal iXMLNode As XmlElement, ByVal iID As String)
    Sub ResizeItem(ByVal iID As String, ByVal iNewWidth As Integer, ByVal iNewHeight As Integer)
    Sub ResizeParentRecursive(ByVal iElement As mshtml.IHTMLElement)
    Function injectMDItem(ByVal iItemNode As XmlElement) As XmlElement
    Sub renameItem(ByVal iItemNode As XmlElement, ByVal iOldName As String, ByVal iNewName As String)
    Function removeMItem(ByVal iMItemNode As XmlElement) As Boolean
    ''' <summary>
    ''' iHierarchical picks a flat or a hierarchical item list, returned in its own XmlDocument.
    ''' </summary>
    Function GetItemListDoc(ByVal iHierarchical As Boolean) As XmlDocument
    Function IsXMLDoc(ByVal iXMLDocTest As XmlDocument) As Boolean
#End Region

#Region "Item handling Events"

#Region "Indicator: Item added or deleted"
    ''' <summary>
    ''' The plural events pass nothing. The singular ones pass the technical name of the single
    ''' removed item or data provider.
    ''' </summary>
    Delegate Sub ItemsRemovedEventHandler()
    Delegate Sub ItemRemovedEventHandler(ByVal iTechname As String)
    Delegate Sub DataprovidersRemovedEventHandler()
    Delegate Sub DataproviderRemovedEventHandler(ByVal iTechname As String)
    Event ItemsRemoved As ItemsRemovedEventHandler
    Event ItemRemoved As ItemRemovedEventHandler
    Event DataprovidersRemoved As DataprovidersRemovedEventHandler
    Event DataproviderRemoved As DataproviderRemovedEventHandler
#End Region

    Delegate Function DelegObtainRepresentationCallback(ByVal iObtainValidAcceptedXML As Boolean) As Boolean

    Event SplitTemplateChangedSplit()
#End Region

End Interface
