' Stand-in for the metadata services of the maker's template services assembly
' (com.sap.bi.et.wad.WADServices): parameter and item type metadata read from Resources.MDFile,
' parameter overlay, parameter arrangement and standard alignments.
Imports System.Xml
Imports System.Linq
Imports System.Collections.Generic
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.wad.wadconst

Namespace com.sap.bi.et.wad.WADServices

    Public Class WADcMetadata
        Public Class ParamEntry
            Public Name As String
            Public ParamType As String
            Public F4Type As String
            Public RWIPurge As String
        End Class

        Private Shared msFile As String
        Private Shared msDoc As XmlDocument

        ''' <summary>The metadata document, read again when Resources.MDFile names another file.</summary>
        Friend Shared Function Document() As XmlDocument
            SyncLock GetType(WADcMetadata)
                If msDoc Is Nothing OrElse msFile <> Resources.MDFile Then
                    Dim lDoc As New XmlDocument
                    lDoc.Load(common.BExFileServices.ResolveFilename(Resources.MDFile))
                    msDoc = lDoc
                    msFile = Resources.MDFile
                End If
                Return msDoc
            End SyncLock
        End Function

        ''' <summary>The entry of the parameter, or Nothing for an unknown name.</summary>
        Public Shared Function getParameter(ByVal iName As String) As ParamEntry
            For Each lParam As XmlElement In Document().DocumentElement.SelectNodes("param")
                If lParam.GetAttribute("name") = iName Then
                    Return New ParamEntry With {.Name = iName, .ParamType = lParam.GetAttribute("type"),
                                                .F4Type = lParam.GetAttribute("f4type"), .RWIPurge = lParam.GetAttribute("rwipurge")}
                End If
            Next
            Return Nothing
        End Function
    End Class

    Public Class WADcMDParam
        Public F4TYPE As String = ""

        ''' <summary>The metadata of the parameter element; an unknown one has an empty F4 type.</summary>
        Public Shared Function getMDParam(ByVal iParam As XmlElement) As WADcMDParam
            Dim lEntry As WADcMetadata.ParamEntry = WADcMetadata.getParameter(iParam.GetAttribute("name"))
            Dim lOut As New WADcMDParam
            If lEntry IsNot Nothing Then lOut.F4TYPE = lEntry.F4Type
            Return lOut
        End Function
    End Class

    Public Class WADsMDItemMetaDataParameter
        Public Class MDItem
            Public hasWidth As Boolean
            Public hasHeight As Boolean
            Friend DefaultTree As XmlElement

            ''' <summary>A copy of the type's default tree, in a document of its own.</summary>
            Public Function getDefaultTree() As XmlElement
                Return New BExXMLDoc(DefaultTree).DocumentElement
            End Function
        End Class

        ''' <summary>The metadata of the item type, or Nothing for an unknown type.</summary>
        Public Shared Function GetMDItem(ByVal iType As String) As MDItem
            For Each lType As XmlElement In WADcMetadata.Document().DocumentElement.SelectNodes("itemtype")
                If lType.GetAttribute("name") = iType Then
                    Return New MDItem With {.hasWidth = lType.GetAttribute("width") = "X", .hasHeight = lType.GetAttribute("height") = "X",
                                            .DefaultTree = CType(lType.SelectSingleNode("*"), XmlElement)}
                End If
            Next
            Return Nothing
        End Function

        Public Shared Function GetMDItem(ByVal iItem As XmlElement) As MDItem
            Return GetMDItem(iItem.GetAttribute("type"))
        End Function
    End Class

    Public Class WADsParameterOverride
        ''' <summary>
        ''' Lays the target's parameters over the default set: each default parameter that the
        ''' target lacks (by name, at the same level) is added to the target, nested ones too.
        ''' </summary>
        Public Shared Sub OverlayParameterSet(ByVal iTarget As XmlElement, ByVal iDefault As XmlElement)
            For Each lDefault As XmlElement In iDefault.SelectNodes("bi:param", BINamespaceManager.xmlnsmgr)
                Dim lOwn As XmlElement = WADsBIXDoc.Simple.getParameterNode(iTarget, lDefault.GetAttribute("name"))
                If lOwn Is Nothing Then
                    iTarget.AppendChild(iTarget.OwnerDocument.ImportNode(lDefault, True))
                Else
                    OverlayParameterSet(lOwn, lDefault)
                End If
            Next
        End Sub
    End Class

    Public Class WADsPrepareParameterSet
        ''' <summary>
        ''' Puts the direct bi:param children of every item and data provider in the normal order:
        ''' a stable sort by name. The parameters take the places that parameters held before, so
        ''' the other children stay where they are. The template is not needed here.
        ''' </summary>
        Public Shared Sub ArrangeDocument(ByVal iDoc As XmlDocument, ByVal iTemplate As Object)
            If iDoc Is Nothing Then Return
            For Each lOwner As XmlElement In iDoc.SelectNodes("//bi:item | //bi:data_provider", BINamespaceManager.xmlnsmgr)
                Dim lParams As New List(Of XmlElement)
                For Each lParam As XmlElement In lOwner.SelectNodes("bi:param", BINamespaceManager.xmlnsmgr)
                    lParams.Add(lParam)
                Next
                Dim lSorted As List(Of XmlElement) = lParams.OrderBy(Function(p) p.GetAttribute("name"), StringComparer.Ordinal).ToList()
                If Not lSorted.SequenceEqual(lParams) Then
                    Dim lSlots As New List(Of XmlNode)
                    For Each lParam As XmlElement In lParams
                        lSlots.Add(iDoc.CreateComment(""))
                        lOwner.ReplaceChild(lSlots(lSlots.Count - 1), lParam)
                    Next
                    For i As Integer = 0 To lSlots.Count - 1
                        lOwner.ReplaceChild(lSorted(i), lSlots(i))
                    Next
                End If
            Next
        End Sub
    End Class

    Public Class WADcBIxDocMetadataAwareServices
        ''' <summary>
        ''' Aligns a merged template to the standard form the code reads: elements of the bisp
        ''' namespace carry the prefix "bi", those of the XHTML namespace the prefix "h".
        ''' </summary>
        Public Shared Sub StandardAlignments(ByVal iDoc As XmlDocument)
            If iDoc Is Nothing OrElse iDoc.DocumentElement Is Nothing Then Return
            BExXMLShared.ForcePrefix(iDoc.DocumentElement, BINamespaceManager.biprefix, BINamespaceManager.biuri)
            BExXMLShared.ForcePrefix(iDoc.DocumentElement, "h", BINamespaceManager.htmluri)
        End Sub
    End Class

End Namespace
