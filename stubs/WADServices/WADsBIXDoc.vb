' Stand-in for the parameter and XPath services of the maker's template services assembly
' (com.sap.bi.et.wad.WADServices.WADsBIXDoc), written from what its callers need.
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Collections.Generic
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.wad.wadconst

Namespace com.sap.bi.et.wad.WADServices

    Partial Public Class WADsBIXDoc

        Public Enum EnumNameType
            Item
            DataProvider
        End Enum

        Public Shared Function GetXPATHValueorDBNull(ByVal iNode As XmlNode, ByVal iXPath As String) As Object
            Dim lNode As XmlNode = iNode.SelectSingleNode(iXPath, BINamespaceManager.xmlnsmgr)
            If lNode Is Nothing Then Return DBNull.Value
            Return lNode.Value
        End Function

        ''' <summary>
        ''' Sets the value at the path below the node, creating each missing step. Steps are
        ''' separated by "/"; a step "prefix:name" with an optional predicate of the form
        ''' [@a='x' and @b='y'] is looked up first and, when absent, created as an element with
        ''' those attributes; "." stays in place; the last step may be "@attr" (the attribute is
        ''' set) or an element step (its text is set).
        ''' </summary>
        Public Shared Sub SetXPATHCreating(ByVal iNode As XmlElement, ByVal iXPath As String, ByVal iValue As String)
            Dim lSteps As List(Of String) = SplitSteps(iXPath)
            Dim lCurrent As XmlElement = iNode
            For i As Integer = 0 To lSteps.Count - 1
                Dim lStep As String = lSteps(i).Trim()
                If lStep = "." Then Continue For
                If lStep.StartsWith("@") Then
                    If i <> lSteps.Count - 1 Then Throw New ArgumentException("An attribute step must be the last: " & iXPath)
                    SetQualifiedAttribute(lCurrent, lStep.Substring(1), iValue)
                    Return
                End If
                Dim lNext As XmlElement = TryCast(lCurrent.SelectSingleNode(lStep, BINamespaceManager.xmlnsmgr), XmlElement)
                If lNext Is Nothing Then
                    lNext = CreateStepElement(lCurrent, lStep, iXPath)
                    lCurrent.AppendChild(lNext)
                End If
                lCurrent = lNext
            Next
            lCurrent.InnerText = iValue
        End Sub

        ''' <summary>The steps of a relative path: split at each "/" outside brackets and quotes.</summary>
        Private Shared Function SplitSteps(ByVal iXPath As String) As List(Of String)
            Dim lSteps As New List(Of String)
            Dim lDepth As Integer = 0
            Dim lQuote As Char = ChrW(0)
            Dim lStart As Integer = 0
            If iXPath.StartsWith("/") Then Throw New ArgumentException("Only relative paths can be created: " & iXPath)
            For i As Integer = 0 To iXPath.Length - 1
                Dim c As Char = iXPath(i)
                If lQuote <> ChrW(0) Then
                    If c = lQuote Then lQuote = ChrW(0)
                ElseIf c = "'"c OrElse c = """"c Then
                    lQuote = c
                ElseIf c = "["c Then
                    lDepth += 1
                ElseIf c = "]"c Then
                    lDepth -= 1
                ElseIf c = "/"c AndAlso lDepth = 0 Then
                    If i = lStart Then Throw New ArgumentException("Only child steps can be created: " & iXPath)
                    lSteps.Add(iXPath.Substring(lStart, i - lStart))
                    lStart = i + 1
                End If
            Next
            lSteps.Add(iXPath.Substring(lStart))
            Return lSteps
        End Function

        ''' <summary>A new element for a step "prefix:name[@a='x' and ...]", in the owner document of the parent.</summary>
        Private Shared Function CreateStepElement(ByVal iParent As XmlElement, ByVal iStep As String, ByVal iXPath As String) As XmlElement
            Dim lMatch As Match = Regex.Match(iStep, "^\s*(?:([\w.-]+):)?([\w.-]+)\s*(?:\[(.*)\])?\s*$", RegexOptions.Singleline)
            If Not lMatch.Success Then Throw New ArgumentException("Step cannot be created: " & iStep & " in " & iXPath)
            Dim lPrefix As String = lMatch.Groups(1).Value
            Dim lURI As String = If(lPrefix = String.Empty, String.Empty, BINamespaceManager.xmlnsmgr.LookupNamespace(lPrefix))
            If lURI Is Nothing Then Throw New ArgumentException("Unknown prefix " & lPrefix & " in " & iXPath)
            Dim lElement As XmlElement = iParent.OwnerDocument.CreateElement(lPrefix, lMatch.Groups(2).Value, lURI)
            If lMatch.Groups(3).Success Then
                Dim lPredicate As String = lMatch.Groups(3).Value
                Dim lCondition As New Regex("^\s*@([\w.:-]+)\s*=\s*(?:'([^']*)'|""([^""]*)"")\s*(?:and\s+|$)")
                Do While lPredicate.Trim() <> String.Empty
                    Dim lPart As Match = lCondition.Match(lPredicate)
                    If Not lPart.Success Then Throw New ArgumentException("Predicate cannot be created: " & iStep & " in " & iXPath)
                    SetQualifiedAttribute(lElement, lPart.Groups(1).Value, lPart.Groups(2).Value & lPart.Groups(3).Value)
                    lPredicate = lPredicate.Substring(lPart.Length)
                Loop
            End If
            Return lElement
        End Function

        Private Shared Sub SetQualifiedAttribute(ByVal iElement As XmlElement, ByVal iName As String, ByVal iValue As String)
            Dim lColon As Integer = iName.IndexOf(":"c)
            If lColon < 0 Then
                iElement.SetAttribute(iName, iValue)
            Else
                iElement.SetAttribute(iName.Substring(lColon + 1), BINamespaceManager.xmlnsmgr.LookupNamespace(iName.Substring(0, lColon)), iValue)
            End If
        End Sub

        Public Shared Sub RemoveXPathNodes(ByVal iNode As XmlNode, ByVal iXPath As String)
            For Each lNode As XmlNode In iNode.SelectNodes(iXPath, BINamespaceManager.xmlnsmgr)
                If TypeOf lNode Is XmlAttribute Then
                    CType(lNode, XmlAttribute).OwnerElement.RemoveAttributeNode(CType(lNode, XmlAttribute))
                ElseIf lNode.ParentNode IsNot Nothing Then
                    lNode.ParentNode.RemoveChild(lNode)
                End If
            Next
        End Sub

        ''' <summary>The direct bi:param child of that name; a new empty one (name only) when there is none.</summary>
        Public Shared Function CreateEmptyParamIfMissing(ByVal iNode As XmlElement, ByVal iName As String) As XmlElement
            Return Simple.getParameterNodeCreating(iNode, iName)
        End Function

        ''' <summary>
        ''' The direct bi:param child of that name, created when missing, takes the value; the
        ''' text attribute too when a text is given. Its nested parameters stay.
        ''' </summary>
        Public Shared Function CreateOverwriteParam(ByVal iNode As XmlElement, ByVal iName As String, ByVal iValue As String, ByVal iText As String) As XmlElement
            Dim lParam As XmlElement = Simple.getParameterNodeCreating(iNode, iName)
            lParam.SetAttribute("value", iValue)
            If iText IsNot Nothing Then lParam.SetAttribute("text", iText)
            Return lParam
        End Function

        ''' <summary>Sets one attribute of the direct bi:param child of that name, created when missing.</summary>
        Public Shared Sub CreateOverwriteParamAttribute(ByVal iNode As XmlNode, ByVal iName As String, ByVal iAttribute As String, ByVal iValue As String)
            Simple.getParameterNodeCreating(CType(iNode, XmlElement), iName).SetAttribute(iAttribute, iValue)
        End Sub

        ''' <summary>Attributes that name an element or tie it to the library; CopyAttribs leaves them.</summary>
        Private Shared ReadOnly msOwnAttributes() As String = {"name", "webitem", "islibitem", "isnew", "islocked", "ismodified"}

        ''' <summary>
        ''' Every attribute of the source is set on the target, except namespace declarations and
        ''' the attributes that name the element or tie it to the library (name, webitem,
        ''' islibitem and the library flags).
        ''' </summary>
        Public Shared Sub CopyAttribs(ByVal iTarget As XmlElement, ByVal iSource As XmlElement)
            If iTarget Is Nothing OrElse iSource Is Nothing OrElse iTarget Is iSource Then Return
            For Each lAttr As XmlAttribute In iSource.Attributes
                If lAttr.NamespaceURI = "http://www.w3.org/2000/xmlns/" Then Continue For
                If lAttr.NamespaceURI = String.Empty AndAlso Array.IndexOf(msOwnAttributes, lAttr.LocalName) >= 0 Then Continue For
                iTarget.SetAttribute(lAttr.LocalName, lAttr.NamespaceURI, lAttr.Value)
            Next
        End Sub

        ''' <summary>
        ''' A copy of each direct bi:param of the source goes to the target, replacing the
        ''' target's direct parameter of the same name (in its place) or appended.
        ''' </summary>
        Public Shared Sub CopyBIParam(ByVal iTarget As XmlElement, ByVal iSource As XmlElement)
            If iTarget Is Nothing OrElse iSource Is Nothing OrElse iTarget Is iSource Then Return
            For Each lParam As XmlNode In iSource.ChildNodes
                If Not IsBIElement(lParam, "param") Then Continue For
                Dim lCopy As XmlNode = iTarget.OwnerDocument.ImportNode(lParam, True)
                Dim lOld As XmlElement = Simple.getParameterNode(iTarget, CType(lParam, XmlElement).GetAttribute("name"))
                If lOld Is Nothing Then
                    iTarget.AppendChild(lCopy)
                Else
                    iTarget.ReplaceChild(lCopy, lOld)
                End If
            Next
        End Sub

        ''' <summary>A deep copy of each child node of the source is appended to the target.</summary>
        Public Shared Sub CopyChildren(ByVal iTarget As XmlElement, ByVal iSource As XmlElement)
            If iTarget Is Nothing OrElse iSource Is Nothing OrElse iTarget Is iSource Then Return
            For Each lChild As XmlNode In iSource.ChildNodes
                iTarget.AppendChild(iTarget.OwnerDocument.ImportNode(lChild, True))
            Next
        End Sub

        ''' <summary>True for an element of the bisp namespace with that local name.</summary>
        Private Shared Function IsBIElement(ByVal iNode As XmlNode, ByVal iLocalName As String) As Boolean
            Return iNode IsNot Nothing AndAlso iNode.NodeType = XmlNodeType.Element AndAlso iNode.LocalName = iLocalName AndAlso iNode.NamespaceURI = BINamespaceManager.biuri
        End Function

        Public Shared Function isDPNode(ByVal iNode As XmlNode, ByVal iDeep As Boolean) As Boolean
            Return IsBIElement(iNode, "data_provider")
        End Function

        Public Shared Function isItemNode(ByVal iNode As XmlNode, ByVal iDeep As Boolean) As Boolean
            Return IsBIElement(iNode, "item")
        End Function

        ''' <summary>
        ''' The distinct non-empty values of the attribute on the elements the path selects, in
        ''' document order; empty for no node.
        ''' </summary>
        Public Shared Function GetUniqueAttribValueStringArray(ByVal iNode As XmlNode, ByVal iXPath As String, ByVal iAttribute As String) As String()
            Dim lValues As New List(Of String)
            If iNode Is Nothing Then Return lValues.ToArray()
            For Each lNode As XmlNode In iNode.SelectNodes(iXPath, BINamespaceManager.xmlnsmgr)
                Dim lElement As XmlElement = TryCast(lNode, XmlElement)
                If lElement Is Nothing Then Continue For
                Dim lValue As String = lElement.GetAttribute(iAttribute)
                If lValue <> String.Empty AndAlso Not lValues.Contains(lValue) Then lValues.Add(lValue)
            Next
            Return lValues.ToArray()
        End Function

        ''' <summary>
        ''' The nearest bi:item or bi:data_provider that holds the node (the node itself too when
        ''' asked; an attribute is held by its element); Nothing when there is none.
        ''' </summary>
        Public Shared Function GetBIContextElement(ByVal iNode As XmlNode, ByVal iIncludeSelf As Boolean) As XmlElement
            If iNode Is Nothing Then Return Nothing
            Dim lNode As XmlNode
            If TypeOf iNode Is XmlAttribute Then
                lNode = CType(iNode, XmlAttribute).OwnerElement
            ElseIf iIncludeSelf Then
                lNode = iNode
            Else
                lNode = iNode.ParentNode
            End If
            Do While lNode IsNot Nothing
                If isItemNode(lNode, False) OrElse isDPNode(lNode, False) Then Return CType(lNode, XmlElement)
                lNode = lNode.ParentNode
            Loop
            Return Nothing
        End Function

        ''' <summary>
        ''' True when no bi:item (or bi:data_provider, by the name type) of the document but the
        ''' current node carries the name.
        ''' </summary>
        Public Shared Function IsUniqueName(ByVal iDoc As XmlDocument, ByVal iNameType As EnumNameType, ByVal iNameProposal As String, Optional ByVal iCurrentNode As XmlElement = Nothing) As Boolean
            If iDoc Is Nothing Then Return True
            Dim lPath As String = If(iNameType = EnumNameType.Item, "//bi:item", "//bi:data_provider")
            For Each lElement As XmlElement In iDoc.SelectNodes(lPath, BINamespaceManager.xmlnsmgr)
                If lElement IsNot iCurrentNode AndAlso lElement.GetAttribute("name") = iNameProposal Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' The first of TYPE_1, TYPE_2, ... that is unique in the document; without a type,
        ''' ITEM_n or DATA_PROVIDER_n.
        ''' </summary>
        Public Shared Function GenerateInitialName(ByVal iDoc As XmlDocument, ByVal iNameType As EnumNameType, ByVal iType As String) As String
            Dim lPrefix As String
            If Not String.IsNullOrEmpty(iType) Then
                lPrefix = iType & "_"
            Else
                lPrefix = If(iNameType = EnumNameType.Item, "ITEM_", "DATA_PROVIDER_")
            End If
            Dim lCounter As Integer = 1
            Do Until IsUniqueName(iDoc, iNameType, lPrefix & lCounter)
                lCounter += 1
            Loop
            Return lPrefix & lCounter
        End Function

        ''' <summary>
        ''' Parses the text as an element whose prefix may be undeclared: the prefix is bound to
        ''' the namespace given (an empty prefix to the default namespace); declarations in the
        ''' text win. Nothing for a text that holds no element; malformed text throws.
        ''' </summary>
        Public Shared Function FakeInsertNSP(ByVal iText As String, ByVal iPrefix As String, ByVal iNSURI As String) As XmlElement
            If iText Is Nothing OrElse iText.Trim() = String.Empty Then Return Nothing
            Dim lText As String = Regex.Replace(iText, "^\s*<\?xml[^>]*\?>", "")
            Dim lDoc As New BExXMLDoc
            Dim lNamespaces As New XmlNamespaceManager(lDoc.NameTable)
            lNamespaces.AddNamespace(If(iPrefix, String.Empty), If(iNSURI, String.Empty))
            Dim lContext As New XmlParserContext(lDoc.NameTable, lNamespaces, Nothing, XmlSpace.None)
            Dim lSettings As New XmlReaderSettings With {.ConformanceLevel = ConformanceLevel.Fragment}
            Using lReader As XmlReader = XmlReader.Create(New IO.StringReader(lText), lSettings, lContext)
                lReader.MoveToContent()
                Do Until lReader.EOF
                    Dim lNode As XmlNode = lDoc.ReadNode(lReader)
                    If lNode Is Nothing Then Exit Do
                    If TypeOf lNode Is XmlElement Then Return CType(lNode, XmlElement)
                Loop
            End Using
            Return Nothing
        End Function

        Public Class Simple
            Public Shared Function getParameterNode(ByVal iNode As XmlElement, ByVal iName As String) As XmlElement
                For Each lParam As XmlNode In iNode.ChildNodes
                    If IsBIElement(lParam, "param") AndAlso CType(lParam, XmlElement).GetAttribute("name") = iName Then Return CType(lParam, XmlElement)
                Next
                Return Nothing
            End Function

            Public Shared Function getParameterNodeCreating(ByVal iNode As XmlElement, ByVal iName As String) As XmlElement
                Dim lParam As XmlElement = getParameterNode(iNode, iName)
                If lParam Is Nothing Then
                    lParam = iNode.OwnerDocument.CreateElement(BINamespaceManager.biprefix, "param", BINamespaceManager.biuri)
                    lParam.SetAttribute("name", iName)
                    iNode.AppendChild(lParam)
                End If
                Return lParam
            End Function

            Public Shared Function setParameterIfDistinct(ByVal iNode As XmlElement, ByVal iName As String, ByVal iValue As String) As Boolean
                Dim lParam As XmlElement = getParameterNodeCreating(iNode, iName)
                If lParam.HasAttribute("value") AndAlso lParam.GetAttribute("value") = iValue Then Return False
                lParam.SetAttribute("value", iValue)
                Return True
            End Function
        End Class

    End Class

End Namespace
