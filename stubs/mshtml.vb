' Stand-in for the HTML editor document of the browser control (Microsoft's mshtml COM library):
' the interfaces that WADSplitTemplate calls, and plain classes over HtmlAgilityPack that do the
' DOM work. The host's part is HTMLDocumentClass, made from markup; its outerHTML is written as
' well-formed XML. Nothing is rendered.
Imports System.Text
Imports System.Xml
Imports System.Collections.Generic
Imports HtmlAgilityPack

Namespace mshtml

    Public Interface IHTMLStyle
        Property width() As Object
        Property height() As Object
    End Interface

    Public Interface IHTMLElement
        Function getAttribute(ByVal strAttributeName As String, Optional ByVal lFlags As Integer = 0) As Object
        Sub setAttribute(ByVal strAttributeName As String, ByVal AttributeValue As Object, Optional ByVal lFlags As Integer = 1)
        Property id() As String
        Property title() As String
        ReadOnly Property tagName() As String
        ReadOnly Property parentElement() As IHTMLElement
        ReadOnly Property style() As IHTMLStyle
        Property innerHTML() As String
        Property outerHTML() As String
    End Interface

    Public Interface IHTMLDOMNode
        ReadOnly Property parentNode() As IHTMLDOMNode
        Function removeChild(ByVal oldChild As IHTMLDOMNode) As IHTMLDOMNode
    End Interface

    Public Interface IHTMLDOMAttribute
        ReadOnly Property nodeValue() As Object
    End Interface

    Public Interface IHTMLImgElement
        Property alt() As String
    End Interface

    Public Interface IHTMLImgElement2
        Property longDesc() As String
    End Interface

    Public Interface IHTMLDivElement
    End Interface

    Public Interface IHTMLDocument
    End Interface

    Public Interface IHTMLDocument2
        Inherits IHTMLDocument
        ReadOnly Property body() As IHTMLElement
    End Interface

    Public Interface IHTMLDocument3
        Function getElementById(ByVal v As String) As IHTMLElement
        ReadOnly Property documentElement() As IHTMLElement
    End Interface

    ''' <summary>
    ''' The layout document, parsed from markup. Each parsed element has one element object for its
    ''' lifetime (img and div elements of their own classes).
    ''' </summary>
    Public Class HTMLDocumentClass
        Implements IHTMLDocument2, IHTMLDocument3

        Friend ReadOnly Doc As New HtmlDocument
        Private ReadOnly mElements As New Dictionary(Of HtmlNode, HTMLElementClass)

        ''' <summary>
        ''' The MSHTML HTMLDocumentClass is created without arguments and gets its content through
        ''' later calls, but this stub must be given its markup, which it parses here.
        ''' </summary>
        Public Sub New(ByVal iMarkup As String)
            Doc.LoadHtml(If(iMarkup, ""))
        End Sub

        ''' <summary>The element object of the node (Nothing for a node that is no element).</summary>
        Friend Function Wrap(ByVal iNode As HtmlNode) As HTMLElementClass
            If iNode Is Nothing OrElse iNode.NodeType <> HtmlNodeType.Element Then Return Nothing
            Dim lEl As HTMLElementClass = Nothing
            If Not mElements.TryGetValue(iNode, lEl) Then
                Select Case iNode.Name
                    Case "img" : lEl = New HTMLImgElementClass(Me, iNode)
                    Case "div" : lEl = New HTMLDivElementClass(Me, iNode)
                    Case Else : lEl = New HTMLElementClass(Me, iNode)
                End Select
                mElements(iNode) = lEl
            End If
            Return lEl
        End Function

        Public ReadOnly Property body() As IHTMLElement Implements IHTMLDocument2.body
            Get
                Return Wrap(Doc.DocumentNode.Descendants("body").FirstOrDefault())
            End Get
        End Property

        ''' <summary>The first element whose id is the value (compared case-sensitively).</summary>
        Public Function getElementById(ByVal v As String) As IHTMLElement Implements IHTMLDocument3.getElementById
            For Each lNode As HtmlNode In Doc.DocumentNode.Descendants()
                If lNode.NodeType = HtmlNodeType.Element AndAlso HtmlEntity.DeEntitize(lNode.GetAttributeValue("id", CStr(Nothing))) = v Then Return Wrap(lNode)
            Next
            Return Nothing
        End Function

        Public ReadOnly Property documentElement() As IHTMLElement Implements IHTMLDocument3.documentElement
            Get
                Return Wrap(Doc.DocumentNode.ChildNodes.FirstOrDefault(Function(n) n.NodeType = HtmlNodeType.Element))
            End Get
        End Property

        ''' <summary>The node written as well-formed XML (names of elements lower case, of attributes as set).</summary>
        Friend Shared Sub WriteXML(ByVal iNode As HtmlNode, ByVal iOut As StringBuilder)
            Select Case iNode.NodeType
                Case HtmlNodeType.Element
                    iOut.Append("<"c).Append(iNode.Name)
                    Dim lSeen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    For Each lAttr As HtmlAttribute In iNode.Attributes
                        Dim lName As String = lAttr.OriginalName
                        If Not lSeen.Add(lName) Then Continue For
                        Try
                            XmlConvert.VerifyName(lName)
                        Catch ex As XmlException
                            Continue For
                        End Try
                        iOut.Append(" "c).Append(lName).Append("=""").Append(EscapeXML(HtmlEntity.DeEntitize(lAttr.Value), True)).Append(""""c)
                    Next
                    If iNode.HasChildNodes Then
                        iOut.Append(">"c)
                        For Each lChild As HtmlNode In iNode.ChildNodes
                            WriteXML(lChild, iOut)
                        Next
                        iOut.Append("</").Append(iNode.Name).Append(">"c)
                    Else
                        iOut.Append("/>")
                    End If
                Case HtmlNodeType.Text
                    Dim lText As String = CType(iNode, HtmlTextNode).Text
                    ' Script and style text is not entity-encoded in HTML.
                    If iNode.ParentNode Is Nothing OrElse (iNode.ParentNode.Name <> "script" AndAlso iNode.ParentNode.Name <> "style") Then
                        lText = HtmlEntity.DeEntitize(lText)
                    End If
                    iOut.Append(EscapeXML(lText, False))
                Case HtmlNodeType.Comment
                    ' A doctype is parsed as a comment too; only real comments are written.
                    Dim lComment As String = CType(iNode, HtmlCommentNode).Comment
                    If lComment.StartsWith("<!--") AndAlso lComment.EndsWith("-->") Then iOut.Append(lComment)
                Case HtmlNodeType.Document
                    For Each lChild As HtmlNode In iNode.ChildNodes
                        WriteXML(lChild, iOut)
                    Next
            End Select
        End Sub

        Private Shared Function EscapeXML(ByVal iText As String, ByVal iAttribute As Boolean) As String
            If iText Is Nothing Then Return ""
            Dim lText As String = iText.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
            If iAttribute Then lText = lText.Replace("""", "&quot;")
            Return lText
        End Function

        ''' <summary>Text as HTML keeps it in an attribute value (read back with DeEntitize).</summary>
        Friend Shared Function EncodeAttribute(ByVal iText As String) As String
            Return iText.Replace("&", "&amp;").Replace("<", "&lt;").Replace("""", "&quot;")
        End Function
    End Class

    ''' <summary>An element of the layout document.</summary>
    Public Class HTMLElementClass
        Implements IHTMLElement, IHTMLDOMNode

        Friend ReadOnly Owner As HTMLDocumentClass
        Friend ReadOnly Node As HtmlNode

        Friend Sub New(ByVal iOwner As HTMLDocumentClass, ByVal iNode As HtmlNode)
            Owner = iOwner
            Node = iNode
        End Sub

        ''' <summary>
        ''' The attribute's value, DBNull.Value when it is absent. Flag 1 compares the name
        ''' case-sensitively, other flags do not.
        ''' </summary>
        Public Function getAttribute(ByVal strAttributeName As String, Optional ByVal lFlags As Integer = 0) As Object Implements IHTMLElement.getAttribute
            Dim lAttr As HtmlAttribute = Node.Attributes(strAttributeName)
            If lAttr Is Nothing OrElse ((lFlags And 1) = 1 AndAlso lAttr.OriginalName <> strAttributeName) Then Return DBNull.Value
            Return HtmlEntity.DeEntitize(lAttr.Value)
        End Function

        ''' <summary>A new attribute keeps the name's case as given.</summary>
        Public Sub setAttribute(ByVal strAttributeName As String, ByVal AttributeValue As Object, Optional ByVal lFlags As Integer = 1) Implements IHTMLElement.setAttribute
            ' The flags argument is ignored here. In MSHTML, flag 1 (the default) makes the
            ' attribute name case-sensitive and flag 0 does not.
            Node.SetAttributeValue(strAttributeName, HTMLDocumentClass.EncodeAttribute(CStr(AttributeValue)))
        End Sub

        Friend Function GetString(ByVal iName As String) As String
            Dim lVal As Object = getAttribute(iName, 0)
            If TypeOf lVal Is DBNull Then Return ""
            Return CStr(lVal)
        End Function

        Public Property id() As String Implements IHTMLElement.id
            Get
                Return GetString("id")
            End Get
            Set(ByVal value As String)
                setAttribute("id", value)
            End Set
        End Property

        Public Property title() As String Implements IHTMLElement.title
            Get
                Return GetString("title")
            End Get
            Set(ByVal value As String)
                setAttribute("title", value)
            End Set
        End Property

        Public ReadOnly Property tagName() As String Implements IHTMLElement.tagName
            Get
                Return Node.Name.ToUpperInvariant()
            End Get
        End Property

        Public ReadOnly Property parentElement() As IHTMLElement Implements IHTMLElement.parentElement
            Get
                Return Owner.Wrap(Node.ParentNode)
            End Get
        End Property

        Public ReadOnly Property style() As IHTMLStyle Implements IHTMLElement.style
            Get
                Return New HTMLStyle(Me)
            End Get
        End Property

        Public Property innerHTML() As String Implements IHTMLElement.innerHTML
            Get
                Dim lOut As New StringBuilder
                For Each lChild As HtmlNode In Node.ChildNodes
                    HTMLDocumentClass.WriteXML(lChild, lOut)
                Next
                Return lOut.ToString()
            End Get
            Set(ByVal value As String)
                Node.InnerHtml = value
            End Set
        End Property

        Public Property outerHTML() As String Implements IHTMLElement.outerHTML
            Get
                Dim lOut As New StringBuilder
                HTMLDocumentClass.WriteXML(Node, lOut)
                Return lOut.ToString()
            End Get
            Set(ByVal value As String)
                Dim lParent As HtmlNode = Node.ParentNode
                Dim lFragment As New HtmlDocument
                lFragment.LoadHtml(value)
                For Each lNew As HtmlNode In lFragment.DocumentNode.ChildNodes.ToList()
                    lParent.InsertBefore(lNew, Node)
                Next
                lParent.RemoveChild(Node)
            End Set
        End Property

        Public ReadOnly Property parentNode() As IHTMLDOMNode Implements IHTMLDOMNode.parentNode
            Get
                Return Owner.Wrap(Node.ParentNode)
            End Get
        End Property

        Public Function removeChild(ByVal oldChild As IHTMLDOMNode) As IHTMLDOMNode Implements IHTMLDOMNode.removeChild
            Node.RemoveChild(CType(oldChild, HTMLElementClass).Node)
            Return oldChild
        End Function
    End Class

    Public Class HTMLImgElementClass
        Inherits HTMLElementClass
        Implements IHTMLImgElement, IHTMLImgElement2

        Friend Sub New(ByVal iOwner As HTMLDocumentClass, ByVal iNode As HtmlNode)
            MyBase.New(iOwner, iNode)
        End Sub

        Public Property alt() As String Implements IHTMLImgElement.alt
            Get
                Return GetString("alt")
            End Get
            Set(ByVal value As String)
                setAttribute("alt", value)
            End Set
        End Property

        Public Property longDesc() As String Implements IHTMLImgElement2.longDesc
            Get
                Return GetString("longDesc")
            End Get
            Set(ByVal value As String)
                setAttribute("longDesc", value)
            End Set
        End Property
    End Class

    Public Class HTMLDivElementClass
        Inherits HTMLElementClass
        Implements IHTMLDivElement

        Friend Sub New(ByVal iOwner As HTMLDocumentClass, ByVal iNode As HtmlNode)
            MyBase.New(iOwner, iNode)
        End Sub
    End Class

    ''' <summary>The width and height entries of an element's style attribute.</summary>
    Public Class HTMLStyle
        Implements IHTMLStyle

        Private ReadOnly mElement As HTMLElementClass

        Friend Sub New(ByVal iElement As HTMLElementClass)
            mElement = iElement
        End Sub

        Private Function GetEntry(ByVal iName As String) As String
            For Each lEntry As String In mElement.GetString("style").Split(";"c)
                Dim lParts() As String = lEntry.Split(New Char() {":"c}, 2)
                If lParts.Length = 2 AndAlso lParts(0).Trim().ToLowerInvariant() = iName Then Return lParts(1).Trim()
            Next
            Return ""
        End Function

        ''' <summary>A number is taken as pixels, as the browser does.</summary>
        Private Sub SetEntry(ByVal iName As String, ByVal iValue As Object)
            Dim lValue As String = CStr(iValue)
            If IsNumeric(iValue) Then lValue &= "px"
            Dim lEntries As New List(Of String)
            For Each lEntry As String In mElement.GetString("style").Split(";"c)
                Dim lParts() As String = lEntry.Split(New Char() {":"c}, 2)
                If lEntry.Trim() <> "" AndAlso lParts(0).Trim().ToLowerInvariant() <> iName Then lEntries.Add(lEntry.Trim())
            Next
            lEntries.Add(iName & ":" & lValue)
            mElement.setAttribute("style", String.Join(";", lEntries))
        End Sub

        Public Property width() As Object Implements IHTMLStyle.width
            Get
                Return GetEntry("width")
            End Get
            Set(ByVal value As Object)
                SetEntry("width", value)
            End Set
        End Property

        Public Property height() As Object Implements IHTMLStyle.height
            Get
                Return GetEntry("height")
            End Get
            Set(ByVal value As Object)
                SetEntry("height", value)
            End Set
        End Property
    End Class

End Namespace
