Option Explicit On
Option Strict On

Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.wad.wadconst.BINamespaceManager
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.wad.wadconst.WADTmplLocalTexts
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.wad.WADServices
Imports com.sap.bi.et.Communication

''' <summary>
''' Managing all web library items under the current template.
''' </summary>
Public Class WebLibItemFactory

    Public Shared Event UpdateLibItem(ByVal iWebLibItem As WebLibItem)
    Public Shared Event AfterLibItemOpen(ByVal iWebLibItem As WebLibItem)
    Public Shared Event BeforeLibItemClose(ByVal iWebLibItem As WebLibItem)
    Public Shared Event AfterLibItemClose(ByVal iWebLibItemTechname As String)
    Public Shared Event AfterLibItemDelete(ByVal iWebLibItemTechname As String)
    Public Shared Event BeforeLibItemDelete(ByVal iWebLibItem As WebLibItem)

    Public Shared Event EventItemTagUpdated(ByVal IWebItemTag As Xml.XmlElement)

    Public Shared Function RaiseEventItemTagUpdated(ByVal IWebItemTag As System.Xml.XmlElement) As Boolean
        ' The result is never assigned, so this always returns False.
        RaiseEvent EventItemTagUpdated(IWebItemTag)
    End Function

    Public Shared Function isValidWebLibItemType(ByVal iWebLibItem As System.Xml.XmlElement) As Boolean
        ' Map layers and template properties can never become library items. The comparison is
        ' exact and case-sensitive.
        If iWebLibItem.GetAttribute("type") = "CL_RSR_WWW_ITEM_MAPLAYER" Or _
            iWebLibItem.GetAttribute("type") = "CL_RSR_WWW_TEMPLATE_PROPERTIES" Then
            Return False
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' Created on first access through DefInstance and then reused.
    ''' </summary>
    Private Shared sDefault As WebLibItemFactory

    ' Access the only instance of this class.
    Public Shared ReadOnly Property DefInstance() As WebLibItemFactory
        Get
            'To make sure that only and default instance is created
            If sDefault Is Nothing Then sDefault = New WebLibItemFactory()
            Return sDefault
        End Get
    End Property

    ''' <summary>
    ''' Keys are the TechName an item had when it was registered. Lookups, sorting and removal
    ''' all go through these keys.
    ''' </summary>
    Private Shared sAllLibItems As Hashtable = New Hashtable

    ' this assures such that for every lib item, the data in this web gui representation becomes 
    ' identical to the ones of the stored ones (in case there is an old item shot)
    Public Shared Function AssureRegisteredAndAligned(ByVal iItem As WebLibItem) As WebLibItem
        ' Returns Nothing when iItem is Nothing. Otherwise the stored item is returned, which
        ' may not be iItem, so callers must keep using the return value.
        If Not iItem Is Nothing Then
            Dim libItem As WebLibItem = FindWebLibItemByTechName(iItem.TechName)
            If libItem Is Nothing Then
                ' Hashtable.Add throws on a duplicate key. The lookup above guarantees the
                ' name is not yet present.
                sAllLibItems.Add(iItem.TechName, iItem)
                ' The open event fires only for a first registration. Re-aligning an existing
                ' item raises UpdateLibItem instead.
                RaiseEvent AfterLibItemOpen(iItem)
                Return iItem
            Else
                ' The stored item is kept as the registry entry, so references held elsewhere
                ' stay valid. Listeners receive the stored item, not the passed copy.
                WebLibItem.copyData(libItem.pNode, iItem.pNode)
                'Calling the template and informing it that this item has been modified
                RaiseEvent UpdateLibItem(libItem)
                Return libItem
            End If

        End If
    End Function

    ''' <summary>
    '''  We nust create ONE web lib item here.
    '''  It may be a cached one or a new one 
    ''' (in this case a read attempt to the server must be done)
    ''' </summary>
    ''' <remarks>
    ''' We have a specific metadata data parameter that does it 
    ''' </remarks>
    Public Shared Function AddLibItemsFromTables(ByVal iItemTable As rzx2.RSZW_ITEMTable, _
                                            ByVal iItemAttr As rzx2.RSZW_ITEMATTRTable, _
                                            ByVal iItemBlobInfo As rzx2.RSZW_BLOBINFOTable, _
                                            ByVal iItemBlobData As rzx2.RSZW_BLOBDATATable _
                                            ) As WebLibItem

        ' The instance member does the work, and the shared entry point only forwards to it.
        Return DefInstance.iAddLibItemsFromTables(iItemTable, iItemAttr, iItemBlobInfo, iItemBlobData)
    End Function

    Private Function iAddLibItemsFromTables(ByVal iItemTable As rzx2.RSZW_ITEMTable, _
                                            ByVal iItemAttr As rzx2.RSZW_ITEMATTRTable, _
                                            ByVal iItemBlobInfo As rzx2.RSZW_BLOBINFOTable, _
                                            ByVal iItemBlobData As rzx2.RSZW_BLOBDATATable _
                                            ) As WebLibItem
        ' Load all Web Items in tmpl_info under the corresponding node of current tmpl object node.

        ' Error and exception handling
        Dim lItemRow As rzx2.RSZW_ITEM
        Dim libItem As WebLibItem
        Dim renderer As Object


        ' Do not take the items from the template content in our design since at this moment, the web lib takes the new id of the libe item from the site.
        For Each lItemRow In iItemTable
            '20070810 try new BI_config 
            If libItem Is Nothing Then
                libItem = New WebLibItem()
                Log.Debug.Fail("this wont work! need xml", "")
                libItem.IsModified = True
                libItem.IsNew = False
            Else
                libItem.pNode.RemoveAll()
            End If


            libItem.TechName = lItemRow.ITEMID
            libItem.Text = lItemRow.TEXT

            ' Retrieve technical name from the template element.
            ' This is the correct spelling becaus it must correpond to the code in the tempalte

            If FindWebLibItemByTechName(libItem.TechName) Is Nothing OrElse _
                Not FindWebLibItemByTechName(libItem.TechName).IsLocked Then
                If renderer IsNot Nothing Then
                    Log.Debug.Fail("NIY", "")
                Else
                    BExTrace.WriteLineADMIN("$UNKNOWN RENDERER DURING TEMPLATE LOAD: " & libItem.TechName & " - ", lItemRow.REN_NAME)
                    Log.Debug.Assert(Not renderer Is Nothing, "Renderer : " & lItemRow.REN_NAME & " not found", "")
                End If
            End If


        Next lItemRow

    End Function


    Public Shared Function NewLibItemFromString(ByVal iOldWebItem As WebLibItem, ByVal iItemRow As RZX2.RSDT_X_BITMHEAD, ByVal i_item_string As String) As WebLibItem
        Return DefInstance.iNewLibItemFromString(iOldWebItem, iItemRow, i_item_string)
    End Function

    Private Function iNewLibItemFromString(ByVal iOldWebItem As WebLibItem, ByVal iItemRow As RZX2.RSDT_X_BITMHEAD, ByVal i_item_string As String) As WebLibItem
        Dim lDoc As New BExXMLDoc
        Try
            ' Corrupt XML is logged with the object id and yields Nothing. Nothing is
            ' registered in that case.
            lDoc.LoadXml(i_item_string)
        Catch e As Exception
            Log.Debug.Exception("Library item " & iItemRow.OBJID & " is corrupted:" & i_item_string, e)
            Return Nothing
        End Try

        ' The new item is registered, or merged into an existing item with the same tech name.
        Return WebLibItemFactory.AssureRegisteredAndAligned(New WebLibItem(lDoc.DocumentElement, iItemRow.OBJID, Nothing))

    End Function


    Public Shared Function NewWebLibItemFromItemTag(ByVal iItemTag As System.Xml.XmlElement, ByVal iTechName As String, ByVal iText As String) As WebLibItem
        Dim item As WebLibItem
        ' Texts come from the current template only when one is open. Otherwise the item is
        ' built without them.
        If WebTemplateFactory.CurTemplate IsNot Nothing Then
            item = New WebLibItem(iTechName, iItemTag, WebTemplateFactory.CurTemplate.TemplateTexts)
        Else
            item = New WebLibItem(iTechName, iItemTag, Nothing)
        End If
        item.Text = iText

        ' Parameters are purged before the flags are set. The item is not registered here, and
        ' callers must register it if needed.
        PurgeNonReusableItemParameters(item.pNode)

        item.IsModified = True
        ' New and modified together mark an item that does not exist in storage yet.
        item.IsNew = True
        Return item
    End Function

    ''' <summary>
    ''' A cloned web item retains ALL parameters 
    ''' </summary>
    Friend Shared Function PurgeNonReusableItemParameters(ByVal iNode As System.Xml.XmlElement) As Integer
        Dim lRemoveChildrens As ArrayList = New ArrayList
        Dim childNode As Xml.XmlNode
        Dim returnvalue As Integer = 0
        ' Removals are only collected here and applied after the loop, so the child list is
        ' not changed while it is being enumerated.
        For Each childNode In iNode.ChildNodes

            If childNode.NodeType = Xml.XmlNodeType.Element Then
                If childNode.LocalName = "param" AndAlso _
                    childNode.NamespaceURI = BINamespaceManager.biuri Then
                    Dim paramName As String = DirectCast(childNode, System.Xml.XmlElement).GetAttribute("name")
                    Dim paramentry As WADcMetadata.ParamEntry = WADcMetadata.getParameter(paramName)
                    ' A param is dropped when the metadata has no entry for its name or marks
                    ' it with RWIPurge "X".
                    If paramentry Is Nothing OrElse paramentry.RWIPurge = "X" Then
                        lRemoveChildrens.Add(childNode)
                    End If
                Else
                    If childNode.LocalName = "data_provider" OrElse _
                            childNode.LocalName = "item" OrElse _
                            childNode.LocalName = "command" Then
                        ' Data providers, items and commands in the bisp namespace belong to a
                        ' single page and are never reused.
                        If childNode.NamespaceURI = BINamespaceManager.biuri Then
                            lRemoveChildrens.Add(childNode)
                            Continue For
                        End If
                    End If
                    If Not (isKnownNonHTMLNamespace(childNode.NamespaceURI) OrElse _
                        childNode.NodeType = Xml.XmlNodeType.Attribute) Then
                        lRemoveChildrens.Add(childNode)
                    End If
                End If
            End If
        Next childNode

        For Each childNode In lRemoveChildrens
            iNode.RemoveChild(childNode)
            returnvalue += 1
        Next
        ' Recursion runs only into the param elements that survived, so nested params of a
        ' removed param are not counted. The result is the total removed at every depth, e.g.
        ' 2 here plus 1 inside a kept param gives 3.
        For Each childNode In iNode.ChildNodes
            If childNode.NodeType = Xml.XmlNodeType.Element AndAlso _
                childNode.LocalName = "param" AndAlso _
                childNode.NamespaceURI = BINamespaceManager.biuri Then

                returnvalue += PurgeNonReusableItemParameters(CType(childNode, System.Xml.XmlElement))
            End If
        Next childNode
        Return returnvalue
    End Function

    Public Shared Function RemoveParamteresButKeepRWIPurgedParameters(ByVal iNode As System.Xml.XmlElement) As Boolean
        ' this code tries to sense this situation: a parameter is updated to bisp but it has it's RWIPurge at X
        ' if there are other fields with RWIPurge empty they have to be saved BUT purged!!
        ' this means FOR SURE chapter and property
        ' but how about other levels...? gui presentation category? there is no reason
        ' why a property should habve a RWI paramenter!!! (properties are not redefinable by the user)
        ' only one final configuration has to be left....
        Dim lRemoveChildrens As ArrayList = New ArrayList
        Dim childNode As Xml.XmlNode
        Dim returnvalue As Boolean = False

        For Each childNode In iNode.ChildNodes
            If childNode.NodeType = Xml.XmlNodeType.Element AndAlso _
                childNode.LocalName = "param" AndAlso _
                childNode.NamespaceURI = BINamespaceManager.biuri AndAlso _
                childNode.LocalName = "param" AndAlso _
                childNode.NamespaceURI = BINamespaceManager.biuri Then

                Dim paramName As String = DirectCast(childNode, System.Xml.XmlElement).GetAttribute("name")
                Dim paramentry As WADcMetadata.ParamEntry = WADcMetadata.getParameter(paramName)
                ' Params without the purge mark are removed unless a descendant still carries
                ' one. The True result from that descendant keeps the whole chain of parents.
                If paramentry Is Nothing OrElse paramentry.RWIPurge <> "X" Then
                    Dim hasPurgedDescendant As Boolean = RemoveParamteresButKeepRWIPurgedParameters(CType(childNode, System.Xml.XmlElement))
                    If Not hasPurgedDescendant Then
                        lRemoveChildrens.Add(childNode)
                    End If
                    returnvalue = returnvalue Or hasPurgedDescendant ' do not update the returnvalue anymore after it's true!
                Else
                    ' One purged param at any depth makes the result True for this node and
                    ' every ancestor.
                    returnvalue = True   ' this parameter must stay here...
                End If
            End If
        Next childNode

        For Each childNode In lRemoveChildrens
            iNode.RemoveChild(childNode)
        Next


        ' True means at least one RWIPurge "X" param remains somewhere below iNode.
        Return returnvalue
    End Function


    ''' <summary>
    ''' sorte web lib items by tech name
    ''' </summary>
    Public Shared Function getAllLibItems() As IList

        ' Handle the special case where no items are present in the table.
        If sAllLibItems Is Nothing OrElse sAllLibItems.Count = 0 Then
            ' An empty registry gives a new empty list, never Nothing.
            Return New ArrayList
        Else

            Dim lWebItems As New ArrayList(sAllLibItems.Count)
            Dim lTechnames As New ArrayList(sAllLibItems.Keys)


            ' Strings sort with the default comparer. For example, keys "B" and "A" give the
            ' items for "A" and then "B".
            lTechnames.Sort()
            Dim tech As String
            For Each tech In lTechnames
                lWebItems.Add(sAllLibItems(tech))
            Next

            Return lWebItems
        End If
    End Function

    Public Shared Function FindWebLibItemByTechName(ByVal iLibItemTechName As String) As WebLibItem
        ' Hashtable.ContainsKey throws when the name is Nothing.
        If Not sAllLibItems.ContainsKey(iLibItemTechName) Then
            Return Nothing
        Else
            Return DirectCast(sAllLibItems.Item(iLibItemTechName), WebLibItem)
        End If
    End Function

    Public Shared Function getMergedPreviousNode(ByVal litemel As System.Xml.XmlElement) As System.Xml.XmlElement
        If litemel Is Nothing Then Return Nothing

        Dim mdItemType As String
        Dim mdItem As Xml.XmlElement

        If litemel.HasAttribute("type") Then mdItemType = litemel.GetAttribute("type")

        mdItem = WADsMDItemMetaDataParameter.GetMDItem(mdItemType).getDefaultTree

        Dim litem As Xml.XmlElement = mdItem

        ' Items marked islibitem get the plain metadata default tree, with no library overlay.
        If litemel.HasAttribute("islibitem") Then Return litem

        If litemel.HasAttribute("webitem") Then
            Dim backrefli As WebLibItem = FindWebLibItemByTechName(litemel.GetAttribute("webitem"))
            ' the litems are not stored with mdtypes !? would not work with type changing new backwd compatibility concept
            If Not backrefli Is Nothing Then
                Dim backrefliType As String = ""
                Try
                    backrefliType = backrefli.pNode.GetAttribute("type")
                Catch ex As Exception
                    Log.Debug.Exception("Corrupted lib item? ", ex)
                End Try

                ' The library node is used only when its type equals the element's current
                ' type. Otherwise the default tree for that type is returned.
                If backrefliType = mdItemType Then
                    Dim lLibDoc As BExXMLDoc = New BExXMLDoc(backrefli.pNode)
                    litem = lLibDoc.DocumentElement
                    ' The library item's node is combined with the default tree of the same
                    ' metadata type.
                    WADsParameterOverride.OverlayParameterSet(litem, mdItem)
                End If
            End If
        End If
        Return litem
    End Function

    ''' <summary>
    ''' remove the library item
    ''' </summary>
    Public Shared Sub RemoveWebLibItem(ByVal iWebLibItem As WebLibItem)
        If sAllLibItems.ContainsKey(iWebLibItem.TechName) Then
            ' Raised while the item is still registered, so handlers can still look it up.
            RaiseEvent BeforeLibItemDelete(iWebLibItem)
            sAllLibItems.Remove(iWebLibItem.TechName)
            ' Only the name is passed, because the item is no longer in the registry.
            RaiseEvent AfterLibItemDelete(iWebLibItem.TechName)
        Else
            ' An unregistered item raises no events and leaves the registry unchanged.
            Log.Debug.Fail("Attempt to remove not present item !? ", "")
        End If
    End Sub

    ' If the web item with the specified technical name if it exists in the temlplate, return the item; otherwise, return nothing.
    Public Shared Function GetReusableWebItem(ByVal iTechnicalName As String) As WebLibItem
        ' An empty registry returns Nothing without searching.
        If sAllLibItems Is Nothing OrElse sAllLibItems.Count() = 0 Then
            Return Nothing
        Else
            Dim lTechnames As New ArrayList(sAllLibItems.Keys)
            lTechnames.Sort()
            Dim lTechname As String
            For Each lTechname In lTechnames
                ' This compares the item's current TechName, not the key. The first match in
                ' sorted key order wins.
                If DirectCast(sAllLibItems(lTechname), WebLibItem).TechName = iTechnicalName Then
                    Return DirectCast(sAllLibItems(lTechname), WebLibItem)
                End If
            Next
        End If
        Return Nothing

    End Function

End Class ' WebLibItemFactory
