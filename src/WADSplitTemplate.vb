' Keeps two views of one web template in step: an XML extracts document that holds item and
' data-provider definitions, and an MSHTML layout document whose elements carry each object's XML,
' encoded with EncStringUTF7, in a SAPBWPACK attribute. XMLToSplitTemplate turns template XML into
' the layout HTML text and the extracts, and builds the key table from the extracts' idptr
' elements. SplitTemplate2XML goes back the other way: it splices idptr contents into the HTML at
' comment markers and merges the result through transforms. In between, the nested ObjectKeyAccess
' table maps keys such as "item:NAME" to access pointers that hold the HTML id, the tag and the
' XML node. Rename, remove, inject and align operations keep that table, the extracts and the DOM
' consistent and raise removal events. XMLToSplitTemplate must run before lookups, and
' HTMLDocument must be assigned before any method that touches the DOM.
Option Strict On

#Region "Imports"

Imports System.Xml
Imports System.IO
Imports System.Text.RegularExpressions
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.common.BExTrace
Imports com.sap.bi.et.wad.metadata
Imports com.sap.bi.et.common.appl
Imports mshtml
Imports com.sap.bi.et.common.EscapingServices
Imports com.sap.bi.et.common.HTMLDOMServices
Imports com.sap.bi.et.common.BExFileServices
Imports com.sap.bi.et.wad.WADServices
Imports com.sap.bi.et.common
Imports com.sap.bi.et.wad.wadconst

#End Region


''' <summary>
''' Implementation of preliminary abstraction of AlternateTemplate Representation for Split Template
''' </summary>
Public Class WADSplitTemplate
    Implements IWADAlternativeTemplateRepresentation
    ''' <summary>
    ''' Attribute that holds an object's technical name; it is read from XML item and data-provider
    ''' nodes and mirrored onto the HTML layout elements.
    ''' </summary>
    Private Const cNameID As String = "name"
    ''' <summary>
    ''' Text snapshot of the body's innerHTML, taken each time HTMLDocument is assigned; AlignNodes
    ''' searches it as a plain substring for an id that getElementById fails to find before it
    ''' treats an item as missing.
    ''' </summary>
    Dim HTMLDocumentVerify$
 
    ''' <summary>
    ''' Key table linking extract nodes to HTML element ids; ExtractAccessPointers fills it, and
    ''' inject, rename, remove and align operations update it, so every DOM-touching method here
    ''' goes through it.
    ''' </summary>
    Private mObjectKeys As New ObjectKeyAccess
#Region "TemplateGuids"

    ''' <summary>
    ''' Element id probed by AlignNodes: while an element with this id exists in the layout
    ''' document, items whose own ids are not found are still logged as present and are not queued
    ''' for removal.
    ''' </summary>
    Const cIEHTMLELEMENT1 As String = "SAPBWEAABACAAA"
    Const cIEHTMLELEMENT2 As String = "SAPBWEAABACAAA"

#End Region
    ''' <summary>
    ''' Live layout DOM. Methods reach it through the HTMLDocument property and cast it to
    ''' IHTMLDocument3 to get getElementById.
    ''' </summary>
    Private mHTMLDocument As mshtml.IHTMLDocument2
    ''' <summary>
    ''' identifier whether to skip resize processing
    ''' </summary>
    ''' <remarks></remarks>
    Dim mSkip As Boolean = False

#Region "Events"
    ''' <summary>
    ''' item(s) removed 
    ''' </summary>
    ''' <remarks></remarks>
    Friend Event ItemsRemoved As IWADAlternativeTemplateRepresentation.ItemsRemovedEventHandler Implements IWADAlternativeTemplateRepresentation.ItemsRemoved

    ''' <summary>
    ''' Single Item removed
    ''' </summary>
    ''' <remarks></remarks>
    Friend Event ItemRemoved As IWADAlternativeTemplateRepresentation.ItemRemovedEventHandler Implements IWADAlternativeTemplateRepresentation.ItemRemoved

    ''' <summary>
    ''' data providers all removed (One event for all if multiple removed)
    ''' </summary>
    ''' <remarks></remarks>
    Friend Event DataprovidersRemoved As IWADAlternativeTemplateRepresentation.DataprovidersRemovedEventHandler Implements IWADAlternativeTemplateRepresentation.DataprovidersRemoved

    ''' <summary>
    ''' a datasource has been removed
    ''' </summary>
    ''' <remarks></remarks>
    Friend Event DataproviderRemoved As IWADAlternativeTemplateRepresentation.DataproviderRemovedEventHandler Implements IWADAlternativeTemplateRepresentation.DataproviderRemoved
#End Region
    ''' <summary>
    ''' Controls where InjectandAssignItem places new nodes. While True, each new item goes straight
    ''' under the extracts document element, keeping its packed XML unchanged. When False, it goes
    ''' under the enclosing parent item found through the HTML ancestors, and it is given a
    ''' generated name and transformed first.
    ''' </summary>
    Private mAlwaysInsertOnTop As Boolean = True
    ''' <summary>
    ''' Change of templatep parameters has occured
    ''' </summary>
    ''' <remarks></remarks>
    Public Event SplitTemplateChangedSplit As IWADAlternativeTemplateRepresentation.SplitTemplateChangedSplitEventHandler Implements IWADAlternativeTemplateRepresentation.SplitTemplateChangedSplit

#Region "Data Declarations"
    ''' <summary>
    ''' HTML Transcription of template
    ''' </summary>
    ''' <remarks></remarks>
    Protected oHTMLText As String

    ''' <summary>
    ''' Source XML data
    ''' </summary>
    ''' <remarks></remarks>
    Private mExtracts As BExXMLDoc

    ''' <summary>
    ''' HTMLText is always synchronous with template HTML attribute....
    ''' </summary>
    ''' <remarks></remarks>
    Dim mLastParsedHTML As String
#End Region

    ''' <summary>
    ''' Hands out the extracts document object itself, so callers that edit it change the very state
    ''' this class uses for its lookups.
    ''' </summary>
    Public ReadOnly Property BIXML() As com.sap.bi.et.common.BExXMLServices.BExXMLDoc Implements IWADAlternativeTemplateRepresentation.BIXML
        Get
            Return Extracts
        End Get
    End Property

    ''' <summary>
    ''' Resolves an item by key. TEMPLATE_PARAMETERS skips the key table. Otherwise a pointer under
    ''' "item:" + key with a node yields that node, unwrapped from any idptr or PACKIT wrapper by
    ''' AccessPtrToXMLNode. A node-less pointer mastered in HTML yields Nothing. With no pointer at
    ''' all, or a node-less pointer mastered in the extracts, the method falls back to a search on
    ''' the type attribute. For example, GetItem("T1") with a pointer whose pNode is an idptr
    ''' returns the first bi element inside it.
    ''' </summary>
    Public Function GetItem(ByVal iKey As String) As XmlElement Implements IWADAlternativeTemplateRepresentation.GetItem
        If iKey = "TEMPLATE_PARAMETERS" _
            Or iKey = "TEMPLATE_PARAMETERS" Then
            ' Template parameters are found by type anywhere in the extracts; the first match in
            ' document order wins.
            Return CType(Me.Extracts.SelectSingleNode("//" + BINamespaceManager.biprefix + ":item[@type='TEMPLATE_PARAMETERS']", BINamespaceManager.xmlnsmgr), XmlElement)
        End If
        Dim lAP As ObjectKeyAccess.AccessPtr = mObjectKeys.getAccessPtr("item:" + iKey)

        If Not lAP Is Nothing Then
            If Not lAP.pNode Is Nothing Then
                Return ObjectKeyAccess.AccessPtrToXMLNode(lAP)
            ElseIf lAP.ObjectMasterLocation = ObjectKeyAccess.AccessPtr.EnumMasterLocation.InExtracts Then
                ' Logs only; execution continues to the type-based search at the end of the
                ' function.
                Log.Debug.Fail("unassigned object?", "")
                Log.Push("should not happen")
            Else
                Return Nothing
            End If
        End If

        ' This fallback matches the key against the type attribute, not the name, and yields
        ' Nothing when no element matches.
        Return CType(Me.Extracts.SelectSingleNode("//" + BINamespaceManager.biprefix + ":item[@type='" + iKey + "']", BINamespaceManager.xmlnsmgr), XmlElement)
    End Function
    ''' <summary>
    ''' Retieve data providers from Extracts
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getDataProviders() As System.Xml.XmlNodeList
        ' Returns every data_provider element at any depth of the extracts, or Nothing if
        ' XMLToSplitTemplate has not yet built them.
        Log.Debug.Assert(Me.Extracts IsNot Nothing, "No information provided", "")
        If Me.Extracts Is Nothing Then Return Nothing
        Return Extracts.SelectNodes("//" + BINamespaceManager.biprefix + ":data_provider", BINamespaceManager.xmlnsmgr)
    End Function


    ''' <summary>
    ''' Reads the SAPBWPACK attribute of the element with the given id and decodes it back to an XML
    ''' string; the element must exist in the current layout document.
    ''' </summary>
    Private Function GetHTMLIDxml(ByVal iid As String) As String
        Return DecStringUTF7(CStr(CType(CType(HTMLDocument, mshtml.IHTMLDocument3).getElementById(iid).getAttribute("SAPBWPACK", 0), mshtml.IHTMLDOMAttribute).nodeValue))
    End Function

    ''' <summary>
    ''' No locking is done by this representation; callers always get Nothing.
    ''' </summary>
    Public Function GetItemLocking(ByVal iKey As String) As System.Xml.XmlElement Implements IWADAlternativeTemplateRepresentation.GetItemLocking
        Return Nothing
    End Function

    ''' <summary>
    ''' No-op, since GetItemLocking never hands out a lock to release.
    ''' </summary>
    Private Sub UnLockItem(ByVal iXMLNode As System.Xml.XmlElement) Implements IWADAlternativeTemplateRepresentation.UnLockItem
    End Sub

    ''' <summary>
    ''' No-op, for the same reason as UnLockItem.
    ''' </summary>
    Private Sub UnLockItemUpdating(ByVal iXMLNode As System.Xml.XmlElement) Implements IWADAlternativeTemplateRepresentation.UnLockItemUpdating
    End Sub
    ''' <summary>
    ''' Renames in a fixed order. The XML node's name is set first. Then the pointer is looked up
    ''' under the old key, and it is moved to the new key, either through the layout element (which
    ''' is also repacked) or directly. Last, the key attributes on the pointer node are rewritten.
    ''' For example, renaming item TABLE_1 to TABLE_2 moves the pointer from "item:TABLE_1" to
    ''' "item:TABLE_2".
    ''' </summary>
    Private Sub renameItem(ByVal iMItemNode As System.Xml.XmlElement, ByVal iNewTechName As String, ByVal iOldTechName As String) Implements IWADAlternativeTemplateRepresentation.renameItem
        Log.Push("$RenameItem: " + iOldTechName + " -> " + iNewTechName)
        'update  XMLnode  first
        If iMItemNode.GetAttribute(cNameID) <> iNewTechName Then
            ' The owner document's mass-update flag is saved and raised for the attribute change,
            ' then restored to its previous value, so a caller's own bulk update is not ended
            ' here.
            Dim bMassUpdate As Boolean = False
            If TypeOf iMItemNode.OwnerDocument Is BExXMLDoc Then
                bMassUpdate = CType(iMItemNode.OwnerDocument, BExXMLDoc).MassUpdateInProgress
                CType(iMItemNode.OwnerDocument, BExXMLDoc).MassUpdateInProgress = True

            End If
            iMItemNode.SetAttribute(cNameID, iNewTechName)
            If TypeOf iMItemNode.OwnerDocument Is BExXMLDoc Then
                CType(iMItemNode.OwnerDocument, BExXMLDoc).MassUpdateInProgress = bMassUpdate
            End If

        End If

        ' The pointer must still sit under the old key. If it is missing, both branches below only
        ' log and return, leaving the XML node already renamed.
        Dim lap As ObjectKeyAccess.AccessPtr = mObjectKeys.getAccessPtr("item:" + iOldTechName)
        If lap Is Nothing Then
            lap = mObjectKeys.getAccessPtr("item:" + iNewTechName)
            If Not lap Is Nothing Then
                Log.Debug.Fail("$Rename called multiple/nonqunique? target key already present! " + iNewTechName + "(Old=" + iOldTechName + ")", "")
            Else
                Log.Debug.Fail("$Unable to obtain item with old name " + iOldTechName, "")
            End If
            Return
        End If
        Dim lIHTMLElement As mshtml.IHTMLElement = Nothing
        ' An empty HTMLID means the object has no layout element, so only the table is rekeyed.
        If lap.HTMLID <> String.Empty Then
            lIHTMLElement = CType(HTMLDocument, mshtml.IHTMLDocument3).getElementById(lap.HTMLID)
        End If
        If lIHTMLElement IsNot Nothing Then
            ' This call repacks the renamed XML into the element and moves the pointer found by
            ' the element's id to the new key, so the separate updateObjectKey in the Else branch
            ' is only needed when no element exists.
            UpdateItemAfterInjectionReturningKey(iMItemNode, lIHTMLElement)

        Else
            mObjectKeys.updateObjectKey(lap, "item:" + iOldTechName, "item:" + iNewTechName)
        End If

        Dim bMassUpdate2 As Boolean = False
        If TypeOf iMItemNode.OwnerDocument Is BExXMLDoc Then
            bMassUpdate2 = CType(iMItemNode.OwnerDocument, BExXMLDoc).MassUpdateInProgress
            CType(iMItemNode.OwnerDocument, BExXMLDoc).MassUpdateInProgress = True

        End If

        ' The pointer node, typically the idptr wrapper, stores the key as localname:name.
        ' pTrueNode splits that key to find the named child, so without this update it would no
        ' longer find the renamed node.
        lap.pNode.SetAttribute("key", iMItemNode.LocalName + ":" + iNewTechName)
        If Not lap.pNode.FirstChild Is Nothing Then
            ' An img or div directly under the wrapper mirrors the same key attribute and is kept
            ' in step.
            If lap.pNode.FirstChild.LocalName = "img" OrElse lap.pNode.FirstChild.LocalName = "div" Then
                CType(lap.pNode.FirstChild, XmlElement).SetAttribute("key", iMItemNode.LocalName + ":" + iNewTechName)
            End If
        End If

        If TypeOf iMItemNode.OwnerDocument Is BExXMLDoc Then
            CType(iMItemNode.OwnerDocument, BExXMLDoc).MassUpdateInProgress = bMassUpdate2
        End If

    End Sub

    ''' <summary>
    ''' Deletes an object from the extracts and the layout. It returns False only when the name
    ''' contains "?", in which case the user is told and nothing is changed. Otherwise it detaches
    ''' the node, then removes any layout element, the table entry and an empty idptr wrapper, and
    ''' returns True. If no pointer is found, it still returns True, with only the XML node removed.
    ''' </summary>
    Private Function removeMItem(ByVal iMItemNode As System.Xml.XmlElement) As Boolean Implements IWADAlternativeTemplateRepresentation.removeMItem
        Log.Push("$Remove MItem: " + iMItemNode.OuterXml)
        Dim lName As String = iMItemNode.GetAttribute(cNameID)

        'fix for wrong names (not aligned correctly)
        If lName.IndexOf("?") > -1 Then
            Message.MsgBox( _
            WADR3Text.WADText("697", "This Web Item or Data Provider cannot be removed, because its name is incorrect.") + vbCrLf + _
            WADR3Text.WADText("698", "Please corect the name in XHTML view."), _
            MsgBoxStyle.OkOnly, Nothing)
            Return False
        End If
        Dim bMassUpdate As Boolean = False
        Dim lXMLDoc As BExXMLDoc = Nothing
        If TypeOf iMItemNode.OwnerDocument Is BExXMLDoc Then
            lXMLDoc = CType(iMItemNode.OwnerDocument, BExXMLDoc)
            bMassUpdate = lXMLDoc.MassUpdateInProgress
            lXMLDoc.MassUpdateInProgress = True

        End If

        ' The parent is captured before removal because ParentNode is Nothing once the node is
        ' detached; it is needed below to drop an idptr wrapper.
        Dim lParent As XmlElement = CType(iMItemNode.ParentNode, XmlElement)
        iMItemNode.ParentNode.RemoveChild(iMItemNode)
        If Not lXMLDoc Is Nothing Then lXMLDoc.MassUpdateInProgress = bMassUpdate
        ' The key is built from the element's local name, so a data_provider named DP_1 is looked
        ' up as "data_provider:DP_1" and an item as "item:NAME".
        Dim lap As ObjectKeyAccess.AccessPtr = mObjectKeys.getAccessPtr(iMItemNode.LocalName + ":" + lName)
        If lap Is Nothing Then
            ' This second lookup only decides whether to log; both paths return True with the XML
            ' node already gone.
            lap = mObjectKeys.getAccessPtr("data_provider:" + lName)
            If Not lap Is Nothing Then
                Log.Debug.Fail("$ Attempt to remove unknown mitem! " + lName, "")
            End If

            Return True
        End If
        If lap.HTMLID <> String.Empty Then
            Dim lIHTMLElement As mshtml.IHTMLElement
            lIHTMLElement = CType(HTMLDocument, mshtml.IHTMLDocument3).getElementById(lap.HTMLID)
            If Not lIHTMLElement Is Nothing Then
                ' Removes the layout element through its DOM node interface from whatever parent
                ' holds it.
                CType(lIHTMLElement, IHTMLDOMNode).parentNode.removeChild(CType(lIHTMLElement, IHTMLDOMNode))
            End If
        End If
        mObjectKeys.Remove(lap.ObjectKey)
        ' Once its content has been removed, an idptr wrapper would otherwise stay behind in the
        ' extracts; ExtractAccessPointers creates a pointer for every idptr, and SplitTemplate2XML
        ' splices idptr contents into the HTML by id.
        If lParent.LocalName = "idptr" Then
            Log.Debug.Assert(lParent.ChildNodes.Count = 0, "No information provided", "") 'must be empty and therefore never present in broken object situation
            Log.Debug.Assert(lParent.GetAttribute("id") = lap.HTMLID, "No information provided", "") 'Must be identical, since object layoutpanel was up until now alive! calling contextmenu!
            lParent.ParentNode.RemoveChild(lParent) 'not necessary for soft delete : enables resurecction, but should no exist, since no pNode
        End If
        Return True
    End Function

    ''' <summary>
    ''' Replaces the packed XML on an object's layout element with iXMLNode's markup. The extracts
    ''' node and the key table are left unchanged. Nothing happens when the pointer has no HTML id
    ''' or its element is absent, and a missing pointer is logged only when a node was supplied.
    ''' </summary>
    Public Sub OverwriteItem(ByVal iXMLNode As System.Xml.XmlElement, ByVal iKey As String) Implements IWADAlternativeTemplateRepresentation.OverwriteItem
        Log.Push("$OverwriteItem " + iKey)
        Dim lAccessPtr As ObjectKeyAccess.AccessPtr = mObjectKeys.getAccessPtr("item:" + iKey)
        If lAccessPtr Is Nothing Then
            If Not iXMLNode Is Nothing Then

                Log.Debug.Fail("$Unable to obtain item " + iKey, "")
            End If
        Else
            If lAccessPtr.HTMLID <> String.Empty Then
                If Not HTMLDocument Is Nothing Then
                    Dim lIHTMLElement As mshtml.IHTMLElement
                    lIHTMLElement = CType(HTMLDocument, mshtml.IHTMLDocument3).getElementById(lAccessPtr.HTMLID)
                    If Not lIHTMLElement Is Nothing Then
                        Dim lStr As String

                        lStr = EncStringUTF7(iXMLNode.OuterXml)
                        ' In MSHTML setAttribute, the flag 1 asks for a case-sensitive attribute
                        ' match; reads in this class pass 0, which is case-insensitive.
                        lIHTMLElement.setAttribute("SAPBWPACK", lStr, 1)
                    End If
                Else
                    Log.Trace.Fail("HTMLDocument is Nothing", "")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes a new size onto an item's layout element and regenerates layout images up the tree. A
    ''' negative value leaves that dimension unchanged, so ResizeItem("C1", 400, -1) sets width,
    ''' owidth and style width to 400 and leaves the height alone. Elements for which isWithinTnT
    ''' returns True are skipped entirely.
    ''' </summary>
    Public Sub ResizeItem(ByVal iKey As String, ByVal iNewWidth As Integer, ByVal iNewHeight As Integer) Implements IWADAlternativeTemplateRepresentation.ResizeItem
        ' Values are appended without separators, so the example above logs "C1400-1".
        Log.Push("$Resize Item  " + iKey + iNewWidth.ToString + iNewHeight.ToString)

        Dim lAccessPtr As ObjectKeyAccess.AccessPtr = mObjectKeys.getAccessPtr("item:" + iKey)
        If lAccessPtr Is Nothing Then

            Log.Debug.Fail("$Unable to obtain item " + iKey, "")
        Else
            If lAccessPtr.HTMLID <> String.Empty Then
                If Not HTMLDocument Is Nothing Then
                    Dim lIHTMLElement As mshtml.IHTMLElement
                    lIHTMLElement = CType(HTMLDocument, mshtml.IHTMLDocument3).getElementById(lAccessPtr.HTMLID)
                    If Not lIHTMLElement Is Nothing Then
                        If Not isWithinTnT(lIHTMLElement) Then
                            If iNewWidth >= 0 Then
                                SetAttributeSafeString(lIHTMLElement, "width", iNewWidth.ToString)
                                ' The owidth and oheight attributes receive the same values as
                                ' width and height.
                                SetAttributeSafeString(lIHTMLElement, "owidth", iNewWidth.ToString)
                                lIHTMLElement.style.width = iNewWidth
                            End If
                            If iNewHeight >= 0 Then
                                SetAttributeSafeString(lIHTMLElement, "height", iNewHeight.ToString)
                                SetAttributeSafeString(lIHTMLElement, "oheight", iNewHeight.ToString)
                                lIHTMLElement.style.height = iNewHeight
                            End If

                            ' A new layout image is made only when at least one dimension was set,
                            ' and the parents are resized only when MakeLayoutImage reports True.
                            If (iNewHeight >= 0 OrElse iNewWidth >= 0) AndAlso WADPreviewImageGeneration.MakeLayoutImage(lIHTMLElement, True, False) Then
                                ResizeParentRecursive(lIHTMLElement)
                            End If
                        End If
                    Else
                        Log.Trace.Fail("lel is Nothing", "")
                    End If
                Else
                    Log.Trace.Fail("mHTMLDocument is Nothing", "")
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' ResizeParent
    ''' </summary>
    ''' <param name="iElement"></param>
    ''' <remarks></remarks>
    Sub ResizeParentRecursive(ByVal iElement As mshtml.IHTMLElement) Implements IWADAlternativeTemplateRepresentation.ResizeParentRecursive
        ' Walks up the layout tree together with ResizeParentRecursiveOuter. An img passes
        ' straight to its parent, while a div first regenerates its own layout image. The walk
        ' stops at a Nothing parent, at any element that is neither img nor div, when mSkip is
        ' True, or on an exception, which is logged.
        If mSkip Then Exit Sub
        If iElement Is Nothing Then Exit Sub
        Try
            If TypeOf iElement Is IHTMLImgElement Then
                ResizeParentRecursiveOuter(CType(CType(iElement, IHTMLDOMNode).parentNode, IHTMLElement))
            ElseIf TypeOf iElement Is IHTMLDivElement Then
                WADPreviewImageGeneration.MakeLayoutImage(iElement, True, False)
                ResizeParentRecursiveOuter(CType(CType(iElement, IHTMLDOMNode).parentNode, IHTMLElement))
            End If
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try

    End Sub
    ''' <summary>
    ''' ResizeParent
    ''' </summary>
    ''' <param name="iElement"></param>
    ''' <remarks></remarks>
    Sub ResizeParentRecursiveOuter(ByVal iElement As mshtml.IHTMLElement)

        ' Counterpart of ResizeParentRecursive. An img passes its parent back to it, while a div
        ' continues upward only if regenerating its layout image reports True, which bounds the
        ' walk when an image does not change.
        If iElement Is Nothing Then Exit Sub
        Try
            If TypeOf iElement Is IHTMLImgElement Then
                ResizeParentRecursive(CType(CType(iElement, IHTMLDOMNode).parentNode, IHTMLElement))
            ElseIf TypeOf iElement Is IHTMLDivElement Then
                If WADPreviewImageGeneration.MakeLayoutImage(iElement, True, False) Then
                    ResizeParentRecursive(CType(CType(iElement, IHTMLDOMNode).parentNode, IHTMLElement))
                End If
            End If
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try

    End Sub


    ''' <summary>
    ''' test whether object is named...
    ''' </summary>
    ''' <param name="iEl"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Shared Function isWithinTnT(ByVal iEl As mshtml.IHTMLElement) As Boolean
        ' Delegates to WADPreviewImageGeneration.isWithinTnT; ResizeItem uses the result to leave
        ' such elements unsized.
        Return WADPreviewImageGeneration.isWithinTnT(iEl)
    End Function

#Region "Properties"

    ''' <summary>
    ''' Builds a flat listing under a BIOBJECTS root, with one item or data_provider element per
    ''' table entry; name and type are copied from the resolved node. An item of type X gets icongif
    ''' "MDITEM/X/X_ICON.gif", and a data provider "MDITEM/X/X.gif". Commands and scripts are
    ''' skipped, unknown types are logged, and only the non-hierarchical form is asserted.
    ''' </summary>
    Public Function GetItemListDoc(ByVal iHierarchical As Boolean) As System.Xml.XmlDocument Implements IWADAlternativeTemplateRepresentation.GetItemListDoc
        Log.Debug.Assert(Not iHierarchical, "NIY", "")
        Dim lRDoc As XmlDocument = New BExXMLServices.BExXMLDoc()

        ' The root declares the bi prefix for biuri, so the elements created below with that
        ' namespace serialize with the same prefix.
        lRDoc.LoadXml("<" + BINamespaceManager.biprefix + ":BIOBJECTS schematypesfn='SchemaTypes.xml' CONTEXTBWURI='' xmlns:" + BINamespaceManager.biprefix + "='" + BINamespaceManager.biuri + "'  />")

        For Each lKey As String In mObjectKeys.mAccessTable.Keys
            Dim lAP As ObjectKeyAccess.AccessPtr = mObjectKeys.getAccessPtr(lKey)
            Dim lNewNode As XmlElement
            Select Case lAP.ObjectType
                Case ObjectKeyAccess.EnumObjectType.ITEM
                    lNewNode = lRDoc.CreateElement(BINamespaceManager.biprefix, "item", BINamespaceManager.biuri)
                    lRDoc.DocumentElement.AppendChild(lNewNode)
                    ' pTrueNode resolves an idptr wrapper to the named definition inside it, so
                    ' name and type come from the real element and not from the wrapper.
                    lNewNode.SetAttribute(cNameID, lAP.pTrueNode.GetAttribute(cNameID))
                    Dim lTypeAttr As String = lAP.pTrueNode.GetAttribute("type")
                    lNewNode.SetAttribute("type", lTypeAttr)
                    lNewNode.SetAttribute("icongif", "MDITEM/" + lTypeAttr + "/" + lTypeAttr + "_ICON.gif")
                Case ObjectKeyAccess.EnumObjectType.DATA_PROVIDER
                    lNewNode = lRDoc.CreateElement(BINamespaceManager.biprefix, "data_provider", BINamespaceManager.biuri)
                    lRDoc.DocumentElement.AppendChild(lNewNode)
                    lNewNode.SetAttribute(cNameID, lAP.pTrueNode.GetAttribute(cNameID))
                    Dim lTypeAttr As String = lAP.pTrueNode.GetAttribute("type")
                    lNewNode.SetAttribute("type", lTypeAttr)
                    lNewNode.SetAttribute("icongif", "MDITEM/" + lTypeAttr + "/" + lTypeAttr + ".gif")
                Case ObjectKeyAccess.EnumObjectType.UNKNOWN
                    Log.Trace.Fail("Unknown Object Type !!! ", "")
                Case ObjectKeyAccess.EnumObjectType.COMMAND
                Case ObjectKeyAccess.EnumObjectType.SCRIPT
                Case Else
                    Log.Trace.Fail("Unknown Object Type !!! ", "")
            End Select
        Next
        Return lRDoc

    End Function

    ''' <summary>
    ''' Reconciles the key table with the live DOM. Items and data providers that have an id and a
    ''' tag but no matching element are queued, then the queued pointers, their XML nodes and their
    ''' table entries are removed. ItemRemoved is raised per item, then ItemsRemoved once;
    ''' DataproviderRemoved is raised per data provider, then DataprovidersRemoved once. Removals
    ''' are collected first because removing entries from the collection while enumerating its keys
    ''' would break the enumeration.
    ''' </summary>
    Public Sub AlignNodes()
        Dim lRemovals As ArrayList = Nothing
        Dim lDPRemovals As ArrayList

        ' The directory is used only for the HTML dumps written under verbose tracing.
        Dim ldirname As String = GetUniqueTraceDir("AlignNodes")

        ' Counts every pointer visited, including types that are not checked, and prefixes each
        ' dump file name, so the numbers in a dump directory can have gaps.
        Dim lNumb As Integer = 1
        Dim lName As String
        Dim lMItemKey As String
        If BExTrace.TrcApp.TraceVerbose Then
            Try
                StringToFile(ldirname + "\" + "0_INITIAL.html", CType(Me.HTMLDocument, mshtml.IHTMLDocument3).documentElement.outerHTML)
            Catch ex As Exception
                Log.Debug.Exception(ex, Nothing)

            End Try
        End If

        For Each lKey As String In mObjectKeys.mAccessTable.Keys
            Dim lAP As ObjectKeyAccess.AccessPtr = mObjectKeys.getAccessPtr(lKey)
            Select Case lAP.ObjectType
                Case ObjectKeyAccess.EnumObjectType.ITEM
                    ' Pointers without an HTML id or tag are never checked and so never removed
                    ' here; template parameters registered by injectMDItem have an empty tag.
                    If lAP.HTMLID <> String.Empty AndAlso lAP.HTMLTag <> String.Empty Then
                        If Not HTMLDocument Is Nothing Then
                            If Not CType(HTMLDocument, mshtml.IHTMLDocument3).getElementById(lAP.HTMLID) Is Nothing Then
                                Log.Push(Log.Level.Debug1, " present: " + lAP.HTMLID + " - " + lAP.ObjectKey + " " + lAP.ObjectMasterLocation.ToString, Nothing)
                            Else
                                If Not CType(HTMLDocument, mshtml.IHTMLDocument3).getElementById(cIEHTMLELEMENT1) Is Nothing Then
                                    Log.Push(Log.Level.Debug1, " present: " + lAP.HTMLID + " - " + lAP.ObjectKey + " " + lAP.ObjectMasterLocation.ToString, Nothing)
                                ElseIf HTMLDocumentVerify.Contains(lAP.HTMLID) Then
                                    Log.Push(Log.Level.Debug1, " present: " + lAP.HTMLID + " - " + lAP.ObjectKey + " " + lAP.ObjectMasterLocation.ToString, Nothing)
                                Else
                                    Log.Push(Log.Level.Debug1, " Missing? " + lAP.HTMLID + " - " + lAP.ObjectKey + " " + lAP.ObjectMasterLocation.ToString, Nothing)
                                    If BExTrace.TrcApp.TraceVerbose Then
                                        Try
                                            ' Colons in the id become underscores in the dump
                                            ' name, so id "SAPBWID:item:G" on the third pointer
                                            ' gives "3_SAPBWID_item_G.html".
                                            StringToFile(ldirname + "\" + CStr(lNumb) + "_" + lAP.HTMLID.Replace(":", "_") + ".html", CType(Me.HTMLDocument, mshtml.IHTMLDocument3).documentElement.outerHTML)
                                        Catch ex As Exception
                                            Log.Debug.Exception(ex, Nothing)

                                        End Try
                                    End If
                                    If lRemovals Is Nothing Then lRemovals = New ArrayList
                                    lRemovals.Add(lAP)
                                End If
                            End If
                        Else
                            Log.Trace.Fail("HTMLDocument is Nothing", "")
                        End If
                    End If

                Case ObjectKeyAccess.EnumObjectType.DATA_PROVIDER
                    ' Data providers get no fallback checks: a provider is queued as soon as
                    ' getElementById misses, and none is checked when HTMLDocument is Nothing.
                    If lAP.HTMLID <> String.Empty AndAlso lAP.HTMLTag <> String.Empty Then

                        If Not HTMLDocument Is Nothing Then
                            If Not CType(HTMLDocument, mshtml.IHTMLDocument3).getElementById(lAP.HTMLID) Is Nothing Then
                                Log.Push(Log.Level.Debug1, " present: " + lAP.HTMLID + " - " + lAP.ObjectKey + " " + lAP.ObjectMasterLocation.ToString, Nothing)
                            Else
                                If lDPRemovals Is Nothing Then lDPRemovals = New ArrayList
                                lDPRemovals.Add(lAP)
                            End If
                        End If
                    End If
            End Select
            lNumb += 1
        Next
        ' An exception while removing items stops the remaining item removals and the ItemsRemoved
        ' event, but the data-provider pass below still runs.
        Try
            If Not lRemovals Is Nothing Then
                Dim lPTR As ObjectKeyAccess.AccessPtr
                For Each lPTR In lRemovals
                    mObjectKeys.Remove(lPTR.ObjectKey)
                    If Not lPTR.pNode Is Nothing Then
                        lPTR.pNode.ParentNode.RemoveChild(lPTR.pNode)
                        ' The name is read after detaching; a detached element keeps its
                        ' attributes.
                        lName = lPTR.pNode.GetAttribute(cNameID)
                    End If

                    ' Falls back to the key attribute: "item:TABLE_1" gives Substring(5) =
                    ' "TABLE_1", and "item:" alone gives an empty name.
                    If lName Is Nothing OrElse lName.Equals(String.Empty) Then
                        'fallback to ITEM KEY
                        lMItemKey = lPTR.pNode.GetAttribute("key")
                        If Not lMItemKey Is Nothing AndAlso Not lMItemKey.Equals(String.Empty) AndAlso _
                        lMItemKey.StartsWith("item:") AndAlso _
                        lMItemKey.Length >= 5 Then

                            lName = lMItemKey.Substring(5, lMItemKey.Length - 5)
                        End If
                    End If
                    RaiseEvent ItemRemoved(lName)

                    ' Drops the pointer's reference to the detached node.
                    lPTR.pNode = Nothing
                Next

                RaiseEvent ItemsRemoved()


            End If
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
        End Try

        If Not lDPRemovals Is Nothing Then

            For Each lPTR As ObjectKeyAccess.AccessPtr In lDPRemovals
                mObjectKeys.Remove(lPTR.ObjectKey)
                If Not lPTR.pNode Is Nothing Then
                    lPTR.pNode.ParentNode.RemoveChild(lPTR.pNode)
                    lName = lPTR.pNode.GetAttribute(cNameID)
                End If

                If lName Is Nothing OrElse lName.Equals(String.Empty) Then
                    'fallback to ITEM KEY
                    lMItemKey = lPTR.pNode.GetAttribute("key")
                    If Not lMItemKey Is Nothing AndAlso Not lMItemKey.Equals(String.Empty) AndAlso _
                    lMItemKey.StartsWith("data_provider:") AndAlso _
                    lMItemKey.Length >= 14 Then

                        ' "data_provider:" is 14 characters long, so "data_provider:DP_1" yields
                        ' "DP_1".
                        lName = lMItemKey.Substring(14, lMItemKey.Length - 14)
                    End If
                End If
                RaiseEvent DataproviderRemoved(lName)
                lPTR.pNode = Nothing
            Next
            RaiseEvent DataprovidersRemoved()
        End If

    End Sub
#End Region
    ''' <summary>
    ''' Senseless - this is correct for longDesc attribute, but the custom attribute
    ''' is SAPBWPACK in anyway capital !!!!!
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function RetrieveBiXmlDp(ByVal iImg As mshtml.IHTMLElement) As XmlElement

        ' Returns the root of the packed XML stored on a layout element, or Nothing when the
        ' attribute is absent, which MSHTML can report as Nothing or as DBNull.
        Dim lval As Object = iImg.getAttribute("SAPBWPACK", 0)

        If lval Is Nothing Then Return Nothing
        If TypeOf (lval) Is System.DBNull Then Return Nothing
        Dim lobjectstring As String = DecStringUTF7(CType(iImg.getAttribute("SAPBWPACK", 0), String))
        Dim lIDDoc As New BExXMLDoc

        ' The decoded string is loaded with namespaces forced, which replaces the empty document
        ' created above.
        lIDDoc = WADServices.WADsBIXDoc.LoadXMLForcingNamespaces(lobjectstring, Nothing)

        Return lIDDoc.DocumentElement

    End Function
    ''' <summary>
    ''' obsolet - Should never be touched in Sheet only Template.
    ''' </summary>
    ''' <param name="iImg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ContainsPointerForObject(ByVal iImg As IHTMLElement) As Boolean
        ' Only logs a failure and returns the default, False.
        Log.Debug.Fail("implemneted, but did not work as designed.. objects are not deleted from layout any more..", "")
    End Function

    Public Function ContainsObject(ByVal iImg As IHTMLElement, ByVal iCheckParent As Boolean) As Boolean
        ' Only logs a failure and returns the default, False.
        Log.Debug.Fail("implemneted, but did not work as designed.. objects are not deleted from layout any more..", "")
    End Function

    ''' <summary>
    ''' JUSTSTUB
    ''' </summary>
    ''' <param name="iImg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RepositionObject(ByVal iImg As IHTMLElement) As System.Xml.XmlElement
    End Function

    ''' <summary>
    ''' Registers a newly placed layout element as an item. It decodes the element's packed XML,
    ''' picks a parent in the extracts, imports the XML there as the first child, and gives it a
    ''' fresh GUID as its name. It then creates a pointer keyed "item:" + GUID with HTML id
    ''' "SAPBWID:item:" + GUID, mastered in the extracts, and stamps that id on the element. It
    ''' returns the new node, or Nothing after logging an exception.
    ''' </summary>
    Public Function InjectandAssignItem(ByVal iImg As IHTMLElement) As System.Xml.XmlElement
        Try

            Dim lobjectstring As String = DecStringUTF7(CStr(iImg.getAttribute("SAPBWPACK", 0)))
            Dim lBIXML As System.Xml.XmlDocument = New BExXMLServices.BExXMLDoc()

            lBIXML = WADServices.WADsBIXDoc.LoadXMLForcingNamespaces(lobjectstring, Nothing)

            Dim lXREF As String = Nothing
            ' Fills lXREF with an XPath to the nearest ancestor div carrying packed XML, or leaves
            ' it Nothing.
            GetFirstParentItemOrNothing(iImg, lXREF)
            Dim lNList As XmlNodeList = Nothing
            If Not lXREF Is Nothing Then
                lNList = Me.Extracts.DocumentElement.SelectNodes(lXREF, BINamespaceManager.xmlnsmgr)
            End If
            Dim lParentNode As XmlNode = Nothing


            ' Parent choice: the document element while mAlwaysInsertOnTop is True or nothing
            ' matched, the single match when there is exactly one, and the document element again,
            ' with a logged failure, when several items share that type and name.
            If mAlwaysInsertOnTop OrElse lNList Is Nothing OrElse lNList.Count = 0 Then
                lParentNode = Me.Extracts.DocumentElement
            ElseIf lNList.Count = 1 Then
                lParentNode = Me.Extracts.DocumentElement.SelectSingleNode(lXREF, BINamespaceManager.xmlnsmgr)
            ElseIf lNList.Count > 1 Then
                Log.Debug.Fail("too many matches, probably more items with same name attribute", "")
                lParentNode = Me.Extracts.DocumentElement
            End If

            Dim lNIDDoc As BExXMLDoc = New BExXMLDoc
            ' Reloading through LoadXml gives a standalone BExXMLDoc to rename and transform
            ' without touching the decoded document.
            lNIDDoc.LoadXml(lBIXML.OuterXml)
            If Not mAlwaysInsertOnTop Then
                ' The generated name is chosen against the current extracts and the item's type.
                lNIDDoc.DocumentElement.SetAttribute(cNameID, WADServices.WADsBIXDoc.GenerateInitialName(Me.Extracts, WADServices.WADsBIXDoc.EnumNameType.Item, lNIDDoc.DocumentElement.GetAttribute("type")))
                Dim lXSLTAL As New BExXSLTArgumentList
                lXSLTAL.AddParam("WADMDLANG", BExFileServices.ResolveFilename(WADDirectories.WADMDLANG))
                lNIDDoc = lNIDDoc.TransformByRule(rules.Template2LayoutView.rule, lXSLTAL)
            End If


            Dim lnode As XmlNode = Me.Extracts.ImportNode(lNIDDoc.DocumentElement, True)

            ' InsertAfter with a Nothing reference node places the new node at the start of the
            ' parent's children.
            lnode = lParentNode.InsertAfter(lnode, Nothing)
            If Not mAlwaysInsertOnTop Then
                ' After the layout-view transform the imported root can be a wrapper, so the first
                ' descendant item is taken as the real node.
                lnode = lnode.SelectSingleNode("descendant::" + BINamespaceManager.biprefix + ":item", BINamespaceManager.xmlnsmgr)
            End If
            Log.Debug.Assert(Not lnode Is Nothing, "No information provided", "")

            ' The GUID serves as both the name and the key, which keeps the new item distinct
            ' until renameItem moves it to "item:" + its real name.
            Dim lItemGuid = BExGUID.GetGuid25()
            Dim lHTMLObjectKey As String = "SAPBWID:item:" + lItemGuid
            Dim lExtractkey As String = "item:" + lItemGuid

            Dim lAccessPtr As ObjectKeyAccess.AccessPtr = New ObjectKeyAccess.AccessPtr(ObjectKeyAccess.AccessPtr.EnumMasterLocation.InExtracts, lExtractkey, lHTMLObjectKey, iImg.tagName.ToLower, ObjectKeyAccess.EnumObjectType.ITEM)


            'when adding - set the namehint in the lex

            CType(lnode, XmlElement).SetAttribute(cNameID, lItemGuid)
            ' The pointer holds the item node itself, not an idptr wrapper, so AccessPtrToXMLNode
            ' and pTrueNode return it directly.
            lAccessPtr.pNode = CType(lnode, XmlElement)

            mObjectKeys.addAccessPtr(lAccessPtr)
            ' The element id is what later links the element to this pointer in
            ' getAccessPtrByHTMLID and UpdateItemAfterInjectionReturningKey.
            iImg.id = lHTMLObjectKey

            Return lAccessPtr.pNode
        Catch ex As Exception
            Log.Trace.Exception(ex, "insertion of web item failed")
        End Try
    End Function
    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="iNode"></param>
    ''' <param name="iXREF"></param>
    ''' <remarks></remarks>
    Private Sub GetFirstParentItemOrNothing(ByVal iNode As IHTMLElement, ByRef iXREF As String)
        ' Walks parentElement upward until it finds a div carrying SAPBWPACK. It decodes that
        ' div's XML and builds an XPath such as "//bi:item[@type='T' and @name='N']" from its
        ' element name, type and name, writing it to iXREF. Reaching the top or hitting an
        ' exception yields Nothing.
        Try

            Dim lParentNode As IHTMLElement = iNode.parentElement
            If lParentNode Is Nothing Then
                iXREF = Nothing
                Return

            End If
            ' Only the concrete MSHTML div class is tested; other element types are passed through
            ' to the next ancestor.
            If TypeOf (lParentNode) Is mshtml.HTMLDivElementClass Then
                ' MSHTML reports a missing attribute as DBNull, so those divs are also passed
                ' through.
                If Not lParentNode.getAttribute("SAPBWPACK", 0) Is DBNull.Value Then
                    Dim lobjectstring As String = DecStringUTF7(CStr(lParentNode.getAttribute("SAPBWPACK", 0)))
                    Dim lBIXML As XmlNode
                    Dim lDoc As New BExXMLDoc

                    lBIXML = WADServices.WADsBIXDoc.LoadXMLForcingNamespaces(lobjectstring, Nothing).DocumentElement
                    iXREF = "//" + lBIXML.Name + "[@type='" + lBIXML.Attributes.GetNamedItem("type").Value + "' and  @name='" + lBIXML.Attributes.GetNamedItem(cNameID).Value + "']"
                    Return
                End If
            End If

            GetFirstParentItemOrNothing(lParentNode, iXREF)
        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
            iXREF = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Check whether object exists to retrieve name eventuallya NOT WORKING ?
    ''' </summary>
    ''' <param name="iNode"></param>
    ''' <param name="iXREF"></param>
    ''' <remarks></remarks>
    Private Sub GetFirstParentItemOrNothing(ByVal iNode As XmlNode, ByRef iXREF As String)
        ' Same upward search over an XML tree: the first ancestor whose qualified name is the bi
        ' prefix plus ":item" yields the type-and-name XPath, and the document top yields Nothing.
        Try
            Dim lParentNode As XmlNode = iNode.ParentNode
            If lParentNode Is Nothing Then
                iXREF = Nothing
                Return

            End If
            If lParentNode.Name = BINamespaceManager.biprefix + ":item" Then
                iXREF = "//" + lParentNode.Name + "[@type='" + lParentNode.Attributes.GetNamedItem("type").Value + "' and  @name='" + lParentNode.Attributes.GetNamedItem(cNameID).Value + "']"
                Return
            End If
            GetFirstParentItemOrNothing(lParentNode, iXREF)

        Catch ex As Exception
            Log.Debug.Exception(ex, Nothing)
            iXREF = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Pushes a node's state onto its layout element: the packed XML, alt and longDesc for images
    ''' (alt set to the type for other elements), title, name, text0 and key. It then moves the
    ''' pointer found by the element's id to the new key and regenerates the layout image. An item
    ''' named CHART_2 gets key "item:CHART_2".
    ''' </summary>
    Public Function UpdateItemAfterInjectionReturningKey(ByVal iNode As System.Xml.XmlElement, ByVal iImg As mshtml.IHTMLElement) As String
        Dim lstr As String = iNode.OuterXml
        lstr = EncStringUTF7(lstr)
        iImg.setAttribute("SAPBWPACK", lstr, 1)


        If TypeOf iImg Is mshtml.IHTMLImgElement Then
            CType(iImg, mshtml.IHTMLImgElement).alt = iNode.GetAttribute(cNameID)
            CType(iImg, mshtml.IHTMLImgElement2).longDesc = "Item " + iNode.GetAttribute(cNameID)
        Else
            iImg.setAttribute("alt", iNode.GetAttribute("type"), 1)
        End If

        iImg.title = iNode.GetAttribute(cNameID)
        iImg.setAttribute(cNameID, iNode.GetAttribute(cNameID), 1)
        'This is deprecated but left for backward compatibility 
        iImg.setAttribute("text0", iNode.GetAttribute(cNameID), 1)
        Dim lNewKey As String = iNode.LocalName + ":" + iNode.GetAttribute(cNameID)
        iImg.setAttribute("key", lNewKey, 1)
        ' The element's id must belong to a pointer in the table; that pointer is moved from its
        ' current key to the new one.
        Dim lAP As ObjectKeyAccess.AccessPtr = mObjectKeys.getAccessPtrByHTMLID(iImg.id)
        mObjectKeys.updateObjectKey(lAP, lAP.ObjectKey, lNewKey)
        WADPreviewImageGeneration.MakeLayoutImage(iImg, True, False) ' Hack for description field change

        Return lNewKey
    End Function
    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="iNewParameterset"></param>
    ''' <param name="iDocument"></param>
    ''' <remarks></remarks>
    Private Sub Update_Parameterset(ByVal sender As Object, ByVal iNewParameterset As BExXMLDoc, ByVal iDocument As mshtml.IHTMLDocument)

        Dim lItemname As String = CType(iNewParameterset.SelectSingleNode("bi:parameterset/bi:*[1]", BINamespaceManager.xmlnsmgr), XmlElement).GetAttribute(cNameID)
        Dim lObject As Object = CType(iDocument, mshtml.IHTMLDocument3).getElementById(mObjectKeys.getAccessPtr( _
            CType(iNewParameterset.SelectSingleNode("bi:parameterset/bi:*[1]", BINamespaceManager.xmlnsmgr), XmlElement).LocalName + ":" + lItemname)?.HTMLID)
        SetAttributeSafeString(lObject, "SAPBWPACK", EncStringUTF7(CType(iNewParameterset.SelectSingleNode("bi:parameterset/bi:*[1]", BINamespaceManager.xmlnsmgr), XmlElement).OuterXml))

    End Sub

#Region "Properties"
    ''' <summary>
    ''' Expects the full key with its type prefix, such as "item:T1" or "data_provider:DP_1".
    ''' </summary>
    Public Function IsPresentItem(ByVal iMDKey As String) As Boolean
        If mObjectKeys.getAccessPtr(iMDKey) Is Nothing Then Return False
        Return True

    End Function

    ''' <summary>
    ''' Linear search of the table for the pointer with this HTML id; returns its key, or an empty
    ''' string when none matches.
    ''' </summary>
    Public Function MDItemKeyFromHTMLKey(ByVal iHTMLID As String) As String
        If mObjectKeys Is Nothing Then Return String.Empty

        Return mObjectKeys.MDItemKeyfromHTMLID(iHTMLID)
    End Function

    Private Sub OnTemplateChanged()
    End Sub


#Region "CombinedProperties: HTML and Extract"

    ''' <summary>
    ''' Text representation of the item layout
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property HTMLText() As String
        Get
            ' Holds the layout HTML text produced by XMLToSplitTemplate; the setter stores text
            ' without parsing it or updating the extracts.
            Return oHTMLText
        End Get

        Set(ByVal Value As String)
            oHTMLText = Value
        End Set
    End Property

    ''' <summary>
    ''' Gecko Template editing source
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property HTMLDocument() As mshtml.IHTMLDocument2
        Get
            Return mHTMLDocument
        End Get
        Set(ByVal Value As mshtml.IHTMLDocument2)
            ' Stores the DOM and snapshots its body markup for AlignNodes. The snapshot is
            ' refreshed only here, so later DOM edits are not reflected in it, and a document
            ' without a body keeps the previous snapshot.
            mHTMLDocument = Value
            If Value.body IsNot Nothing Then
                HTMLDocumentVerify = Value.body.innerHTML
            End If
        End Set
    End Property

    ''' <summary>
    ''' Extract XML read frim View
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property Extracts() As com.sap.bi.et.common.BExXMLServices.BExXMLDoc
        Get
            Return mExtracts
        End Get
        Set(ByVal Value As com.sap.bi.et.common.BExXMLServices.BExXMLDoc)
            ' Replacing the document does not rebuild the key table, whose pointers keep referring
            ' to nodes of the earlier document until ExtractAccessPointers runs again.
            mExtracts = Value
        End Set
    End Property

#End Region

#End Region


    ''' <summary>
    ''' Check for identical XML 
    ''' </summary>
    ''' <param name="iXMLDocTest"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsXMLDoc(ByVal iXMLDocTest As System.Xml.XmlDocument) As Boolean Implements IWADAlternativeTemplateRepresentation.IsXMLDoc
        ' Compares object references, not content, so an equal but separate document returns
        ' False.
        If iXMLDocTest Is Extracts Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Inject Single MDItem to the XML. Retrieve injected MDItem node.
    ''' </summary>
    ''' <param name="iItemNode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function injectMDItem(ByVal iItemNode As System.Xml.XmlElement) As System.Xml.XmlElement Implements IWADAlternativeTemplateRepresentation.injectMDItem
        ' Appends a data provider or template-parameters item to the extracts. The target is the
        ' extractnew element created by XMLToSplitTemplate, or the document element's first child
        ' when that is missing. Only TEMPLATE_PARAMETERS items are registered in the key table, as
        ' "item:" + name; data providers are appended without a pointer. Returns the imported
        ' node.
        Log.Debug.Assert(iItemNode.LocalName = "data_provider" OrElse (iItemNode.LocalName = "item" AndAlso iItemNode.GetAttribute("type") = "TEMPLATE_PARAMETERS"), "No information provided", "")
        If iItemNode.NodeType = XmlNodeType.Document Then
            iItemNode = CType(iItemNode.FirstChild, XmlElement)
        End If
        Log.Push(Log.Level.Debug1, "$ Inject Node " + iItemNode.OuterXml, Nothing)
        Log.Debug.Assert(Not Extracts Is Nothing, "Empty Src!", "")


        Dim lExtracts As XmlElement

        Dim lsel As XmlNode = Extracts.SelectSingleNode(".//" + BINamespaceManager.biprefix + ":extractnew", BINamespaceManager.xmlnsmgr)

        lExtracts = CType(lsel, XmlElement)
        If lExtracts Is Nothing Then
            lExtracts = CType(Extracts.DocumentElement.FirstChild, XmlElement)
        End If


        ' ImportNode makes a deep copy owned by the extracts document; the caller's node stays in
        ' its own document.
        Dim lNode As XmlNode = lExtracts.OwnerDocument.ImportNode(iItemNode, True)

        lExtracts.AppendChild(lNode)

        If lNode.LocalName = "item" AndAlso CType(lNode, XmlElement).GetAttribute("type") = "TEMPLATE_PARAMETERS" Then
            'key: item:name
            'href-> id in html-> 1 string, can make unique
            'extracs: item: sequence..inject->item of template only!
            Dim lHTMLObjectKey As String
            Dim lObjectKey, lTechName As String
            lTechName = CType(lNode, XmlElement).GetAttribute(cNameID)
            lHTMLObjectKey = "SAPBWID:item:" + lTechName
            lObjectKey = "item:" + lTechName
            ' The empty tag keeps AlignNodes from ever checking or removing this pointer.
            Dim lAccessPtr As ObjectKeyAccess.AccessPtr = New ObjectKeyAccess.AccessPtr(ObjectKeyAccess.AccessPtr.EnumMasterLocation.InExtracts, lObjectKey, lHTMLObjectKey, "", ObjectKeyAccess.EnumObjectType.ITEM)
            lAccessPtr.pNode = CType(lNode, XmlElement)
            mObjectKeys.addAccessPtr(lAccessPtr)
        End If

        Return CType(lNode, XmlElement)
    End Function
    ''' <summary>
    ''' Split the template
    ''' </summary>
    ''' <param name="iHTMLXML"></param>
    ''' <param name="eXML"></param>
    ''' <remarks></remarks>
    Public Sub SplitTemplate2XML(ByVal iHTMLXML As String, ByRef eXML As BExXMLServices.BExXMLDoc)
        'transform object references to PACKIT/PACKITATTR.
        Dim lregsearch As New Regex("<!--#SAPBWIID([^#]+)#-->")
        ' Maps MIME references with the False direction flag; XMLToSplitTemplate uses True on its
        ' output.
        iHTMLXML = com.sap.bi.et.wad.wadconst.PubSettings.AppSettings.MimeSyncSettings.MapMimes.Invoke(iHTMLXML, False)

        Log.Push("SplitTemplate2XML: ")
        If TrcApp.TraceVerbose Then
            Log.Push("Extracts: " + Extracts.ToIndentString)
            Log.Push("HTML Initial: " + iHTMLXML)
        End If
        Dim lmatch As Match
        'split pieces out of the htmlsource and replace withb IID keyword

        Dim lExtractsHave As New BExXMLDoc(Extracts.DocumentElement)
        ' Each marker "<!--#SAPBWIID" + id + "#-->" is processed in turn. With a matching idptr in
        ' lExtractsHave, the marker becomes that idptr's inner XML and the idptr is dropped from
        ' lExtractsHave. Without one, the marker becomes a placeholder img marked
        ' SAPBWTEMP='DELTREE'. For example, "<!--#SAPBWIIDK7#-->" looks up idptr[@id='K7'].
        lmatch = lregsearch.Match(iHTMLXML)
        While lmatch.Success
            Dim lstr As String = lmatch.Groups(1).Value

            Dim lN As XmlNode = lExtractsHave.SelectSingleNode("//bi:idptr[@id='" + lstr + "']", BINamespaceManager.xmlnsmgr)
            If Not lN Is Nothing Then

                Dim lInnerXML As String = lN.InnerXml
                ' Remove then Insert at the same index replaces the marker text in place.
                iHTMLXML = iHTMLXML.Remove(lmatch.Index, lmatch.Length)
                iHTMLXML = iHTMLXML.Insert(lmatch.Index, lInnerXML)
                ' When the spliced XML is under 30 characters, a DELTREE placeholder img is also
                ' inserted in front of it.
                If lInnerXML.Length < 30 Then
                    iHTMLXML = iHTMLXML.Insert(lmatch.Index, "<img SAPBWTEMP='DELTREE' src='this_image_should_never_appear_to.jpg' />")
                End If

                CType(lN, XmlElement).SetAttribute("merged", "true")
                ' Removing the spliced idptr leaves only unspliced ones in lExtractsHave for the
                ' extract transform below.
                lN.ParentNode.RemoveChild(lN)

            Else
                iHTMLXML = iHTMLXML.Remove(lmatch.Index, lmatch.Length)
                iHTMLXML = iHTMLXML.Insert(lmatch.Index, "<img SAPBWTEMP='DELTREE' src='this_image_should_never_appear_to.jpg' />")
            End If
            ' Scanning resumes at the replacement's start, so a marker inside spliced text is also
            ' processed.
            lmatch = lregsearch.Match(iHTMLXML, lmatch.Index)

        End While


        Dim lEXML As BExXMLDoc
        Dim lHXML As New BExXMLDoc
        If TrcApp.TraceVerbose Then
            Log.Push("Extracts Now: " + lExtractsHave.ToIndentString)
            Log.Push("HTML Now: " + iHTMLXML)
        End If
        ' The remaining idptrs are transformed into the extract document that the merge step
        ' reads.
        lEXML = lExtractsHave.TransformByRule(rules.Template2LayoutViewExtract, Nothing)
        Dim lmu As Boolean = lHXML.MassUpdateInProgress
        ' The flag is raised while the HTML is loaded and rewritten and restored to its saved
        ' value after the second cleanse.
        lHXML.MassUpdateInProgress = True
        ' The HTML text, with its markers now replaced, must be well-formed XML here; this method
        ' has no Try, so a load failure reaches the caller.
        lHXML.LoadXml(iHTMLXML)
        lHXML.UnPackXML()
        CleanseXML(lHXML)
        lHXML.TransformInplaceByRule(rules.LayoutView2Template, Nothing)
        ' Extract pointers for data providers displayed as images; their inner definitions
        ' override the same-named providers in the HTML-derived template.
        Dim lDPIdptrList As XmlNodeList = lEXML.SelectNodes("//" + BINamespaceManager.biprefix + ":idptr[@ptrtype='HTML' and @type='data_provider' and @htmltag='img']", BINamespaceManager.xmlnsmgr)

        If Not lDPIdptrList Is Nothing AndAlso lDPIdptrList.Count <> 0 Then

            ' first apply all dps to template extracts that differ !

            Dim ldpToRemove As New ArrayList
            ' Every such idptr is queued for removal whether or not a same-named provider was
            ' found, so none reaches the merge transform. Removal waits until the loop ends so
            ' that the list being iterated is not changed under it.
            For Each lDpNode As XmlNode In lDPIdptrList

                If TypeOf (lDpNode) Is XmlElement Then
                    Dim lInnerDPNode As XmlNode = CType(lDpNode, XmlElement).SelectSingleNode(".//" + BINamespaceManager.biprefix + ":data_provider", BINamespaceManager.xmlnsmgr)
                    If TypeOf (lInnerDPNode) Is XmlElement Then
                        Dim lname = CType(lInnerDPNode, XmlElement).GetAttribute(cNameID)

                        Dim lNTemplateNode As XmlNode = lHXML.SelectSingleNode("//" + BINamespaceManager.biprefix + ":data_provider[@name='" + lname + "']", BINamespaceManager.xmlnsmgr)
                        If Not lNTemplateNode Is Nothing Then
                            BExXMLShared.replaceNode(lNTemplateNode, lInnerDPNode)
                        End If
                        ldpToRemove.Add(lDpNode)
                    End If
                End If
            Next
            For Each lnNode As XmlNode In ldpToRemove
                lnNode.ParentNode.RemoveChild(lnNode)
            Next
            ldpToRemove.Clear()
        End If
        Dim lXSLTAL As BExXSLTArgumentList = New BExXSLTArgumentList
        ' The transform receives the extract document's URN as EXTRACTFILE, so it can read the
        ' extract document during the merge.
        lXSLTAL.AddParam("EXTRACTFILE", lEXML.URN)

        lHXML.TransformInplaceByRule(rules.LayoutView2TemplateMerge.rule, lXSLTAL)
        CleanseXML(lHXML)
        lHXML.MassUpdateInProgress = lmu

        ' When eXML is Nothing, the merged document itself is handed back. Otherwise
        ' StandardAlignments is applied and the existing object is reloaded in place, so other
        ' holders of that reference see the new content.
        If eXML Is Nothing Then
            eXML = lHXML
        Else
            If TrcApp.TraceVerbose Then
                Log.Push("$SplitTemplate2XML Done:Merged Template:" + lHXML.ToIndentString)
            End If
            WADServices.WADcBIxDocMetadataAwareServices.StandardAlignments(lHXML)
            eXML.LoadXml(lHXML.ToString())
        End If



    End Sub
    ''' <summary>
    ''' Cleanse XML of HTML 
    ''' </summary>
    ''' <param name="iXML"></param>
    ''' <remarks></remarks>
    Private Shared Sub CleanseXML(ByVal iXML As XmlDocument)

        ' Strips editing-only data. Indexed sample-line params are removed whole first, and only
        ' then is the sampleline attribute stripped from the rest, so unindexed sample lines
        ' survive as ordinary params. The method also drops prevvalue, description and
        ' prevvaluedescription attributes, params whose value is %NV%, and prevvalue elements.
        Dim lnlist As XmlNodeList = iXML.SelectNodes("//" + BINamespaceManager.biprefix + ":param[@sampleline='true' and count(@index) > 0 ]", BINamespaceManager.xmlnsmgr)
        For Each lnode As XmlNode In lnlist
            lnode.ParentNode.RemoveChild(lnode)
        Next

        lnlist = iXML.SelectNodes("//" + BINamespaceManager.biprefix + ":param/@prevvalue", BINamespaceManager.xmlnsmgr)
        For Each lnode As XmlAttribute In lnlist
            ' Attributes are removed through their owner element by qualified name.
            lnode.OwnerElement.RemoveAttribute(lnode.Name)
        Next
        lnlist = iXML.SelectNodes("//" + BINamespaceManager.biprefix + ":param/@description", BINamespaceManager.xmlnsmgr)
        For Each lnode As XmlAttribute In lnlist
            lnode.OwnerElement.RemoveAttribute(lnode.Name)
        Next
        lnlist = iXML.SelectNodes("//" + BINamespaceManager.biprefix + ":param/@prevvaluedescription", BINamespaceManager.xmlnsmgr)
        For Each lnode As XmlAttribute In lnlist
            lnode.OwnerElement.RemoveAttribute(lnode.Name)
        Next

        lnlist = iXML.SelectNodes("//" + BINamespaceManager.biprefix + ":param/@sampleline", BINamespaceManager.xmlnsmgr)
        For Each lnode As XmlAttribute In lnlist
            lnode.OwnerElement.RemoveAttribute(lnode.Name)
        Next

        ' Params whose value is %NV% are removed entirely.
        lnlist = iXML.SelectNodes("//" + BINamespaceManager.biprefix + ":param" + "[@value='%NV%']", BINamespaceManager.xmlnsmgr)
        For Each lnode As XmlNode In lnlist
            lnode.ParentNode.RemoveChild(lnode)
        Next
        lnlist = iXML.SelectNodes("//" + BINamespaceManager.biprefix + ":param" + "[@value='%CHILD%']", BINamespaceManager.xmlnsmgr)
        For Each lnode As XmlNode In lnlist
            Dim lNewValueNode As XmlElement = CType(lnode, XmlElement)
        Next

        lnlist = iXML.SelectNodes("//" + BINamespaceManager.biprefix + ":prevvalue", BINamespaceManager.xmlnsmgr)
        For Each lnode As XmlNode In lnlist
            lnode.ParentNode.RemoveChild(lnode)
        Next

    End Sub

    ''' <summary>
    ''' Remove packed idptrs from xml
    ''' </summary>
    ''' <param name="iXML"></param>
    ''' <remarks></remarks>
    Private Sub CleanPacked(ByVal iXML As XmlDocument)
        Dim lList As XmlNodeList
        ' Selects every PACKITATTR attribute in the document and acts only on those with an empty
        ' value.
        lList = iXML.SelectNodes("//@PACKITATTR", BINamespaceManager.xmlnsmgr)
        For Each lnode As XmlNode In lList
            If lnode.Value = String.Empty Then
                lnode.ParentNode.RemoveChild(lnode)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Get the Document from XML
    ''' </summary>
    ''' <param name="iXML"></param>
    ''' <remarks></remarks>
    Public Sub XMLToSplitTemplate(ByVal iXML As BExXMLServices.BExXMLDoc)


        ' Builds both views from template XML. Design sizes are filled in, the template is
        ' transformed to the layout view, and a copy becomes Extracts with an extractnew element
        ' added under h:html. The key table is rebuilt from Extracts. The other copy is packed,
        ' given layout images, transformed to text, entity-encoded, mapped and stored in
        ' oHTMLText. An exception is logged, so Extracts may already be replaced when oHTMLText is
        ' not.
        Try
            Log.Push("$XMLToSplitTemplate start")
            If TrcApp.TraceVerbose Then
                Log.Push("Splitting ... " + iXML.ToIndentString)
            End If
            'preprocessng 
            ReAlignDesignWidthAndHeightForItemsBasedOnRWIItems(iXML)
 
            Dim lXSLTAL As BExXSLTArgumentList = New BExXSLTArgumentList
            ' WADMDLANG passes the resolved path of that directory to the transform.
            lXSLTAL.AddParam("WADMDLANG", BExFileServices.ResolveFilename(WADDirectories.WADMDLANG))
            Dim lInitialHTML As String = (iXML.TransformByRule(rules.Template2LayoutView.rule, lXSLTAL)).OuterXml
            ' The transform's placeholder for objects missing from the template is replaced by the
            ' localized word "missing".
            lInitialHTML = lInitialHTML.Replace("|[|TXT-NOT_IN_TEMPLATE-MISSING|]|", WADR3Text.WADText("X21", "missing"))
            Log.Push("Post 2LayoutView")
            Dim lExtracts As BExXMLDoc = New BExXMLDoc
            lExtracts.LoadXml(lInitialHTML)
            Extracts = New BExXMLDoc
            ' Loading from the serialized markup gives Extracts its own nodes, so the PackXML and
            ' image steps on lExtracts below leave Extracts unchanged.
            Extracts.LoadXml(lExtracts.OuterXml)
            Dim lExtractsNODE As XmlElement
            lExtractsNODE = Extracts.CreateElement(BINamespaceManager.biprefix, "extractnew", BINamespaceManager.biuri)
            ' injectMDItem appends new data providers to this extractnew element.
            Extracts.DocumentElement.SelectSingleNode("h:html", BINamespaceManager.xmlnsmgr).AppendChild(lExtractsNODE)
            ' Pointers are built from Extracts, so their pNode values are idptr elements of the
            ' document the other methods work on.
            mObjectKeys.ExtractAccessPointers(Extracts)

            Log.Push("Post Extract Access")
            lExtracts.PackXML()

            Log.Push("Post Pack")
            'Image generation ?!
            WADPreviewImageGeneration.SetLayoutImages(lExtracts, Nothing)
            Log.Push("Post Images")

            Dim lOText As String = lExtracts.TransformByRuleNONXML(rules.Template2LayoutViewText, Nothing).ToString

            ' Characters are converted to HTML entities before MIME mapping.
            lOText = WADHTMLEntities.UCChars2HTMLEntities(lOText)
            'temporary MAP
            lOText = com.sap.bi.et.wad.wadconst.PubSettings.AppSettings.MimeSyncSettings.MapMimes.Invoke(lOText, True)

            oHTMLText = lOText
            Log.Push("Post Text")
            If BExTrace.TrcApp.TraceVerbose Then
                Log.Push("XMLToSplitTemplate:")
                Log.Push("Extracts: " + Extracts.ToIndentString)
                Log.Push("HTML Initial: " + oHTMLText)
            End If

            Log.Push("$ctlEditViewHTML.vb:TemplateXML2HTMLEdit():476$ TemplateXML2HTMLEdit")

        Catch ex As Exception
            Log.Trace.Exception(ex, "Split error")
        End Try
    End Sub

    ''' <summary>
    ''' Gives items that use a library web item a design size when they set none. If an item has a
    ''' non-empty webitem attribute, the library item exists and the item has no HEIGHT param, the
    ''' library's HEIGHT value is copied into designheight, but only if it parses to a positive
    ''' integer. Width is handled the same way. "300" sets designheight="300"; "0" or "auto" sets
    ''' nothing. Errors are swallowed.
    ''' </summary>
    Private Sub ReAlignDesignWidthAndHeightForItemsBasedOnRWIItems(ByVal iXML As BExXMLDoc)
        ' In XPath, @webitem!='' is false when the attribute is absent, so only items with a
        ' non-empty webitem attribute are selected.
        Dim litemlist As XmlNodeList = iXML.SelectNodes("//" + BINamespaceManager.biprefix + ":item" + "[@webitem!='']", BINamespaceManager.xmlnsmgr)
        For Each lElement As XmlElement In litemlist
            Dim lwebitem = WebLibItemFactory.FindWebLibItemByTechName(lElement.GetAttribute("webitem"))
            If Not lwebitem Is Nothing Then
                If lElement.SelectSingleNode("./" + BINamespaceManager.biprefix + ":param[@" + cNameID + "='HEIGHT']", BINamespaceManager.xmlnsmgr) Is Nothing Then

                    Try

                        Dim lSPECheightnode As XmlNode = lwebitem.pNode.SelectSingleNode("./" + BINamespaceManager.biprefix + ":param[@" + cNameID + "='HEIGHT']", BINamespaceManager.xmlnsmgr)
                        If Not lSPECheightnode Is Nothing Then
                            Dim lheightvalue As String = lSPECheightnode.Attributes.GetNamedItem("value").Value

                            Dim lHeight As Integer = 0
                            Try
                                lHeight = Integer.Parse(lheightvalue)
                            Catch ex As Exception
                                'do nothing
                            End Try
                            If lHeight > 0 Then
                                ' The original string is stored, not the parsed number;
                                ' Integer.Parse accepts surrounding spaces, so " 300" would be
                                ' kept with its space.
                                lElement.SetAttribute("designheight", lheightvalue)
                            End If
                        End If
                    Catch ex As Exception

                    End Try

                End If

                If lElement.SelectSingleNode("./" + BINamespaceManager.biprefix + ":param[@" + cNameID + "='WIDTH']", BINamespaceManager.xmlnsmgr) Is Nothing Then
                    Try

                        Dim lSPECWidthnode As XmlNode = lwebitem.pNode.SelectSingleNode("./" + BINamespaceManager.biprefix + ":param[@" + cNameID + "='WIDTH']", BINamespaceManager.xmlnsmgr)

                        If Not lSPECWidthnode Is Nothing Then
                            Dim lWidthValue As String = lSPECWidthnode.Attributes.GetNamedItem("value").Value
                            Dim lWIDTH As Integer = 0
                            Try
                                lWIDTH = Integer.Parse(lWidthValue)
                            Catch ex As Exception
                                'do nothing
                            End Try
                            If lWIDTH > 0 Then lElement.SetAttribute("designwidth", lWidthValue)
                        End If
                    Catch ex As Exception
                    End Try
                End If

            End If
        Next


    End Sub
    ''' <summary>
    ''' Test
    ''' </summary> 
    ''' <param name="ipath"></param>
    ''' <param name="isrcDoc"></param>
    ''' <remarks></remarks>
    Public Sub testSplit(ByVal ipath As String, ByVal isrcDoc As XmlDocument)
        ' Writes each item's and data provider's resolved node from the key table to its own file
        ' and logs every key to log.xml under ipath, noting keys with no pointer; the Using block
        ' closes the log when the loops finish.
        Dim lEl As XmlElement
        Dim lElList As XmlNodeList

        Using lLogWriter As TextWriter = New StreamWriter(ipath + "log.xml")

        lElList = isrcDoc.SelectNodes("//" + BINamespaceManager.biprefix + ":item", BINamespaceManager.xmlnsmgr)
        For Each lEl In lElList
            ' Colons in the key become double underscores in the file name, so "item:T1" writes
            ' "ex_item__T1".
            Dim lKey As String = "item:" + lEl.GetAttribute(cNameID)

            ' The null-conditional yields Nothing when no pointer is registered, and that case is
            ' logged as "not found".
            Dim lTrueNode As XmlElement = mObjectKeys.getAccessPtr(lKey)?.pTrueNode
            If Not lTrueNode Is Nothing Then
                StringToFileFN(ipath + "ex_" + lKey.Replace(":", "__"), lTrueNode.OuterXml)
            Else
                lLogWriter.WriteLine("key : " + lKey + " not found: ")
            End If
            lLogWriter.WriteLine("key : " + lKey + "  " + lEl.OuterXml)
        Next
        lElList = isrcDoc.SelectNodes("//" + BINamespaceManager.biprefix + ":data_provider", BINamespaceManager.xmlnsmgr)
        For Each lEl In lElList
            Dim lKey As String = "data_provider:" + lEl.GetAttribute(cNameID)

            Dim lTrueNode As XmlElement = mObjectKeys.getAccessPtr(lKey)?.pTrueNode

            If Not lTrueNode Is Nothing Then
                StringToFileFN(ipath + "ex_" + lKey.Replace(":", "__"), lTrueNode.OuterXml)
            Else
                lLogWriter.WriteLine("key : " + lKey + " not found: ")
            End If
            lLogWriter.WriteLine("key : " + lKey + "  " + lEl.OuterXml)
        Next
        End Using
    End Sub

    ''' <summary>
    ''' Structure to hold access pointservices for objects
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class ObjectKeyAccess
        ''' <summary>
        ''' Created and cleared by ExtractAccessPointers; the other members read it directly, so
        ''' that call has to come first.
        ''' </summary>
        Friend mAccessTable As AccessPtrCollection

        ''' <summary>
        ''' Struct to hold Access pointers
        ''' </summary>
        ''' <remarks></remarks>
        Friend Class AccessPtr
            ''' <summary>
            ''' Pointers that ExtractAccessPointers attaches under an already-taken key; once
            ''' created, its first entry is this pointer itself.
            ''' </summary>
            Friend mCloneList As Microsoft.VisualBasic.Collection
            Public Enum EnumMasterLocation As Byte
                InExtracts = 1
                InHTML = 2
            End Enum

            ''' <summary>
            ''' Logs every key and id as it is created, which traces table construction.
            ''' </summary>
            Friend Sub New(ByVal iMasterLocation As EnumMasterLocation, ByVal iObjectKey As String, ByVal iHTMLID As String, ByVal iTagName As String, ByVal iItemType As EnumObjectType)
                mMasterLocation = iMasterLocation
                ObjectType = iItemType
                HTMLID = iHTMLID
                Me.ObjectKey = iObjectKey
                Log.Push("Adding object key=" + iObjectKey + " id=" + iHTMLID)
                HTMLTag = iTagName
            End Sub
            ''' <summary>
            ''' for wrong split situations.. 
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Friend ReadOnly Property Ambiguous() As Boolean
                Get
                    ' True when no clone list exists yet or it holds only this pointer.
                    Return mCloneList Is Nothing OrElse mCloneList.Count = 1
                End Get
            End Property
            ''' <summary>
            ''' Split or master issue
            ''' </summary>
            ''' <param name="iclone"></param>
            ''' <remarks></remarks>
            Friend Sub AddClone(ByVal iclone As AccessPtr)
                ' The first access to CloneList seeds the list with this pointer, so a single
                ' AddClone leaves a count of 2.
                Me.CloneList.Add(iclone)
            End Sub
            ''' <summary>
            ''' shall never be used there is only one pointer! : for repointering otherwise embedded..
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Friend ReadOnly Property CloneList() As Microsoft.VisualBasic.Collection
                Get
                    If mCloneList Is Nothing Then
                        mCloneList = New Microsoft.VisualBasic.Collection
                        mCloneList.Add(Me)
                    End If
                    Return mCloneList
                End Get
            End Property
            ''' <summary>
            ''' Key HTMLID 
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Friend Property ObjectKey() As String
                Get
                    Return mObjectKey
                End Get
                Set(ByVal Value As String)
                    mObjectKey = Value
                End Set
            End Property

            Friend Property ObjectMasterLocation() As EnumMasterLocation
                Get
                    Return mMasterLocation
                End Get
                Set(ByVal Value As EnumMasterLocation)
                    mMasterLocation = Value
                End Set
            End Property

            Friend Property ObjectType() As EnumObjectType
                Get
                    Return mObjectType
                End Get
                Set(ByVal Value As EnumObjectType)
                    mObjectType = Value
                End Set
            End Property

            ''' <summary>
            ''' Usually the idptr wrapper from the extracts; items injected through
            ''' InjectandAssignItem or injectMDItem store the element itself.
            ''' </summary>
            Public Property pNode() As XmlElement
                Get
                    Return mNode
                End Get
                Set(ByVal Value As XmlElement)
                    mNode = Value
                End Set
            End Property

            Public ReadOnly Property pTrueNode() As XmlElement
                Get
                    If mNode Is Nothing Then Return Nothing
                    If mNode.Name = (BINamespaceManager.biprefix + ":idptr") Then
                        Dim lKeyParts() As String = mNode.GetAttribute("key").Split(":"c)
                        Dim lXPath As String

                        If lKeyParts(1) <> String.Empty Then
                            Dim lObjectName As String = lKeyParts(1)
                            If lKeyParts.Length > 2 Then
                                For i = 2 To lKeyParts.Length - 1
                                    lObjectName = lObjectName + ":" + lKeyParts(i)
                                Next
                            End If
                            ' The name is passed through HTMLAttributeEncode before it is placed
                            ' in the XPath literal.
                            lObjectName = HTMLAttributeEncode(lObjectName)
                            lXPath = ".//" + BINamespaceManager.biprefix + ":" + lKeyParts(0) + "[@" + cNameID + "='" + lObjectName + "']"
                        Else
                            lXPath = ".//" + BINamespaceManager.biprefix + ":" + lKeyParts(0)
                        End If

                        Dim lNode As XmlElement

                        Try
                            lNode = CType(mNode.SelectSingleNode(lXPath, BINamespaceManager.xmlnsmgr), XmlElement)

                        Catch ex As Exception
                            Log.Debug.Fail("OBJECT NOT FOUND !", "")
                            Log.Push("Unable to find object in " + mNode.OuterXml)
                            Return mNode
                        End Try

                        If lNode Is Nothing Then
                            Log.Debug.Fail("OBJECT NOT FOUND !", "")
                            Log.Push("Unable to find object in " + mNode.OuterXml)
                            Return mNode
                        Else
                            Return lNode
                        End If
                    Else
                        Return mNode
                    End If
                End Get

            End Property

            Friend Property HTMLID() As String
                Get
                    Return mHTMLID
                End Get
                Set(ByVal Value As String)
                    mHTMLID = Value
                End Set
            End Property

            Friend Property HTMLTag() As String
                Get
                    Return mHTMLTag
                End Get
                Set(ByVal Value As String)
                    mHTMLTag = Value
                End Set
            End Property

            Private mMasterLocation As EnumMasterLocation
            Private mHTMLID As String
            Private mObjectType As EnumObjectType
            Private mNode As XmlElement
            Private mHTMLTag As String

            Private mObjectKey As String

        End Class
        ''' <summary>
        ''' collection container for the accesspointers
        ''' </summary>
        ''' <remarks></remarks>
        Friend Class AccessPtrCollection
            Inherits System.Collections.Specialized.NameObjectCollectionBase

            ''' <summary>
            ''' One shared entry is filled on each index access; DictionaryEntry is a structure, so
            ''' each caller receives its own copy.
            ''' </summary>
            Private _de As DictionaryEntry
            ' Default initializer
            Public Sub New()
                MyBase.New()
            End Sub

            ' Initializes a new instance of the NameObjectCollectionBase
            ' class with the specified IDictionary. 
            ' Also allows setting the accessibility to read-only. 
            Public Sub New(ByVal d As IDictionary, ByVal bReadOnly As Boolean)
                ' The entries are copied first and the collection is made read-only last, since
                ' the base class refuses additions once it is read-only.
                MyBase.New()
                ' Enumerate the IDictionary passed in and copy its contents to this
                ' NameObjectCollectionBase instance.
                Dim de As DictionaryEntry
                For Each de In d
                    MyBase.BaseAdd(CType(de.Key, String), de.Value)
                Next
                ' Set the read-only accessibility, if requested.
                Me.IsReadOnly = bReadOnly
            End Sub

            ' Returns the key and value pair of the entry with the specified 
            ' index. 
            Public Default ReadOnly Property Item(ByVal index As Integer) As DictionaryEntry
                Get
                    _de.Key = MyBase.BaseGetKey(index)
                    _de.Value = MyBase.BaseGet(index)
                    Return _de
                End Get
            End Property

            ' Returns the values associated with the specified key from the 
            ' NameObjectCollectionBase instance. Note that 
            ' the Item property is the default property, so 
            ' you can omit its explicit name when accessing the collection.
            Friend Default Property Item(ByVal key As String) As ObjectKeyAccess.AccessPtr
                Get
                    ' The base class returns Nothing for an unknown key, which is the Nothing that
                    ' getAccessPtr callers test for.
                    Return CType(MyBase.BaseGet(key), ObjectKeyAccess.AccessPtr)
                End Get
                Set(ByVal Value As ObjectKeyAccess.AccessPtr)
                    ' BaseSet replaces the value of an existing key and adds a new entry when the
                    ' key is absent.
                    MyBase.BaseSet(key, Value)
                End Set
            End Property

            Public ReadOnly Property AllKeys() As String()
                Get
                    Return MyBase.BaseGetAllKeys()
                End Get
            End Property

            ' Returns an array containing all the 
            ' values in the NameObjectCollectionBase 
            ' instance.
            Public ReadOnly Property AllValues() As [Array]
                Get
                    Return MyBase.BaseGetAllValues()
                End Get
            End Property

            ' Returns an array containing all the values in the 
            ' NameObjectCollectionBase instance. Note that 
            ' the property has a side effect because a new array must be
            ' created each time.
            Public ReadOnly Property AllStringValues() As String()
                Get
                    Return CType(MyBase.BaseGetAllValues(Type.GetType("System.String")), String())
                End Get
            End Property

            ' Gets a value indicating whether the NameObjectCollectionBase instance 
            ' contains entries whose keys are not a null reference (Nothing in Visual 
            ' Basic).
            Public ReadOnly Property HasKeys() As Boolean
                Get
                    Return MyBase.BaseHasKeys()
                End Get
            End Property

            ' Adds an entry with a key and value to the NameObjectCollectionBase.
            Friend Sub Add(ByVal key As String, ByVal value As ObjectKeyAccess.AccessPtr)
                MyBase.BaseAdd(key, value)
            End Sub

            ' Removes the entries with the specified key from the 
            ' NameObjectCollectionBase instance. 
            Friend Sub Remove(ByVal key As String)
                MyBase.BaseRemove(key)
            End Sub

            ' Removes the entry at the specified index from the 
            ' NameObjectCollectionBase instance.
            Public Sub Remove(ByVal index As Integer)
                MyBase.BaseRemoveAt(index)
            End Sub

            ' Removes all entries from the NameObjectCollectionBase instance.
            Public Sub Clear()
                MyBase.BaseClear()
            End Sub

        End Class


        ''' <summary>
        ''' Extract XML read from View
        ''' </summary> 
        ''' <remarks></remarks>
        Friend Enum EnumObjectType As Byte
            ''' <summary>
            ''' UNKNOWN is 0, so an uninitialized value reads as UNKNOWN.
            ''' </summary>
            ITEM = 1
            DATA_PROVIDER = 2
            UNKNOWN = 0
            COMMAND = 3
            SCRIPT = 4
        End Enum

        ''' <summary>
        ''' Retrieve Accessptr
        ''' </summary>
        ''' <param name="iKey"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function getAccessPtr(ByVal iKey As String) As AccessPtr
            ' Returns Nothing for keys that are not registered.
            Return mAccessTable.Item(iKey)
        End Function
        ''' <summary>
        ''' Add ACCESSPtr to the wayback machine
        ''' </summary>
        ''' <param name="iAccessPtr"></param>
        ''' <remarks></remarks>
        Friend Sub addAccessPtr(ByVal iAccessPtr As AccessPtr)
            ' Goes through the key setter, so a pointer already under the same key is replaced and
            ' not kept alongside.
            mAccessTable.Item(iAccessPtr.ObjectKey) = iAccessPtr
        End Sub
        ''' <summary>
        ''' Get the access ptr in HTML view by HTMLID
        ''' </summary>
        ''' <param name="iHTMLid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function getAccessPtrByHTMLID(ByVal iHTMLid As String) As AccessPtr
            ''No splitting error detection here
            Dim lEnumerator As IEnumerator = mAccessTable.GetEnumerator
            ' The enumerator yields keys, and the first pointer with a matching id wins.
            lEnumerator.Reset()
            Do While lEnumerator.MoveNext()
                Dim lKey As String = CType(lEnumerator.Current, String)
                If mAccessTable.Item(lKey).HTMLID = iHTMLid Then
                    Return mAccessTable.Item(lKey)
                End If
            Loop
            Return Nothing
        End Function
        ''' <summary>
        ''' object key change
        ''' </summary>
        ''' <param name="iAccPtr"></param>
        ''' <param name="iOldKey"></param>
        ''' <param name="iNewKey"></param>
        ''' <remarks></remarks>
        Friend Sub updateObjectKey(ByVal iAccPtr As AccessPtr, ByVal iOldKey As String, ByVal iNewKey As String)
            ' Moves the pointer: its old entry is removed, it is renamed, and it is added under
            ' the new key. An old key that is already gone only skips the removal.
            mAccessTable.Remove(iOldKey)
            iAccPtr.ObjectKey = iNewKey
            mAccessTable.Add(iNewKey, iAccPtr)
        End Sub
        ''' <summary>
        ''' Remove accesspointer
        ''' </summary>
        ''' <param name="iObjectKey"></param>
        ''' <remarks></remarks>
        Friend Sub Remove(ByVal iObjectKey As String)
            mAccessTable.Remove(iObjectKey)
        End Sub
        ''' <summary>
        ''' get the MDITEM key from HTML
        ''' </summary>
        ''' <param name="iHTMLID"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function MDItemKeyfromHTMLID(ByVal iHTMLID As String) As String
            ' Same scan as getAccessPtrByHTMLID, returning the key instead; an empty string means
            ' no match.
            Dim lEnumerator As IEnumerator = mAccessTable.GetEnumerator
            lEnumerator.Reset()
            Do While lEnumerator.MoveNext()
                Dim lKey As String = CType(lEnumerator.Current, String)
                If mAccessTable.Item(lKey).HTMLID = iHTMLID Then
                    Return (lKey)
                End If
            Loop
            Return ("")

        End Function

        ''' <summary>
        ''' Points the table's pointers into another extracts document through
        ''' MapAccessPtrToXMLNode, matching each by its HTML id.
        ''' </summary>
        Friend Sub RealignNodesWithExtractxx(ByVal iExtractsDoc As BExXMLDoc)
            Dim lEnumerator As IEnumerator = mAccessTable.GetEnumerator


            lEnumerator.Reset()
            Do While lEnumerator.MoveNext()
                Dim lKey As String = CType(lEnumerator.Current, String)
                Dim lAP As AccessPtr = mAccessTable.Item(lKey)
                If lAP.CloneList Is Nothing Then
                    For Each lp As ObjectKeyAccess.AccessPtr In lAP.CloneList
                        MapAccessPtrToXMLNode(lp, iExtractsDoc)
                    Next
                Else
                    MapAccessPtrToXMLNode(lAP, iExtractsDoc)
                End If
            Loop
        End Sub

        Private Sub MapAccessPtrToXMLNode(ByVal iactptr As ObjectKeyAccess.AccessPtr, ByVal iExtractsDoc As BExXMLDoc)
            Dim lXML As XmlElement
            ' The idptr is found by its id attribute; when none matches, the pointer is left
            ' unchanged.
            lXML = CType(iExtractsDoc.SelectSingleNode("//" + BINamespaceManager.biprefix + ":idptr[@id='" + iactptr.HTMLID + "']", BINamespaceManager.xmlnsmgr), XmlElement)
            If Not lXML Is Nothing Then
                'second call - repointering
                lXML.SetAttribute("REPOINTERED", "true")
                ' The idptr is marked REPOINTERED, and the pointer moves from the wrapper to the
                ' wrapper's first child.
                iactptr.pNode = CType(lXML.FirstChild, XmlElement)
            End If
        End Sub

        ''' <summary>
        ''' Returns pNode itself when its qualified name starts with "bi:" and is neither PACKIT nor
        ''' idptr. Otherwise it searches from pNode's first child for the first bi element that is
        ''' not PACKIT.
        ''' </summary>
        Friend Shared Function AccessPtrToXMLNode(ByVal iActPtr As ObjectKeyAccess.AccessPtr) As XmlElement
            If iActPtr.pNode.Name <> "bi:PACKIT" AndAlso iActPtr.pNode.Name <> "bi:idptr" AndAlso iActPtr.pNode.Name.StartsWith("bi:") Then
                Return iActPtr.pNode
            Else
                Return ObjectKeyAccess.FindFirstNonPackitBINode(iActPtr.pNode.FirstChild)
            End If

        End Function
        ''' <summary>
        ''' Find open node
        ''' </summary>
        ''' <param name="iNode"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function FindFirstNonPackitBINode(ByVal iNode As XmlNode, Optional ByVal iDepth As Integer = 0) As XmlElement
            ' Depth-first search through first children and then next siblings, with both kinds of
            ' step counting toward the limit of 5. Elements outside the bi namespace are descended
            ' into. For example, a PACKIT at depth 0 holding a bi:item returns the item found at
            ' depth 1.
            If iNode Is Nothing OrElse iDepth > 5 Then Return Nothing
            If iNode.NodeType = XmlNodeType.Element AndAlso iNode.NamespaceURI = BINamespaceManager.biuri AndAlso iNode.LocalName <> "PACKIT" Then
                Return CType(iNode, XmlElement)
            Else
                Dim lEL As XmlElement
                lEL = FindFirstNonPackitBINode(iNode.FirstChild, iDepth + 1)
                If Not lEL Is Nothing Then Return lEL
                Return FindFirstNonPackitBINode(iNode.NextSibling, iDepth + 1)
            End If
        End Function
        ''' <summary>
        ''' Extract the access pointers into conversion table from idptr content -> HTML View source 
        ''' </summary>
        ''' <param name="iIDGenerationDoc"></param>
        ''' <remarks></remarks>
        Friend Sub ExtractAccessPointers(ByVal iIDGenerationDoc As BExXMLDoc)

            ' Rebuilds the table from scratch, creating the table on first use and clearing any
            ' previous pointers.
            If mAccessTable Is Nothing Then mAccessTable = New AccessPtrCollection

            mAccessTable.Clear()

            Dim lIdptrList As XmlNodeList

            lIdptrList = iIDGenerationDoc.SelectNodes("//" + BINamespaceManager.biprefix + ":idptr", BINamespaceManager.xmlnsmgr)

            For Each lIdptr As XmlElement In lIdptrList

                Dim lAP As AccessPtr

                ' ptrtype HTML marks the pointer as mastered in HTML, and anything else as
                ' mastered in the extracts; both kinds keep the idptr as pNode.
                If lIdptr.GetAttribute("ptrtype") = "HTML" Then
                    lAP = New AccessPtr(AccessPtr.EnumMasterLocation.InHTML, lIdptr.GetAttribute("key"), lIdptr.GetAttribute("id"), lIdptr.GetAttribute("htmltag"), StringToObjectType(lIdptr.GetAttribute("type")))

                    lAP.pNode = lIdptr
                Else
                    lAP = New AccessPtr(AccessPtr.EnumMasterLocation.InExtracts, lIdptr.GetAttribute("key"), lIdptr.GetAttribute("id"), lIdptr.GetAttribute("htmltag"), StringToObjectType(lIdptr.GetAttribute("type")))
                    lAP.pNode = lIdptr
                End If

                Try
                    mAccessTable.Add(lAP.ObjectKey, lAP)
                Catch ex As Exception
                    ' If Add throws, the pointer is attached as a clone of the entry already under
                    ' that key.
                    mAccessTable.Item(lAP.ObjectKey).AddClone(lAP) ' For aligning not created yet!
                    Log.Debug.Fail("Invalid (nonunique) Key?" + ex.Message, "")
                    Log.Debug.Exception("$ Access Pointer Addition Failed " + lIdptr.OuterXml, ex)
                End Try
            Next
        End Sub
        ''' <summary>
        ''' convert stringto accessptr
        ''' </summary>
        ''' <param name="iStr"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function StringToObjectType(ByVal iStr As String) As EnumObjectType
            ' Matching is exact and case-sensitive, so "Item" or an empty string gives UNKNOWN.
            If iStr = String.Empty Then Return EnumObjectType.UNKNOWN

            Try
                If iStr.Equals("item") Then Return EnumObjectType.ITEM
                If iStr.Equals("data_provider") Then Return EnumObjectType.DATA_PROVIDER
                If iStr.Equals("command") Then Return EnumObjectType.COMMAND
                If iStr.Equals("script") Then Return EnumObjectType.SCRIPT

                Return EnumObjectType.UNKNOWN
            Catch ex As Exception
                Log.Debug.Assert(Not TrcApp.TraceVerbose, "Strange Objecttype" + iStr, "")
                Return EnumObjectType.UNKNOWN
            End Try
        End Function

    End Class

End Class
