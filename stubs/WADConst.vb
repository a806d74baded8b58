' Stand-in for the maker's template constants assembly (com.sap.bi.et.wad.wadconst), all but the
' three interfaces that name the page object types (those are compiled into src/): the small
' interfaces, the namespace manager, texts, local text table, XSLT rules, resources, settings and
' directories. Settings are plain values with working defaults under the output folder.
Imports System.Data
Imports System.IO
Imports System.Xml
Imports System.Xml.Xsl
Imports System.Collections.Generic

Namespace com.sap.bi.et.wad.wadconst

    Public Interface IWebNameValuePair
        Property Name() As String
        Property ValueKey() As String
        Function Clone() As IWebNameValuePair
    End Interface

    Public Interface IWebItemTagFactory
    End Interface

    Public Interface IWebRenderer
        ReadOnly Property Text() As String
    End Interface

    Public Interface IChartBlobInfo3x
        Property ByteLen() As Integer
        Property Changed() As Boolean
        Property ChartType() As Short
        Property NumOfDatapoints() As Short
        Property NumOfSeries() As Short
        Property Used() As Boolean
        Property Data() As Byte()
        Event BlobChanged()
        Function Clone() As IChartBlobInfo3x
    End Interface

    Public Class BINamespaceManager
        Public Const biprefix As String = "bi"
        Public Const biuri As String = "http://xml.sap.com/2005/01/bi/wad/bisp"
        Public Const htmluri As String = "http://www.w3.org/1999/xhtml"
        Public Const checkuri As String = "urn:bi:wad:check"

        Public Shared ReadOnly xmlnsmgr As XmlNamespaceManager = CreateManager()

        Private Shared Function CreateManager() As XmlNamespaceManager
            Dim lMgr As New XmlNamespaceManager(New NameTable)
            lMgr.AddNamespace(biprefix, biuri)
            lMgr.AddNamespace("h", htmluri)
            lMgr.AddNamespace("BE", checkuri)
            Return lMgr
        End Function

        ''' <summary>True for the template's own namespaces, which hold no HTML.</summary>
        Public Shared Function isKnownNonHTMLNamespace(ByVal iURI As String) As Boolean
            Return iURI = biuri OrElse iURI = checkuri
        End Function
    End Class

    ''' <summary>Texts by id from a table the host may load, else the default given.</summary>
    Public Class WADR3Text
        Public Shared ReadOnly Texts As New Dictionary(Of String, String)

        Public Shared Function R3Text(ByVal iID As String, ByVal iDefault As String) As String
            Dim lText As String = Nothing
            If Texts.TryGetValue(iID, lText) Then Return lText
            Return iDefault
        End Function

        Public Shared Function WADText(ByVal iID As String, ByVal iDefault As String) As String
            Return R3Text(iID, iDefault)
        End Function
    End Class

    ''' <summary>Typed data set of the template's local texts.</summary>
    Public Class WADTmplLocalTexts
        Inherits DataSet

        Private ReadOnly mLOCALTEXT As New LOCALTEXTDataTable

        Public Sub New()
            MyBase.New("WADTmplLocalTexts")
            Tables.Add(mLOCALTEXT)
        End Sub

        Public ReadOnly Property LOCALTEXT() As LOCALTEXTDataTable
            Get
                Return mLOCALTEXT
            End Get
        End Property

        Public Class LOCALTEXTDataTable
            Inherits DataTable

            Public Sub New()
                MyBase.New("LOCALTEXT")
                For Each lName As String In {"KEY", "LANG", "TEXT", "KEY:TEXT"}
                    Columns.Add(lName, GetType(String))
                Next
            End Sub

            Protected Overrides Function CreateInstance() As DataTable
                Return New LOCALTEXTDataTable
            End Function

            Protected Overrides Function NewRowFromBuilder(ByVal iBuilder As DataRowBuilder) As DataRow
                Return New LOCALTEXTRow(iBuilder)
            End Function

            Protected Overrides Function GetRowType() As Type
                Return GetType(LOCALTEXTRow)
            End Function

            Public Function AddLOCALTEXTRow(ByVal iKey As String, ByVal iLang As String, ByVal iText As String, ByVal iKeyText As String) As LOCALTEXTRow
                Dim lRow As LOCALTEXTRow = CType(NewRow(), LOCALTEXTRow)
                lRow.ItemArray = New Object() {iKey, iLang, iText, iKeyText}
                Rows.Add(lRow)
                Return lRow
            End Function
        End Class

        Public Class LOCALTEXTRow
            Inherits DataRow

            Friend Sub New(ByVal iBuilder As DataRowBuilder)
                MyBase.New(iBuilder)
            End Sub

            Public Property KEY() As String
                Get
                    Return CStr(Me("KEY"))
                End Get
                Set(ByVal value As String)
                    Me("KEY") = value
                End Set
            End Property

            Public Property LANG() As String
                Get
                    Return CStr(Me("LANG"))
                End Get
                Set(ByVal value As String)
                    Me("LANG") = value
                End Set
            End Property

            Public Property _TEXT() As String
                Get
                    Return If(IsNull("TEXT"), Nothing, CStr(Me("TEXT")))
                End Get
                Set(ByVal value As String)
                    Me("TEXT") = value
                End Set
            End Property

            Public Property KEY_TEXT() As String
                Get
                    Return If(IsNull("KEY:TEXT"), Nothing, CStr(Me("KEY:TEXT")))
                End Get
                Set(ByVal value As String)
                    Me("KEY:TEXT") = value
                End Set
            End Property

            Public Function IsLANGNull() As Boolean
                Return IsNull("LANG")
            End Function
        End Class
    End Class

    Public Class WADStatics
        Public Shared Function New_TMPLTEXTTABLE() As WADTmplLocalTexts.LOCALTEXTDataTable
            Return New WADTmplLocalTexts().LOCALTEXT
        End Function
    End Class

    ''' <summary>One XSLT rule: a file in the output folder's rules folder.</summary>
    Public Class XSLTRule
        Public ReadOnly FileName As String
        Private mCompiled As XslCompiledTransform

        Public Sub New(ByVal iFileName As String)
            FileName = iFileName
        End Sub

        Public ReadOnly Property Rule() As XSLTRule
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Compiled() As XslCompiledTransform
            Get
                SyncLock Me
                    If mCompiled Is Nothing Then
                        Dim lXslt As New XslCompiledTransform
                        lXslt.Load(Path.Combine(AppContext.BaseDirectory, "rules", FileName), New XsltSettings(True, False), New XmlUrlResolver)
                        mCompiled = lXslt
                    End If
                    Return mCompiled
                End SyncLock
            End Get
        End Property
    End Class

    Public Class Template2ErrorsRule
        Inherits XSLTRule
        Public ReadOnly RSWAD_PREXEC_TOBEERROR As New XSLTRule("RSWAD_PREXEC_TOBEERROR.xslt")
        Public Sub New()
            MyBase.New("Template2Errors.xslt")
        End Sub
    End Class

    Public Class rules
        Public Shared ReadOnly Compact2Generic As New XSLTRule("Compact2Generic.xslt")
        Public Shared ReadOnly Generic2Compact As New XSLTRule("Generic2Compact.xslt")
        Public Shared ReadOnly Template2LayoutView As New XSLTRule("Template2LayoutView.xslt")
        Public Shared ReadOnly Template2LayoutViewExtract As New XSLTRule("Template2LayoutViewExtract.xslt")
        Public Shared ReadOnly Template2LayoutViewText As New XSLTRule("Template2LayoutViewText.xslt")
        Public Shared ReadOnly LayoutView2Template As New XSLTRule("LayoutView2Template.xslt")
        Public Shared ReadOnly LayoutView2TemplateMerge As New XSLTRule("LayoutView2TemplateMerge.xslt")
        Public Shared ReadOnly HTMLParse2Perrors As New XSLTRule("HTMLParse2Perrors.xslt")
        Public Shared ReadOnly Template2Errors As New Template2ErrorsRule
    End Class

    Public Class WADDirectories
        Public Shared WADMDLANG As String = Path.Combine(AppContext.BaseDirectory, "wad") & Path.DirectorySeparatorChar
        Public Shared WADMDLANGMDITEM As String = Path.Combine(WADMDLANG, "MDITEM") & Path.DirectorySeparatorChar
        Public Shared WADMDLANGMIME_FN As String = Path.Combine(WADMDLANG, "Mime") & Path.DirectorySeparatorChar
    End Class

    Public Class Resources
        Public Shared MDFile As String = Path.Combine(AppContext.BaseDirectory, "wad", "metadata.xml")

        Public Class TagListFile
            Public Shared TagListFileLocation As String = Path.Combine(AppContext.BaseDirectory, "wad", "taglist.xml")
        End Class
    End Class

    Public Class PubSettings
        Public Class MimeSync
            ''' <summary>How the server names its mime folder in a template.</summary>
            Public ServerMimePath As String = "/bw/Mime/"

            ''' <summary>
            ''' With True, the server's mime references become URLs of the local mime folder;
            ''' with False, back again.
            ''' </summary>
            Public MapMimes As Func(Of String, Boolean, String) =
                Function(iText As String, iToLocal As Boolean) As String
                    Dim lLocal As String = New Uri(WADDirectories.WADMDLANGMIME_FN).AbsoluteUri
                    If iToLocal Then Return iText.Replace(ServerMimePath, lLocal)
                    Return iText.Replace(lLocal, ServerMimePath)
                End Function
        End Class

        Public Class Settings
            ''' <summary>Seconds between two rounds of the error pusher.</summary>
            Public ErrorUpdateWaitTime As Integer = 2
            Public ReadOnly MimeSyncSettings As New MimeSync
        End Class

        Public Shared ReadOnly AppSettings As New Settings
    End Class

End Namespace
