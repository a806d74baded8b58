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
        Private Function Transform(ByVal iRule As wad.wadconst.XSLTRule, ByVal iArgs As BExXSLTArgumentList, ByVal iOut As TextWriter) As Boolean
            Try
                Dim lArgs As XsltArgumentList = If(iArgs Is Nothing, New XsltArgumentList, iArgs.Arguments)
                Using lWriter As XmlWriter = XmlWriter.Create(iOut, iRule.Compiled.OutputSettings)
                    iRule.Compiled.Transform(Me, lArgs, lWriter, New XmlUrlResolver)
                End Using
                Return True
            Catch ex As Exception
                Throw New BExXMLServiceException("Transform " & iRule.FileName & " failed: " & ex.Message, ex)
            End Try
        End Function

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
        ''' <summary>Puts the XML of each layout object into its element's SAPBWPACK attribute.</summary>
        Public Sub PackXML()
            Throw New NotImplementedException
        End Sub

        ''' <summary>Undoes PackXML.</summary>
        Public Sub UnPackXML()
            Throw New NotImplementedException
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
