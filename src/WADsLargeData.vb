Option Explicit On
Option Strict On

Imports System.Xml
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.wad.WADServices
Imports com.sap.bi.et.common.appl

''' <summary>
''' Replaces the content of large parameters. There is (at some time) a defined list which parameters
''' are "large". (Should be in customizing, but where?). The objective is that the content is kept in the client, and
''' the server only sends/gets another string as long as the client has not expanded this string. Replacing is done by an object
''' we call <see cref="WADsLargeData"/>. This is itself a singleton that keeps an association of keys and their original contents
''' for all the objects. Class side operations look if there is an extraction and if so use it to insert the content, or
''' a a large parameter and if so extract the content, replacing it by a key of the form biLargeData:key.
''' </summary>
Public Class WADsLargeData

    Private Const cLargeValueKey As String = "biLargeData:"
    ''' <summary>
    ''' Shared by every document in the process and maps keys to stored content. Nothing in this
    ''' class removes an entry, so stored content stays for the lifetime of the process.
    ''' </summary>
    Private Shared sLargeData As New Hashtable ' Translate keys to Values given by the objects

    ''' <summary>
    ''' Injection is required for the client only.
    ''' </summary>
    ''' <param name="iXmlElement"></param>
    Public Shared Sub injectLargeData(ByRef iXmlElement As XmlElement)
        Dim lcontinue As Boolean = True

        Dim lParentToStartWith As XmlNode
        Dim lParentNode As XmlNode
        Dim lRunningNode As XmlElement
        lRunningNode = iXmlElement
        ' The document element has no parent element to climb to, so the loop is skipped and
        ' only the document is walked.
        If lRunningNode Is iXmlElement.OwnerDocument.DocumentElement Then
            lcontinue = False
            lParentToStartWith = Nothing
        End If

        ' Climb to the topmost ancestor. If the chain reaches the document element, the
        ' element is attached and the walk of the whole document covers it. If it ends at a
        ' node without a parent, the element sits in a detached subtree that the document walk
        ' never reaches, so that subtree root is walked first.
        Do While lcontinue
            lParentNode = lRunningNode.ParentNode
            If lParentNode IsNot Nothing Then
                If iXmlElement.OwnerDocument.DocumentElement Is lParentNode Then
                    lcontinue = False
                    lParentToStartWith = Nothing
                Else
                    lcontinue = True
                    If TypeOf lParentNode Is XmlElement Then
                        lRunningNode = CType(lParentNode, XmlElement)
                    Else
                        ' A detached subtree under a document fragment is walked from the
                        ' fragment.
                        lParentToStartWith = lParentNode
                        lcontinue = False
                    End If
                End If
            Else
                lcontinue = False
                lParentToStartWith = lRunningNode
            End If
        Loop

        If lParentToStartWith IsNot Nothing Then
            sinjectLargeData(lParentToStartWith)
        End If
        sinjectLargeData(iXmlElement.OwnerDocument.DocumentElement)
    End Sub ' injectLargeData

    ''' <summary>
    ''' Injection is required for the client only.
    ''' </summary>
    ''' <param name="iXMLDoc"></param>
    Public Shared Sub injectLargeData(ByVal iXMLDoc As BExXMLDoc)
        sinjectLargeData(iXMLDoc.DocumentElement)
    End Sub ' injectLargeData

    ''' <summary>
    ''' At least in standalone we operate directly on the document.So isNodeAttached is not required to
    ''' be checked. Since sometimes the parameter nodes are inline in, we always start from scratch.
    ''' </summary>
    ''' <param name="iNode"></param>
    Public Shared Sub sinjectLargeData(ByVal iNode As XmlNode)
        If iNode Is Nothing Then
            Return
        End If

        If iNode.NodeType = XmlNodeType.Element Then
            If iNode.LocalName = "param" AndAlso iNode.NamespaceURI = BINamespaceManager.biuri Then
                Dim lMetaInfo As WADcMetadata.ParamEntry
                lMetaInfo = WADcMetadata.getParameter(CType(iNode, XmlElement).GetAttribute("name"))
                If lMetaInfo IsNot Nothing Then
                    If lMetaInfo.ParamType = "OPAQUEXML" OrElse lMetaInfo.ParamType = "RAW" Then
                        ' This is the reverse of extraction. A parameter that still has
                        ' children has no key to expand, so only an empty one whose key is in
                        ' the table gets its stored markup back as InnerXml. The value
                        ' attribute holding the key is then dropped.
                        If iNode.FirstChild Is Nothing Then
                            Dim lKey As String
                            lKey = extractKey(CType(iNode, XmlElement))
                            If lKey IsNot Nothing Then
                                If sLargeData.ContainsKey(lKey) Then
                                    BExXMLShared.removeAllChildren(iNode) ' Remove "if present" (did I mention this is a case the -1 comes from markup in an xhtml) 
                                    iNode.InnerXml = CStr(sLargeData.Item(lKey))
                                    CType(iNode, XmlElement).RemoveAttribute("value")
                                End If
                            End If
                        End If
                    ElseIf lMetaInfo.ParamType = "ESCAPED" _
                            OrElse lMetaInfo.F4Type = "ET" Then
                        If TypeOf iNode Is XmlElement Then
                            Dim lNode As XmlElement = CType(iNode, XmlElement)
                            Dim lValue As String
                            lValue = lNode.GetAttribute("value")
                            If lValue IsNot Nothing Then
                                If lValue.StartsWith(cLargeValueKey) Then
                                    Dim lKey As String
                                    lKey = extractKey(lNode)
                                    If lKey IsNot Nothing Then
                                        If sLargeData.ContainsKey(lKey) Then
                                            Dim lContent As String
                                            lContent = CStr(sLargeData.Item(lKey))
                                            ' Escaped values go back into the attribute itself,
                                            ' overwriting the key.
                                            lNode.SetAttribute("value", lContent)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' Recurses into the first child and then the next sibling, so stack depth grows with
        ' nesting depth plus the number of following siblings.
        sinjectLargeData(iNode.FirstChild)
        sinjectLargeData(iNode.NextSibling)
    End Sub ' sinjectLargeData

    ''' <summary>
    ''' Converts all large data into a value entry like biLargeData:KEY. Keys are created by getKeyXX.
    ''' Currently the content is stored along with the key. This is wrong for keys that represent static data like
    ''' an empty parameter, and unneeded for cases where the content is initial and the key determines this.
    ''' </summary>
    ''' <param name="iXmlNode"></param>
    ''' <remarks></remarks>
    Public Shared Sub extractLargeData(ByRef iXmlNode As XmlNode)
        Dim lcontinue As Boolean = True

        Dim lParentToStartWith As XmlNode
        Dim lParentNode As XmlNode
        Dim lRunningNode As XmlNode
        lRunningNode = iXmlNode
        If lRunningNode Is iXmlNode.OwnerDocument.DocumentElement Then
            lcontinue = False
            lParentToStartWith = Nothing
        End If

        ' This is the same climb as in injectLargeData, but over any XmlNode. A detached
        ' subtree whose top is, for example, a document fragment is therefore walked from that
        ' topmost node.
        Do While lcontinue
            lParentNode = lRunningNode.ParentNode
            If lParentNode IsNot Nothing Then
                If iXmlNode.OwnerDocument.DocumentElement Is lParentNode Then
                    lcontinue = False
                    lParentToStartWith = Nothing
                Else
                    lcontinue = True
                    lRunningNode = lParentNode
                End If
            Else
                lcontinue = False
                lParentToStartWith = lRunningNode
            End If
        Loop

        If lParentToStartWith IsNot Nothing Then
            sextractLargeData(lParentToStartWith)
        End If
        sextractLargeData(iXmlNode.OwnerDocument.DocumentElement)
    End Sub

    Public Shared Sub extractLargeData(ByVal iXMLDoc As BExXMLDoc)
        sextractLargeData(iXMLDoc.DocumentElement)
    End Sub

    ''' <summary>
    ''' Creates a new key.
    ''' </summary>
    ''' <returns></returns>
    Private Shared Function getKeyXX(ByVal iData As String) As String
        Return BExGuid.GetGuid25()
    End Function ' getKey

    ''' <summary>
    ''' First check if this data are already stored. If so we take the same key, this requires filters (and possibly others)
    ''' do not change data too much if it is unchanged.
    ''' </summary>
    ''' <param name="iData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function Add(ByVal iData As String) As String
        ' Identical content reuses the key it already has, so extracting an unchanged
        ' parameter again yields the same biLargeData: value instead of a new one. Both
        ' ContainsValue and the loop scan every entry, so the cost grows with the size of the
        ' table.
        If sLargeData.ContainsValue(iData) Then
            Dim lEntry As DictionaryEntry
            For Each lEntry In sLargeData
                If CStr(lEntry.Value) = iData Then
                    Return CStr(lEntry.Key)
                End If
            Next
        End If
        Dim lKey As String
        lKey = BExGuid.GetGuid25()
        sLargeData.Add(lKey, iData)
        Return lKey
    End Function

    ''' <summary>
    ''' iNode is to be checked if it contains largeData, and so should be replaced by a key.
    ''' </summary>
    ''' <param name="iNode"></param>
    Private Shared Sub sextractLargeData(ByVal iNode As XmlNode)
        If iNode IsNot Nothing Then
            If iNode.NodeType = XmlNodeType.Element Then
                ' Even if element removed, all or some childs may still be parameter nodes, so check.
                extractLargeDataOnNode(iNode)
            End If
            sextractLargeData(iNode.FirstChild)
            sextractLargeData(iNode.NextSibling)
        End If
    End Sub ' sextractLargeData

    Private Shared Sub extractLargeDataOnNode(ByVal iNode As XmlNode)
        If iNode.LocalName = "param" AndAlso iNode.NamespaceURI = BINamespaceManager.biuri Then
            Dim lMetaInfo As WADcMetadata.ParamEntry
            lMetaInfo = WADcMetadata.getParameter(CType(iNode, XmlElement).GetAttribute("name"))
            If lMetaInfo IsNot Nothing Then
                If lMetaInfo.ParamType = "OPAQUEXML" _
                        OrElse lMetaInfo.ParamType = "RAW" Then
                    ' Only the first child is stored, as its OuterXml. The key goes into the
                    ' value attribute and the child is removed. The assert expects no further
                    ' children, since any would stay behind without a key.
                    If iNode.FirstChild IsNot Nothing Then
                        Dim lKey As String
                        ' Next line could be setLargeParameter to keep things general.
                        ' For SP 0 only methods supporting CDATA are allowed
                        lKey = Add(iNode.FirstChild.OuterXml() _
                                   )
                        CType(iNode, XmlElement).SetAttribute("value", getHTMLKey(lKey))
                        iNode.FirstChild.RemoveAll()
                        iNode.RemoveChild(iNode.FirstChild)
                        Log.Debug.Assert(iNode.ChildNodes.Count = 0, "No information provided", "")
                    End If
                ElseIf lMetaInfo.ParamType = "ESCAPED" _
                        OrElse lMetaInfo.F4Type = "ET" Then
                    If iNode.Attributes.Count <> 0 Then
                        If TypeOf iNode Is XmlElement AndAlso Not isKey(CType(iNode, XmlElement).GetAttribute("value")) Then
                            Dim lKey As String
                            ' The whole value attribute text becomes the stored content, and
                            ' the attribute is replaced by its key. A key already there stays.
                            lKey = Add(CType(iNode, XmlElement).GetAttribute("value"))
                            CType(iNode, XmlElement).SetAttribute("value", getHTMLKey(lKey))
                        End If
                    End If
                End If
            End If
        End If
    End Sub ' extractLargeDataOnNode

    ' was WADcWebPage.ParamEntry.getValue
    ' name to become <objectName-methodName>
    Public Shared Function getLargeData(ByVal iKeyString As String) As String
        Dim lKey As String = extractKey(iKeyString)
        ' A string without the prefix is looked up as String.Empty.
        If sLargeData.ContainsKey(lKey) Then
            Return CStr(sLargeData.Item(lKey))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Extracts. Allows also an attribute content set to parameter node.
    ''' </summary>
    ''' <param name="iParamNode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function extractKey(ByVal iParamNode As XmlElement) As String
        Return extractKey(iParamNode.GetAttribute("value"))
    End Function

    ''' <summary>
    ''' Tests whether iKey is a Key (has prefix biLargeData)
    ''' </summary>
    ''' <param name="iKey"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function isKey(ByVal iKey As String) As Boolean
        ' Relies on extractKey returning String.Empty for non-keys, so "biLargeData:" alone
        ' does not count as a key.
        Return extractKey(iKey) <> String.Empty
    End Function

    ''' <param name="iKey"></param>
    ''' <remarks></remarks>
    Public Shared Function extractKey(ByVal iKey As String) As String
        ' iKey must not be Nothing. For "biLargeData:ab12" the result is "ab12". Any string
        ' without the prefix, and the bare prefix itself, give String.Empty.
        If iKey.StartsWith(cLargeValueKey) Then
            Return iKey.Substring(cLargeValueKey.Length)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Make cLargeValueKey part of the key string. To be used where the key string becomes the value
    ''' of an attribute.
    ''' </summary>
    ''' <param name="iKey"></param>
    ''' <returns></returns>
    Public Shared Function getHTMLKey(ByVal iKey As String) As String
        ' This is the inverse of extractKey: "ab12" becomes "biLargeData:ab12".
        Return cLargeValueKey & iKey
    End Function

    ' was WADcWebPage.Paramvalue, except that the nametype is in WADsBIXDoc.Simple
    ' It should be removed in favour of <objectName-methodName>
    Public Shared Sub setLargeParameter(ByVal iNode As XmlElement, ByVal iParamName As String, ByVal iValue As String)
        setLargeParameterValue(WADsBIXDoc.Simple.getParameterNodeCreating(iNode, iParamName), iValue)
    End Sub

    ' was WADcWebPage.Paramvalue, except that the nametype is in WADsBIXDoc.Simple
    Public Shared Function getLargeParameterValueOrDefault(ByVal iNode As XmlElement, ByVal iParamName As String, ByVal iValue As String, ByVal iDefault As String) As String
        Dim lnode As XmlElement
        lnode = WADsBIXDoc.Simple.getParameterNode(iNode, iParamName)
        If lnode Is Nothing Then
            Return iDefault
        Else
            Return getLargeParameterValue(lnode, iDefault)
        End If
    End Function

    ' was WADcWebPage.ParamEntry.SetValue
    ' name to become <objectName-methodName>
    ''' <summary>
    ''' Sets new value on param
    ''' </summary>
    ''' <param name="iNode"></param>
    ''' <param name="iValue"></param>
    ''' <remarks></remarks>
    Public Shared Sub setLargeParameterValue(ByVal iNode As XmlElement, ByVal iValue As String)
        Dim lKey As String
        ' Next line could be setLargeParameter to keep things general.
        ' For SP 0 only methods supporting CDATA are allowed
        lKey = Add(iValue _
                   )
        iNode.SetAttribute("value", getHTMLKey(lKey))
        If iNode.FirstChild IsNot Nothing Then
            iNode.FirstChild.RemoveAll()
            iNode.RemoveChild(iNode.FirstChild)
        End If
    End Sub

    ''' <summary>
    ''' Copy of setParameterXmlContent in the parameterNode, extended for LargeData
    ''' </summary>
    ''' <param name="iParam"></param>
    ''' <param name="iStr"></param>
    ''' <param name="iPrefix"></param>
    ''' <param name="iNSURI"></param>
    ''' <remarks></remarks>
    Public Shared Sub setParameterXMLContent(ByVal iParam As XmlElement, ByVal iStr As String, ByVal iPrefix As String, ByVal iNSURI As String)
        Dim lLargeNode As XmlElement
        ' The document's mass-update flag is forced on while the parameter is rewritten. Its
        ' previous state is restored afterwards, so a caller already in mass-update mode stays
        ' in it.
        Dim lOldMMode As Boolean = False

        If TypeOf iParam.OwnerDocument Is BExXMLDoc Then
            lOldMMode = CType(iParam.OwnerDocument, BExXMLDoc).MassUpdateInProgress
            CType(iParam.OwnerDocument, BExXMLDoc).MassUpdateInProgress = True
        End If

        lLargeNode = WADsBIXDoc.FakeInsertNSP(iStr, iPrefix, iNSURI)
        ' The old value and children are cleared first so the parameter holds only the new
        ' content.
        iParam.RemoveAttribute("value")
        BExXMLServices.BExXMLShared.removeAllChildren(iParam)

        ' If no node comes back, the parameter is left with neither value nor children.
        If lLargeNode IsNot Nothing Then
            ' ImportNode gives a deep copy owned by this document. InsertBefore with Nothing
            ' as reference appends it, here as the only child.
            lLargeNode = CType(iParam.OwnerDocument.ImportNode(lLargeNode, True), XmlElement)
            iParam.InsertBefore(lLargeNode, Nothing)

            ' Large value handling. Note that in BEx this is done by a special method that does the frontend->backend/OLAP engine(?) translation
            ' a check will show, if the same effect can be achieved more easily here: Currently no frontend filters here.
            extractLargeDataOnNode(iParam)
        End If

        If TypeOf iParam.OwnerDocument Is BExXMLDoc Then
            CType(iParam.OwnerDocument, BExXMLDoc).MassUpdateInProgress = lOldMMode
        End If
    End Sub  ' setParameterXMLContent

    ''' <summary>
    ''' Copy of getParamValueXMLContent
    ''' </summary>
    ''' <param name="iParam"></param>
    ''' <param name="iNSURI"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getParamValueXMLContent(ByVal iParam As XmlElement, ByVal iNSURI As String) As String
        Dim lValue As String = Nothing
        If iParam.HasAttribute("value") Then
            ' A keyed value is resolved through the shared table; a key not in the table gives
            ' Nothing and ends as an empty result. Any other value is parsed as literal XML.
            If isKey(iParam.GetAttribute("value")) Then
                lValue = getLargeData(iParam.GetAttribute("value"))
            Else
                lValue = iParam.GetAttribute("value")
            End If

            Dim lbexdoc As BExXMLDoc
            lbexdoc = New BExXMLDoc
            ' Without a resolver, LoadXml does not fetch external DTDs or entities referenced
            ' by the stored content.
            lbexdoc.XmlResolver = Nothing
            Try
                If lValue IsNot Nothing And lValue <> "" Then
                    lbexdoc.LoadXml(lValue)
                Else
                    Return ""
                End If

                BExXMLShared.ForcePrefix(lbexdoc.DocumentElement, "", iNSURI)

                Return lbexdoc.OuterXml
            Catch ex As Exception
                Log.Push("Strange PArameter value in " & iParam.OuterXml() & vbCrLf _
                    & " expected xml, got " & lValue)
                Return ""
            End Try
        End If

        Try
            ' This is reached only when there is no value attribute. A first child that is not
            ' an element makes the cast throw, and the catch logs it and returns empty.
            If CType(iParam.FirstChild, XmlElement) IsNot Nothing Then
                Dim lbexdoc As BExXMLDoc
                lbexdoc = New BExXMLDoc(CType(iParam.FirstChild, XmlElement))
                BExXMLShared.ForcePrefix(lbexdoc.DocumentElement, "", iNSURI)

                Return lbexdoc.OuterXml
            Else
                Return ""
            End If
        Catch ex As Exception
            Log.Push("Strange PArameter value in " & iParam.OuterXml() & vbCrLf _
                & " expected xml, got " & lValue)
            Return ""
        End Try
    End Function  ' getParamValueXMLContent

    ' was WADcWebPage.ParamEntry.getValue
    ' name to become <objectName-methodName>
    Public Shared Function getLargeParameterValue(ByVal iNode As XmlElement, ByVal iDefault As String) As String
        If iNode Is Nothing Then
            Return iDefault
        ElseIf iNode.HasAttribute("value") = False _
                AndAlso iNode.FirstChild Is Nothing Then
            Return iDefault
        ElseIf iNode.HasAttribute("value") Then
            Dim lKey As String = extractKey(iNode)
            ' A value attribute that does not carry a key from the table yields iDefault, even
            ' when it holds plain text. Children are consulted only when there is no value
            ' attribute.
            If sLargeData.ContainsKey(lKey) Then
                Return CStr(sLargeData.Item(lKey))
            Else
                Return iDefault
            End If
        ElseIf iNode.FirstChild IsNot Nothing Then
            Return iNode.InnerXml
        Else
            Return iDefault
        End If
    End Function

End Class ' WADsLargeData
