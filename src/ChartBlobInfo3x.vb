' Holds a chart's binary settings blob with its byte length, chart type and flags, and converts it
' between rows of hex text in backend tables and a CHARTINFO element in an item's XML. Decoding
' walks the blob info rows in order and takes each blob's data lines from a cursor shared across
' all rows. Each pair of hex characters becomes one byte, and the result is written into the XML
' node of the item whose name matches the blob ID. Encoding does the reverse, appending hex lines
' and then one info row per blob, so blobs written one after another read back in the same order.
' GetChartTypeName turns chart type numbers into localized names.
Option Explicit On

Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.RZX2
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.wad.wadconst
Imports System.Xml

Public Class ChartBlobInfo3x
    Implements IChartBlobInfo3x

    ''' <summary>
    ''' Kept as Object and cast on each Data read; ChartObjToBLOBTable indexes it late-bound through
    ''' the interface.
    ''' </summary>
    Private mData As Object ' Byte()
    ''' <summary>
    ''' Set on its own and never derived from the array length. Encoding reads exactly this many
    ''' bytes from Data, so Data must be at least this long.
    ''' </summary>
    Protected oByteLen As Integer
    Protected oChanged As Boolean
    Protected oChartType As Short
    Protected oNumOfDatapoints As Short
    Protected oNumOfSeries As Short
    Protected oUsed As Boolean

    Public Property ByteLen() As Integer Implements IChartBlobInfo3x.ByteLen
        Get
            Return oByteLen
        End Get
        Set(ByVal Value As Integer)
            oByteLen = Value
        End Set
    End Property

    Public Property Changed() As Boolean Implements IChartBlobInfo3x.Changed
        Get
            Return oChanged
        End Get
        Set(ByVal Value As Boolean)
            oChanged = Value
        End Set
    End Property

    Public Property ChartType() As Short Implements IChartBlobInfo3x.ChartType
        Get
            Return oChartType
        End Get
        Set(ByVal Value As Short)
            oChartType = Value
        End Set
    End Property

    Public Property NumOfDatapoints() As Short Implements IChartBlobInfo3x.NumOfDatapoints
        Get
            Return oNumOfDatapoints
        End Get
        Set(ByVal Value As Short)
            oNumOfDatapoints = Value
        End Set
    End Property

    Public Property NumOfSeries() As Short Implements IChartBlobInfo3x.NumOfSeries
        Get
            Return oNumOfSeries
        End Get
        Set(ByVal Value As Short)
            oNumOfSeries = Value
        End Set
    End Property

    Public Property Used() As Boolean Implements IChartBlobInfo3x.Used
        Get
            Return oUsed
        End Get
        Set(ByVal Value As Boolean)
            oUsed = Value
        End Set
    End Property

#Region "Event Declarations"
    Public Event BlobChanged() Implements IChartBlobInfo3x.BlobChanged
#End Region

    ''' <summary>
    ''' The setter raises BlobChanged on every assignment, including those in Clone and
    ''' GetNextChartBLob. Element writes such as Data(i) = x go through the getter and raise
    ''' nothing.
    ''' </summary>
    Public Property Data() As Byte() Implements IChartBlobInfo3x.Data
        Get
            Return CType(mData, Byte())
        End Get
        Set(ByVal Value As Byte())
            mData = Value

            RaiseEvent BlobChanged()
        End Set
    End Property

    Public Sub Class_Initialize_Renamed()
        Changed = False
        ' A new blob starts with 6 data points and 5 series; Clone overwrites these with the
        ' source values.
        NumOfDatapoints = 6
        NumOfSeries = 5
        Used = False
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Assigning Data copies only the array reference, so the clone and the original share the same
    ''' bytes, and an element change shows in both.
    ''' </summary>
    Function Clone() As IChartBlobInfo3x Implements IChartBlobInfo3x.Clone
        Dim lClone As IChartBlobInfo3x
        lClone = New ChartBlobInfo3x()

        lClone.Data = Data
        lClone.ByteLen = ByteLen
        lClone.Changed = Changed
        lClone.ChartType = ChartType
        lClone.NumOfDatapoints = NumOfDatapoints
        lClone.NumOfSeries = NumOfSeries
        lClone.Used = Used

        Clone = lClone
    End Function

    ''' <summary>
    ''' An empty string yields 0; otherwise the text is read as hex, so "1F" gives 31, and non-hex
    ''' text makes CByte throw.
    ''' </summary>
    Private Shared Function Str2Byte(ByRef s As String) As Byte
        If Len(s) = 0 Then
            Str2Byte = 0
        Else
            Str2Byte = CByte("&H" & s)
        End If
    End Function
    ''' <summary>
    ''' Takes the ASCII codes of two hex digits, so 52 ('4') and 70 ('F') become "&amp;H4F", which
    ''' is 79. This undoes HighNibble and LowNibble.
    ''' </summary>
    Private Shared Function Str2Byte(ByVal b1 As Byte, ByVal b2 As Byte) As Byte
        Str2Byte = CByte("&H" & Chr(b1) & Chr(b2))
    End Function

    ''' <summary>
    ''' Numbers outside 0 to 20 match no case, so the function returns Nothing. R3Text gets a text
    ''' ID and an English fallback.
    ''' </summary>
    Public Shared Function GetChartTypeName(ByVal iTypeNumber As Short) As String
        Select Case iTypeNumber
            Case 0
                GetChartTypeName = WADR3Text.R3Text("ID_WP_CHART_COLUMNS", "Columns")
            Case 1
                GetChartTypeName = WADR3Text.R3Text("ID_WP_CHART_BARS", "Horizontal Bars")
            Case 2
                GetChartTypeName = WADR3Text.R3Text("ID_WP_CHART_LINES", "Lines")
            Case 3
                GetChartTypeName = WADR3Text.R3Text("ID_WP_CHART_PROFILES", "Profile")
            Case 4
                GetChartTypeName = WADR3Text.R3Text("ID_WP_CHART_PIE", "Pie")
            Case 5
                GetChartTypeName = WADR3Text.R3Text("ID_WP_CHART_XYSCATTER", "XY(SCATTER)")
            Case 6
                GetChartTypeName = WADR3Text.R3Text("ID_WP_CHART_AREA", "Area")
            Case 7
                GetChartTypeName = WADR3Text.R3Text("ID_WP_CHART_DOUGHNUT", "Doughnut")
            Case 8
                GetChartTypeName = WADR3Text.R3Text("ID_WP_CHART_RADAR", "Radar")
            Case 9
                GetChartTypeName = WADR3Text.R3Text("ID_WP_CHART_BUBBLE", "Portfolio")
            Case 10
                GetChartTypeName = WADR3Text.R3Text("ID_WP_CHART_STOCK", "Stock")
            Case 11
                GetChartTypeName = WADR3Text.R3Text("ID_WP_CHART_SURFACE", "Surface")
            Case 12
                GetChartTypeName = WADR3Text.R3Text("ID_WP_CHART_CYLINDER", "Cylinder")
            Case 13
                GetChartTypeName = WADR3Text.R3Text("ID_WP_CHART_CONE", "Cone")
            Case 14
                GetChartTypeName = WADR3Text.R3Text("ID_WP_CHART_PYRAMID", "Pyramid")
            Case 15
                GetChartTypeName = WADR3Text.R3Text("ID_WP_CHART_MILESTONE", "Milestone")
            Case 16
                GetChartTypeName = WADR3Text.R3Text("ID_WP_CHART_STEP", "Step")
            Case 17
                GetChartTypeName = WADR3Text.R3Text("ID_WP_CHART_HISTOGRAMM", "Histogramm")
            Case 18
                GetChartTypeName = WADR3Text.R3Text("ID_WP_CHART_SPEEDOMETER", "Speedometer")
            Case 19
                GetChartTypeName = WADR3Text.R3Text("ID_WP_CHART_QUADRANT", "Quadrant")
            Case 20
                GetChartTypeName = WADR3Text.R3Text("ID_WP_CHART_MULTICOLOR", "Multicolor Bars")
        End Select
    End Function

    Public Class WADBackendServicesChart35
        ''' <summary>
        ''' ASCII codes of the hex digits, indexed by nibble value 0 to 15.
        ''' </summary>
        Private Shared HexV() As Byte = {Asc("0"), Asc("1"), Asc("2"), Asc("3"), Asc("4"), Asc("5"), Asc("6"), Asc("7"), Asc("8"), Asc("9"), Asc("A"), Asc("B"), Asc("C"), Asc("D"), Asc("E"), Asc("F")}


        Friend Shared Sub CreateBlobFromTables(ByRef iTemplate As WebItemLib35, ByRef iItem As WebLibItem, ByVal itBlobInfo As RSZW_BLOBINFOTable, ByVal itBlobData As RSZW_BLOBDATATable)
            Dim lBlobInfoRow As RSZW_BLOBINFO
            Dim lByteLen As Integer
            Dim lChartBLob As ChartBlobInfo3x
            Dim lBlobID As String
            Dim lNewDataLine As RSZW_BLOBDATA
            Dim lIdx As Short
            Dim lLine4Prev As Integer
            Dim lLineLen As Short
            Dim lNumOfLines As Integer

            With itBlobInfo
                If Not (itBlobInfo Is Nothing) AndAlso itBlobData.Count <> 0 Then
                    ' Line cursor into itBlobData, shared by all blobs; GetNextChartBLob moves it
                    ' past each blob it reads.
                    lLine4Prev = 0
                    lNewDataLine = New RSZW_BLOBDATA()
                    ' 255 bytes per data row, the same row length ChartObjToBLOBTable writes.
                    lLineLen = 255

                    For Each lBlobInfoRow In itBlobInfo
                        ' Called for every info row before any name match. Skipping a row would
                        ' leave the cursor behind, and later blobs would read the wrong lines.
                        lChartBLob = GetNextChartBLob(lBlobInfoRow, itBlobData, lLine4Prev, lLineLen)

                        lBlobID = lBlobInfoRow.BLOBID
                        ' Without a template, only the item whose TechName equals the blob ID
                        ' receives the blob; other blobs are decoded and dropped.
                        If iTemplate Is Nothing Then
                            If Not iItem Is Nothing Then
                                If iItem.TechName = lBlobID Then
                                    SetChartBlob(iItem, lChartBLob)
                                End If
                            End If
                        Else
                            Dim lNode As Xml.XmlElement
                            ' With a template, the blob ID is looked up as an item name, and blobs
                            ' with no matching item are skipped.
                            lNode = iTemplate.FindItemTagByName(lBlobID)
                            If Not lNode Is Nothing Then
                                SetChartBlob(lNode, lChartBLob)
                            End If
                        End If

                    Next lBlobInfoRow
                End If
            End With

        End Sub

        Friend Shared Sub CreateBlobFromTables(ByRef iTemplate As WebTemplate35, ByRef iItem As WebLibItem, ByVal itBlobInfo As RSZW_BLOBINFOTable, ByVal itBlobData As RSZW_BLOBDATATable)
        End Sub

        Private Shared Function GetNextChartBLob(ByVal lBlobInfoRow As RSZW_BLOBINFO, ByVal itBlobData As RSZW_BLOBDATATable, ByRef Lines4Prev As Integer, ByVal LineLen As Integer) As ChartBlobInfo3x
            Dim lByteLen As Integer
            Dim lChartBLob As ChartBlobInfo3x
            Dim lIdx As Integer
            Dim lIdx2 As Integer
            Dim lLineIdx As Integer
            Dim lNewDataLine As Byte()
            Dim lNumOfLines As Integer
            Dim lByteIdx As Integer

            lChartBLob = New ChartBlobInfo3x()

            ' BLOBLEN arrives as text; Integer.Parse throws if it is not numeric.
            lChartBLob.ByteLen = Integer.Parse(lBlobInfoRow.BLOBLEN)
            lChartBLob.Data = CType(Array.CreateInstance(GetType(Byte), lChartBLob.ByteLen), Byte())

            ' The line count is the length divided by the line size, rounded up. For 600 bytes and
            ' 255 per line, 600 Mod 255 is 90, so Int(2.35) + 1 gives 3 lines.
            If lChartBLob.ByteLen Mod LineLen = 0 Then
                lNumOfLines = CInt(Int(lChartBLob.ByteLen / LineLen))
            Else
                lNumOfLines = CInt(Int(lChartBLob.ByteLen / LineLen) + 1)
            End If
            lByteIdx = 0
            Dim lNewDataRow As RSZW_BLOBDATA
            For lIdx = 1 To lNumOfLines Step 1
                ' The tables are 0-based: the first line of the first blob is Item(0 + 0).
                lNewDataRow = itBlobData.Item(lIdx - 1 + Lines4Prev)
                lNewDataLine = lNewDataRow.LINE
                lIdx2 = 0
                For lLineIdx = 0 To LineLen - 1 Step 1
                    ' Stops inside the last, partial line; in the 600-byte case the third line
                    ' supplies only bytes 510 to 599.
                    If lLineIdx + lByteIdx >= lChartBLob.ByteLen Then
                        Exit For
                    End If
                    ' Byte number lByteIdx + lLineIdx comes from characters lIdx2 and lIdx2 + 1,
                    ' and lIdx2 is always 2 * lLineIdx.
                    lChartBLob.Data(lLineIdx + lByteIdx) = Str2Byte(lNewDataRow.LINE(lIdx2), lNewDataRow.LINE(lIdx2 + 1))
                    lIdx2 = lIdx2 + 2
                Next
                lByteIdx = lByteIdx + LineLen
            Next lIdx
            ' The next blob's first line follows right after this blob's lines. A zero-length blob
            ' reads no lines and leaves the cursor unchanged.
            Lines4Prev = Lines4Prev + lNumOfLines

            lChartBLob.ChartType = CShort(lBlobInfoRow.CHARTTYPE)
            ' Marks the freshly decoded blob as changed.
            lChartBLob.Changed = True

            GetNextChartBLob = lChartBLob
        End Function

        Private Shared Sub SetChartBlob(ByVal iWebItem As WebLibItem, ByVal iChartBlob As ChartBlobInfo3x)
            ' Writes the blob into the item's underlying XML element.
            SetChartBlob(iWebItem.pNode, iChartBlob)
        End Sub

        ''' <summary>
        ''' Replaces any CHARTINFO iip child of iNode with a new iip element holding the byte
        ''' length and the encoded data.
        ''' </summary>
        Private Shared Sub SetChartBlob(ByVal iNode As Xml.XmlElement, ByVal iChartBlob As ChartBlobInfo3x)
            Dim lNewNode As Xml.XmlElement, lVariantNode As Xml.XmlElement
            Try
                ' When no such child exists, SelectSingleNode returns Nothing and RemoveChild
                ' throws. The empty Catch lets the method go on, but it also swallows any other
                ' error from the removal.
                iNode.RemoveChild(iNode.SelectSingleNode("bi:iip[@name='CHARTINFO']", BINamespaceManager.xmlnsmgr))
            Catch ex As Exception
            End Try

            lNewNode = iNode.OwnerDocument.CreateElement("bi", "iip", BINamespaceManager.biuri)
            ' A Nothing reference child makes InsertAfter place the new node first among
            ' iNode's children.
            iNode.InsertAfter(lNewNode, Nothing)
            lNewNode.SetAttribute("name", "CHARTINFO")
            ' The datalen attribute comes from ByteLen, not from the array length.
            lNewNode.SetAttribute("datalen", iChartBlob.ByteLen.ToString)
            ' A zero-length blob gets an empty data attribute without calling the encoder.
            If iChartBlob.ByteLen > 0 Then
                lNewNode.SetAttribute("data", EscapingServices.EncStringUTF7(iChartBlob.Data))
            Else
                lNewNode.SetAttribute("data", "")
            End If
        End Sub

        Public Shared Sub ChartObjToBLOBTable(ByVal iChartBlob As IChartBlobInfo3x, ByVal iBlobID As String, ByRef etBlobInfo As RSZW_BLOBINFOTable, ByRef etBlobData As RSZW_BLOBDATATable)
            Dim lBlobDataNew As RSZW_BLOBDATA
            Dim lBlobInfoNew As RSZW_BLOBINFO
            Dim lByteIdx As Integer
            Dim lLine As Short
            Dim lLineLen As Short
            Dim lNumOfDataLines As Short
            Dim strDummy As String

            ' The version check compares strings, so it depends on the version text sorting in
            ' order.
            Log.Trace.Assert(CommunicationFactory.SAPConnection.ServerVersion >= "30A21", "No information provided")

            ' Each row holds 255 bytes as 510 hex characters, matching what GetNextChartBLob
            ' reads.
            lLineLen = 255
            lNumOfDataLines = 0

            strDummy = New String("0"c, lLineLen)

            Dim lData As Object = iChartBlob.Data

            Dim lChar As String
            ' lByteIdx starts at 0 by default. A ByteLen of 0 adds no data rows but still adds one
            ' info row.
            While lByteIdx < iChartBlob.ByteLen
                lBlobDataNew = CType(etBlobData.CreateNewRow(), RSZW_BLOBDATA)
                Dim lOffSet As Integer

                For lOffSet = 0 To lLineLen - 1
                    If lByteIdx < iChartBlob.ByteLen Then
                        ' The high nibble goes first, so byte &H4F is written as '4' then 'F'.
                        lBlobDataNew.LINE(2 * lOffSet) = HighNibble(CByte(lData(lByteIdx)))
                        lBlobDataNew.LINE(2 * lOffSet + 1) = LowNibble(CByte(lData(lByteIdx)))
                        lByteIdx = lByteIdx + 1
                    Else
                        ' Leaves a partial final row. The extra increment has no effect, because
                        ' the While condition is already false.
                        lByteIdx = lByteIdx + 1
                        Exit For
                    End If
                Next lOffSet

                ' Rows are appended, so blobs from successive calls sit one after another in the
                ' order GetNextChartBLob consumes them.
                etBlobData.Add(lBlobDataNew)

                lNumOfDataLines = CShort(lNumOfDataLines + 1)
            End While

            ' The info row is added after the blob's data rows. BLOBLEN and CHARTTYPE are stored
            ' as text and parsed back when decoding.
            lBlobInfoNew = CType(etBlobInfo.CreateNewRow(), RSZW_BLOBINFO)
            lBlobInfoNew.BLOBID = iBlobID
            lBlobInfoNew.BLOBLEN = CStr(iChartBlob.ByteLen)
            lBlobInfoNew.CHARTTYPE = CStr(iChartBlob.ChartType)
            etBlobInfo.Add(lBlobInfoNew)

        End Sub

        Private Shared Function HighNibble(ByVal i As Byte) As Byte
            ' Integer division gives the high nibble, so 79 \ 16 = 4, which maps to '4'.
            HighNibble = HexV(i \ 16)
        End Function

        Private Shared Function LowNibble(ByVal i As Byte) As Byte
            ' The remainder gives the low nibble, so 79 Mod 16 = 15, which maps to 'F'.
            LowNibble = HexV(i Mod 16)
        End Function
    End Class
End Class
