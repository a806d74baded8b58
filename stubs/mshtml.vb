' Stand-in for the HTML editor document of the browser control (Microsoft's mshtml COM library).
' Only the interfaces that WADSplitTemplate calls.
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

    Public Class HTMLDivElementClass
        Implements IHTMLDivElement
    End Class

End Namespace
