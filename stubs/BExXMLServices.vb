' Stand-in for the XML services of the maker's common assembly
' (com.sap.bi.et.common.BExXMLServices): the XML document class with its XSLT rule engine and
' cache, the XSLT argument list and the shared XML helpers.
Imports System.IO
Imports System.Xml
Imports System.Xml.Xsl
Imports System.Xml.XPath

Namespace com.sap.bi.et.common.BExXMLServices

    Public Class BExXMLServiceException
        Inherits Exception
        Public Sub New(ByVal iMessage As String, ByVal iInner As Exception)
            MyBase.New(iMessage, iInner)
        End Sub
    End Class

    ''' <summary>Earlier states of a document (declared for its callers' fields only).</summary>
    Public Class BExXMLDocHistory
    End Class

    Public Class BExXSLTArgumentList
        Friend ReadOnly Arguments As New XsltArgumentList

        Public Sub AddParam(ByVal iName As String, ByVal iValue As Object)
            Arguments.RemoveParam(iName, "")
            Arguments.AddParam(iName, "", iValue)
        End Sub

        ''' <summary>The document of the file becomes the parameter.</summary>
        Public Sub AddFileParam(ByVal iName As String, ByVal iFileName As String)
            AddParam(iName, New XPathDocument(BExFileServices.ResolveFilename(iFileName)).CreateNavigator())
        End Sub
    End Class

    Public Class BExXMLDoc
        Inherits XmlDocument

        Public Enum XMLDocType
            Unknown
            Template
            Library
        End Enum

        Public DocType As XMLDocType
        Public MassUpdateInProgress As Boolean

        Private mCacheFile As String
        Private mCachedText As String

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>A new document whose root is a copy of the element.</summary>
        Public Sub New(ByVal iElement As XmlElement)
            MyBase.New()
            AppendChild(ImportNode(iElement, True))
        End Sub

        Public Overrides Function ToString() As String
            Return OuterXml
        End Function

        Public Function ToIndentString() As String
            Dim lSettings As New XmlWriterSettings With {.Indent = True, .OmitXmlDeclaration = True}
            Using lOut As New StringWriter
                Using lWriter As XmlWriter = XmlWriter.Create(lOut, lSettings)
                    Save(lWriter)
                End Using
                Return lOut.ToString()
            End Using
        End Function

#Region "Rules"
        Private Sub Transform(ByVal iRule As wad.wadconst.XSLTRule, ByVal iArgs As BExXSLTArgumentList, ByVal iOut As TextWriter)
            Try
                Dim lArgs As XsltArgumentList = If(iArgs Is Nothing, New XsltArgumentList, iArgs.Arguments)
                Using lWriter As XmlWriter = XmlWriter.Create(iOut, iRule.Compiled.OutputSettings)
                    iRule.Compiled.Transform(Me, lArgs, lWriter, New XmlUrlResolver)
                End Using
            Catch ex As Exception
                Throw New BExXMLServiceException("Transform " & iRule.FileName & " failed: " & ex.Message, ex)
            End Try
        End Sub

        Public Function TransformByRuleNONXML(ByVal iRule As wad.wadconst.XSLTRule, ByVal iArgs As BExXSLTArgumentList) As String
            Using lOut As New StringWriter
                Transform(iRule, iArgs, lOut)
                Return lOut.ToString()
            End Using
        End Function

        Public Function TransformByRule(ByVal iRule As wad.wadconst.XSLTRule, ByVal iArgs As BExXSLTArgumentList) As BExXMLDoc
            Dim lResult As New BExXMLDoc
            Try
                lResult.LoadXml(TransformByRuleNONXML(iRule, iArgs))
            Catch ex As XmlException
                Throw New BExXMLServiceException("Transform " & iRule.FileName & " gave no XML: " & ex.Message, ex)
            End Try
            Return lResult
        End Function

        ''' <summary>The result replaces the content; a failing rule leaves the content as it was.</summary>
        Public Sub TransformInplaceByRule(ByVal iRule As wad.wadconst.XSLTRule, ByVal iArgs As BExXSLTArgumentList)
            LoadXml(TransformByRule(iRule, iArgs).OuterXml)
        End Sub
#End Region

#Region "Packing"
        ''' <summary>
        ''' For each HTML-side access pointer (bi:idptr with ptrtype "HTML") of the layout view: its
        ''' first child is the layout element, and the element holds the object. The object's own
        ''' XML (without the nested pointers and HTML elements that the layout shows inside the
        ''' element) goes, encoded with EncStringUTF7, into the element's SAPBWPACK attribute; the
        ''' nested pointers and HTML elements take the object's place in the element.
        ''' </summary>
        Public Sub PackXML()
            Dim lMgr As XmlNamespaceManager = wad.wadconst.BINamespaceManager.xmlnsmgr
            For Each lPtr As XmlElement In SelectNodes("//bi:idptr[@ptrtype='HTML']", lMgr).Cast(Of XmlElement).ToList()
                Dim lElement As XmlElement = TryCast(lPtr.SelectSingleNode("*[1]", lMgr), XmlElement)
                If lElement Is Nothing Then Continue For
                Dim lObject As XmlElement = TryCast(lElement.SelectSingleNode("bi:item|bi:data_provider", lMgr), XmlElement)
                If lObject Is Nothing Then Continue For
                Dim lOwn As XmlElement = CType(lObject.CloneNode(True), XmlElement)
                For Each lShown As XmlNode In ShownContent(lOwn)
                    lOwn.RemoveChild(lShown)
                Next
                lElement.SetAttribute("SAPBWPACK", EscapingServices.EncStringUTF7(lOwn.OuterXml))
                For Each lShown As XmlNode In ShownContent(lObject)
                    lElement.InsertBefore(lShown, lObject)
                Next
                lElement.RemoveChild(lObject)
            Next
        End Sub

        ''' <summary>
        ''' The children of a layout object that the layout shows as elements of their own: access
        ''' pointers and HTML elements.
        ''' </summary>
        Public Shared Function ShownContent(ByVal iObject As XmlElement) As Collections.Generic.List(Of XmlNode)
            Dim lList As New Collections.Generic.List(Of XmlNode)
            For Each lChild As XmlNode In iObject.ChildNodes
                If lChild.NodeType = XmlNodeType.Element AndAlso
                   ((lChild.LocalName = "idptr" AndAlso lChild.NamespaceURI = wad.wadconst.BINamespaceManager.biuri) OrElse
                    lChild.NamespaceURI = wad.wadconst.BINamespaceManager.htmluri) Then lList.Add(lChild)
            Next
            Return lList
        End Function

        ''' <summary>
        ''' Undoes PackXML: each element's SAPBWPACK attribute is decoded, its object becomes the
        ''' element's first child (the element's other children stay after it) and the attribute
        ''' is removed.
        ''' </summary>
        Public Sub UnPackXML()
            Dim lPacked As New Collections.Generic.List(Of XmlElement)
            For Each lAttr As XmlAttribute In SelectNodes("//@SAPBWPACK")
                lPacked.Add(lAttr.OwnerElement)
            Next
            For Each lElement As XmlElement In lPacked
                Dim lObject As XmlDocument = wad.WADServices.WADsBIXDoc.LoadXMLForcingNamespaces(EscapingServices.DecStringUTF7(lElement.GetAttribute("SAPBWPACK")), Nothing)
                lElement.PrependChild(ImportNode(lObject.DocumentElement, True))
                lElement.RemoveAttribute("SAPBWPACK")
            Next
        End Sub
#End Region

#Region "Cache"
        ''' <summary>Writes the document to its cache file unless the file holds it already.</summary>
        Public Sub AssureCached()
            Dim lText As String = OuterXml
            If mCacheFile Is Nothing Then
                mCacheFile = Path.Combine(AppContext.BaseDirectory, "cache", BExGUID.GetGuid25() & ".xml")
            End If
            If lText <> mCachedText Then
                BExFileServices.StringToFileFN(mCacheFile, lText)
                mCachedText = lText
            End If
        End Sub

        ''' <summary>The name by which an XSLT document() call and a host open the cached copy.</summary>
        Public ReadOnly Property URN() As String
            Get
                AssureCached()
                Return New Uri(mCacheFile).AbsoluteUri
            End Get
        End Property

        Public Function AsLocalURL(ByVal iURN As String) As String
            Return iURN
        End Function
#End Region

    End Class

    Public Class BExXMLShared
        ''' <summary>Every element of the namespace below and at the node takes the prefix.</summary>
        Public Shared Sub ForcePrefix(ByVal iNode As XmlElement, ByVal iPrefix As String, ByVal iNSURI As String)
            If iNode Is Nothing Then Return
            If iNode.NamespaceURI = iNSURI Then iNode.Prefix = iPrefix
            For Each lChild As XmlNode In iNode.ChildNodes
                If TypeOf lChild Is XmlElement Then ForcePrefix(CType(lChild, XmlElement), iPrefix, iNSURI)
            Next
        End Sub

        Public Shared Function ParseAttrStringVal(ByVal iNode As XmlElement, ByVal iName As String, ByVal iDefault As String) As String
            If iNode IsNot Nothing AndAlso iNode.HasAttribute(iName) Then Return iNode.GetAttribute(iName)
            Return iDefault
        End Function

        Public Shared Sub removeAllChildren(ByVal iNode As XmlNode)
            Do While iNode.FirstChild IsNot Nothing
                iNode.RemoveChild(iNode.FirstChild)
            Loop
        End Sub

        ''' <summary>A copy of the new node takes the old node's place.</summary>
        Public Shared Sub replaceNode(ByVal iOld As XmlNode, ByVal iNew As XmlNode)
            iOld.ParentNode.ReplaceChild(iOld.OwnerDocument.ImportNode(iNew, True), iOld)
        End Sub
    End Class

End Namespace
