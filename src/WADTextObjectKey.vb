Option Strict On
Option Explicit On

Public Class WADTextObjectKey

    Private mKey As String
    Private mRow As Integer
    Private mCol As Integer

    ''' <summary>
    ''' Constructor, requires the base text object name
    ''' </summary>
    ''' <param name="iKeyStr">base text object name</param>
    ''' <remarks>Partial generic function</remarks>
    Public Sub New(ByVal iKeyStr As String)
        Me.mKey = iKeyStr
        ' -2 marks "not parsed yet". A failed parse stores -1, so Row and Col parse the key at
        ' most once per instance.
        Me.mRow = -2
        Me.mCol = -2
    End Sub

#Region "Properties"

    ''' <summary>
    '''  Base text object name
    ''' </summary>
    ''' <remarks>Full generic function</remarks>
    Public ReadOnly Property KeyString() As String
        Get
            Return Me.mKey
        End Get
    End Property

    ''' <summary>
    '''  has row/col position
    ''' </summary>
    ''' <remarks>Full generic function</remarks>
    Public ReadOnly Property HasRowPos() As Boolean
        Get
            ' Parses again on every call, overwriting the cached row and column and logging again
            ' if the key cannot be read.
            Return ExtractRowPos(Me.mKey, mRow, mCol)
        End Get
    End Property
    ''' <summary>
    '''   row postion
    ''' </summary>
    ''' <remarks>Partial generic function</remarks>
    Public ReadOnly Property Row() As Integer
        Get
            If Me.mRow = -2 Then
                ExtractRowPos(Me.mKey, mRow, mCol)
            End If
            Return Me.mRow
        End Get
    End Property
    ''' <summary>
    '''  column position
    ''' </summary>
    ''' <remarks>Partial generic function</remarks>
    Public ReadOnly Property Col() As Integer
        Get
            If Me.mCol = -2 Then
                ExtractRowPos(Me.mKey, mRow, mCol)
            End If
            Return Me.mCol
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Extracts the row/col position out of the given key string
    ''' </summary>
    ''' <param name="iKey">Text key string</param>
    ''' <param name="eRow">row object</param>
    ''' <param name="eCol">column object</param>
    ''' <returns>Flag if successfully</returns>
    ''' <remarks>Full generic function</remarks>
    Private Shared Function ExtractRowPos(ByVal iKey As String, ByRef eRow As Integer, ByRef eCol As Integer) As Boolean
        Try
            ' Only the part after the last "|" is read, and a key without "|" is parsed whole.
            ' Example: "TEXT_1|3,4" gives row 3, column 4.
            Dim lSplit() As String = iKey.Split("|"c)
            Dim lRowColStr As String = lSplit(lSplit.Length - 1)
            Dim lRow As Integer = Integer.Parse(lRowColStr.Split(","c)(0))
            ' A missing comma or a non-numeric part throws and lands in the catch. Parts after a
            ' second comma are ignored.
            Dim lCol As Integer = Integer.Parse(lRowColStr.Split(","c)(1))
            eRow = lRow
            eCol = lCol
            Return True

        Catch ex As Exception
            ' -1 differs from the -2 sentinel, so Row and Col do not parse a failed key again.
            eRow = -1
            eCol = -1
            common.appl.Log.Push("$ failed: " & iKey)
            Return False
        End Try
    End Function


End Class
