' Stand-in for the parameter and XPath services of the maker's template services assembly
' (com.sap.bi.et.wad.WADServices.WADsBIXDoc), written from what its callers need.
Imports System.Xml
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

        Public Shared Sub SetXPATHCreating(ByVal iNode As XmlElement, ByVal iXPath As String, ByVal iValue As String)
            Throw New NotImplementedException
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

        Public Shared Function CreateEmptyParamIfMissing(ByVal iNode As XmlElement, ByVal iName As String) As XmlElement
            Throw New NotImplementedException
        End Function

        Public Shared Function CreateOverwriteParam(ByVal iNode As XmlElement, ByVal iName As String, ByVal iValue As String, ByVal iText As String) As XmlElement
            Throw New NotImplementedException
        End Function

        Public Shared Sub CreateOverwriteParamAttribute(ByVal iNode As XmlNode, ByVal iName As String, ByVal iAttribute As String, ByVal iValue As String)
            Throw New NotImplementedException
        End Sub

        Public Shared Sub CopyAttribs(ByVal iTarget As XmlElement, ByVal iSource As XmlElement)
            Throw New NotImplementedException
        End Sub

        Public Shared Sub CopyBIParam(ByVal iTarget As XmlElement, ByVal iSource As XmlElement)
            Throw New NotImplementedException
        End Sub

        Public Shared Sub CopyChildren(ByVal iTarget As XmlElement, ByVal iSource As XmlElement)
            Throw New NotImplementedException
        End Sub

        Public Shared Function isDPNode(ByVal iNode As XmlNode, ByVal iDeep As Boolean) As Boolean
            Return iNode IsNot Nothing AndAlso iNode.NodeType = XmlNodeType.Element AndAlso iNode.LocalName = "data_provider" AndAlso iNode.NamespaceURI = BINamespaceManager.biuri
        End Function

        Public Shared Function isItemNode(ByVal iNode As XmlNode, ByVal iDeep As Boolean) As Boolean
            Return iNode IsNot Nothing AndAlso iNode.NodeType = XmlNodeType.Element AndAlso iNode.LocalName = "item" AndAlso iNode.NamespaceURI = BINamespaceManager.biuri
        End Function

        Public Shared Function GetUniqueAttribValueStringArray(ByVal iNode As XmlNode, ByVal iXPath As String, ByVal iAttribute As String) As String()
            Throw New NotImplementedException
        End Function

        Public Shared Function GetBIContextElement(ByVal iNode As XmlNode, ByVal iIncludeSelf As Boolean) As XmlElement
            Throw New NotImplementedException
        End Function

        Public Shared Function IsUniqueName(ByVal iDoc As XmlDocument, ByVal iNameType As EnumNameType, ByVal iNameProposal As String, Optional ByVal iCurrentNode As XmlElement = Nothing) As Boolean
            Throw New NotImplementedException
        End Function

        Public Shared Function GenerateInitialName(ByVal iDoc As XmlDocument, ByVal iNameType As EnumNameType, ByVal iType As String) As String
            Throw New NotImplementedException
        End Function

        Public Shared Function FakeInsertNSP(ByVal iText As String, ByVal iPrefix As String, ByVal iNSURI As String) As XmlElement
            Throw New NotImplementedException
        End Function

        Public Class Simple
            Public Shared Function getParameterNode(ByVal iNode As XmlElement, ByVal iName As String) As XmlElement
                For Each lParam As XmlNode In iNode.ChildNodes
                    If lParam.NodeType = XmlNodeType.Element AndAlso lParam.LocalName = "param" AndAlso lParam.NamespaceURI = BINamespaceManager.biuri AndAlso
                       CType(lParam, XmlElement).GetAttribute("name") = iName Then Return CType(lParam, XmlElement)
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
