' Stand-in for the backend server connection of the maker's communication assembly
' (com.sap.bi.et.Communication): the connection's properties are plain settings the host sets,
' and nothing goes over a network. The RZX2 classes are the server's structures as data classes.
Imports System.Data
Imports System.Collections.Generic
Imports System.Reflection

Namespace com.sap.bi.et.Communication

    Public Class Connection
        Public BWLanguage As String = "EN"
        Public ServerVersion As String = "700"
        Public WAD_VALIDATE_TNTITEM As String = ""
    End Class

    Public Class CommunicationFactory
        Public Shared SAPConnection As New Connection
    End Class

End Namespace

Namespace com.sap.bi.et.Communication.RZX2

    ''' <summary>A server table: rows of T, 0-based.</summary>
    Public Class RZX2Table(Of T As New)
        Implements IEnumerable(Of T)

        Private ReadOnly mRows As New List(Of T)

        Default Public ReadOnly Property Item(ByVal iIndex As Integer) As T
            Get
                Return mRows(iIndex)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return mRows.Count
            End Get
        End Property

        Public Function CreateNewRow() As T
            Return New T
        End Function

        Public Sub Add(ByVal iRow As T)
            mRows.Add(iRow)
        End Sub

        Public Sub Clear()
            mRows.Clear()
        End Sub

        ''' <summary>A data table with one column for each public field of the row type.</summary>
        Public Function ToAdoDataTable(ByVal iRowType As Type) As DataTable
            Dim lTable As New DataTable(iRowType.Name)
            Dim lFields() As FieldInfo = iRowType.GetFields(BindingFlags.Public Or BindingFlags.Instance)
            For Each lField As FieldInfo In lFields
                lTable.Columns.Add(lField.Name, lField.FieldType)
            Next
            For Each lRow As T In mRows
                lTable.Rows.Add(lFields.Select(Function(f) f.GetValue(lRow)).ToArray())
            Next
            Return lTable
        End Function

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return mRows.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mRows.GetEnumerator()
        End Function
    End Class

    Public Class RSZW_BLOBINFO
        Public BLOBID As String
        Public BLOBLEN As String
        Public CHARTTYPE As String
    End Class
    Public Class RSZW_BLOBINFOTable
        Inherits RZX2Table(Of RSZW_BLOBINFO)
    End Class

    ''' <summary>One line of blob data: 255 bytes as 510 ASCII hex digits.</summary>
    Public Class RSZW_BLOBDATA
        Public LINE As Byte() = New Byte(509) {}
    End Class
    Public Class RSZW_BLOBDATATable
        Inherits RZX2Table(Of RSZW_BLOBDATA)
    End Class

    Public Class RSZW_ITEM
        Public ITEMID As String
        Public TEXT As String
        Public REN_NAME As String
    End Class
    Public Class RSZW_ITEMTable
        Inherits RZX2Table(Of RSZW_ITEM)
    End Class

    Public Class RSZW_ITEMATTR
        Public ITEMID As String
        Public ATTRNAME As String
        Public ATTRVALUE As String
    End Class
    Public Class RSZW_ITEMATTRTable
        Inherits RZX2Table(Of RSZW_ITEMATTR)
    End Class

    Public Class RSZW_X_TEMPLATETEXT
        Public TMPLID As String
        Public LANGU As String
        Public TEXT_KEY As String
        Public TEXT_ORDNUMC As String
        Public TEXT As String
    End Class
    Public Class RSZW_X_TEMPLATETEXTTable
        Inherits RZX2Table(Of RSZW_X_TEMPLATETEXT)
    End Class

    Public Class RSDT_X_HEADTXT
        Public OBJID As String
        Public LANGU As String
        Public TXTLG As String
    End Class
    Public Class RSDT_X_HEADTXTTable
        Inherits RZX2Table(Of RSDT_X_HEADTXT)
    End Class

    Public Class RSDT_X_BITMHEAD
        Public OBJID As String
    End Class

End Namespace
