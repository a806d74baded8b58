' Holds the state of one chart blob: its XML element, a changed flag, the chart type, datapoint
' and series counts, and a used flag. Clone copies that state into a new instance. The nested
' WADBackendServicesChart35 class rebuilds blobs from two backend tables. CreateBlobFromTables
' walks the blob-info rows and hands each one to GetNextChartBLob, which decodes hex character
' pairs from consecutive data rows into bytes. A row offset carried by reference lets each blob
' resume where the previous one stopped. SetChartBlob then writes the bytes as a CHARTINFO element
' onto the item node whose name matches the blob ID.
Option Explicit On

Imports System.Xml
Imports Microsoft.VisualBasic

Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.common
Imports com.sap.bi.et.Communication

Public Class ChartBlobInfo
    ''' <summary>
    ''' Clone passes this element to BExXMLDoc and gives the copy that document's root element.
    ''' </summary>
    Public pNode As Xml.XmlElement
    Protected oChanged As Boolean
    Protected oNumOfDatapoints As Int16
    Protected oNumOfSeries As Int16

    Protected oUsed As Boolean
    Protected oChartType As Short


    Public Event BlobChanged()

    Public Property Changed() As Boolean
        Get
            Changed = oChanged
        End Get
        Set(ByVal value As Boolean)
            oChanged = value
        End Set
    End Property

    Public Property ChartType() As Short
        Get
            ChartType = oChartType
        End Get
        Set(ByVal value As Short)
            oChartType = value
        End Set
    End Property

    Public Property NumOfDatapoints() As Short
        Get
            NumOfDatapoints = oNumOfDatapoints
        End Get
        Set(ByVal value As Short)
            oNumOfDatapoints = value
        End Set
    End Property

    Public Property NumOfSeries() As Short
        Get
            NumOfSeries = oNumOfSeries
        End Get
        Set(ByVal value As Short)
            oNumOfSeries = value
        End Set
    End Property


    Public Property Used() As Boolean
        Get
            Used = oUsed
        End Get
        Set(ByVal Value As Boolean)
            oUsed = Value
        End Set
    End Property

    ''' <summary>
    ''' Assigning Nothing to a Boolean sets it to False, so a new instance starts unchanged and
    ''' unused, with 6 datapoints, 5 series and ChartType 0.
    ''' </summary>
    Sub Class_Initialize_Renamed()
        Changed = Nothing
        NumOfDatapoints = 6
        NumOfSeries = 5
        Used = Nothing
    End Sub

    Sub New()

        Class_Initialize_Renamed()

    End Sub

    Public Function Clone() As ChartBlobInfo
        Dim aBlobInfo As ChartBlobInfo

        aBlobInfo = New ChartBlobInfo
        ' The node goes through BExXMLDoc, while the scalar fields below are copied directly.
        aBlobInfo.pNode = (New BExXMLDoc(Me.pNode)).DocumentElement
        aBlobInfo.Changed = Me.Changed
        aBlobInfo.ChartType = Me.ChartType
        aBlobInfo.NumOfDatapoints = Me.NumOfDatapoints
        aBlobInfo.NumOfSeries = Me.NumOfSeries
        aBlobInfo.Used = Me.Used

        Return aBlobInfo
    End Function

    'Shared Functions to join/extract Bytes and Strings
    Private Shared Function Str2Byte(ByRef s As String) As Byte
        ' An empty string yields 0; any other input is read as a hexadecimal literal.
        If Len(s) = 0 Then
            Return 0
        Else
            Return CType("&H" & s, Byte)
        End If
    End Function

    ''' <summary>
    ''' Each byte comes from two character codes, for example '4' and '1' give "&amp;H41", which is
    ''' 65.
    ''' </summary>
    Private Shared Function Str2Byte(ByVal b1 As Byte, ByVal b2 As Byte) As Byte
        Return CType("&H" & Chr(b1) & Chr(b2), Byte)
    End Function

    Public Class WADBackendServicesChart35

        Friend Shared Sub CreateBlobFromTables(ByRef iTemplate As WebItemLib35, ByRef iItem As WebLibItem, ByVal itBlobInfo As RZX2.RSZW_BLOBINFOTable, ByVal itBlobData As RZX2.RSZW_BLOBDATATable)
            Dim lLine4Prev As Integer, lLineLen As Int16, lBlobID As String
            Dim lChartBlob As ChartBlobInfo3x, lItemNode As System.Xml.XmlElement

            'This is a snippet, which get the Blob data and create the ChartBlob. THE DIGITAL WAY
            If (Not itBlobInfo Is Nothing) AndAlso itBlobData.Count <> 0 Then
                ' The first blob starts reading at data row 0.
                lLine4Prev = 0

                Dim ABlobData As RZX2.RSZW_BLOBDATA = New RZX2.RSZW_BLOBDATA
                ' Each data row carries 255 decoded bytes, so a full row holds 510 hex characters.
                lLineLen = 256 - 1 'Chart

                'Extract Data and reassemble into array
                For Each ABlobInfo As RZX2.RSZW_BLOBINFO In itBlobInfo
                    ' Rows are read in blob order, and lLine4Prev carries the running row
                    ' offset from one blob to the next.
                    lChartBlob = ChartBlobInfo.WADBackendServicesChart35.GetNextChartBLob(ABlobInfo, itBlobData, lLine4Prev, lLineLen)
                    lBlobID = ABlobInfo.BLOBID

                    ' Without a template, only the given item is updated, and only when its
                    ' TechName equals the blob ID. Blobs with other IDs are still decoded so that
                    ' the row offset keeps advancing.
                    If iTemplate Is Nothing Then    'Technically valid here, because 3.0-3.4 had everything in WL
                        If Not iItem Is Nothing Then
                            If iItem.TechName = lBlobID Then
                                SetChartBlob(iItem, lChartBlob)
                            End If
                        End If
                    Else
                        ' If no item tag carries this blob ID, the decoded blob is dropped.
                        lItemNode = iTemplate.FindItemTagByName(lBlobID)
                        If Not lItemNode Is Nothing Then
                            SetChartBlob(lItemNode, lChartBlob)
                        End If
                    End If
                Next
            End If

        End Sub

        Friend Shared Sub CreateBlobFromTables(ByRef iTemplate As WebTemplate, ByRef iItem As WebLibItem, ByVal itBlobInfo As RZX2.RSZW_BLOBINFOTable, ByVal itBlobData As RZX2.RSZW_BLOBDATATable)

        End Sub

        ''' <summary>
        ''' Decodes one blob and adds the number of data rows it used to Lines4Prev, which is where
        ''' the next blob begins.
        ''' </summary>
        Public Shared Function GetNextChartBLob(ByVal lBlobInfoRow As RZX2.RSZW_BLOBINFO, ByVal itBlobData As RZX2.RSZW_BLOBDATATable, _
                ByRef Lines4Prev As Int32, ByVal LineLen As Int32) As ChartBlobInfo3x
            Dim ABlobData As RZX2.RSZW_BLOBDATA, lChartBlob As ChartBlobInfo3x
            Dim DataLine As Byte(), DataLineLen As Integer
            Dim i As Integer, j As Integer, w As Integer, NumOfLines As Integer, Ind As Integer

            lChartBlob = New ChartBlobInfo3x
            lChartBlob.ByteLen = Integer.Parse(lBlobInfoRow.BLOBLEN)
            lChartBlob.Data = Array.CreateInstance(GetType(Byte), lChartBlob.ByteLen)

            ' This is a ceiling division. For example, ByteLen 600 with LineLen 255 gives 2 full
            ' rows plus 1, so 3 rows. A ByteLen of 0 gives 0 rows and consumes nothing.
            If lChartBlob.ByteLen Mod LineLen = 0 Then
                NumOfLines = Int(lChartBlob.ByteLen / LineLen)
            Else
                NumOfLines = Int(lChartBlob.ByteLen / LineLen) + 1
            End If

            Ind = 0
            For i = 1 To NumOfLines
                ' Rows are addressed by absolute index, so the data table must hold every blob's
                ' rows back to back in blob-info order.
                ABlobData = itBlobData(Lines4Prev + i - 1)
                DataLine = ABlobData.LINE
                j = 0

                For w = 0 To LineLen - 1
                    ' Stops partway through the last row. In the 600-byte example, row 3 fills
                    ' bytes 510 to 599.
                    If w + Ind >= lChartBlob.ByteLen Then
                        Exit For
                    End If
                    lChartBlob.Data(w + Ind) = ChartBlobInfo.Str2Byte(ABlobData.LINE(j), ABlobData.LINE(j + 1))
                    j = j + 2
                Next
                Ind = Ind + LineLen
            Next i

            ' Later calls read from the row just after this blob.
            Lines4Prev = Lines4Prev + NumOfLines
            lChartBlob.ChartType = lBlobInfoRow.CHARTTYPE
            ' Freshly decoded blobs are marked as changed.
            lChartBlob.Changed = True

            Return lChartBlob
        End Function

        Private Shared Sub SetChartBlob(ByVal iWebItem As WebLibItem, ByVal iChartBlob As ChartBlobInfo3x)
            SetChartBlob(iWebItem.pNode, iChartBlob)
        End Sub

        'Sets the chart blob on a XML node
        Private Shared Sub SetChartBlob(ByVal iNode As System.Xml.XmlElement, ByVal iChartBlob As ChartBlobInfo3x)

            Dim lnode As System.Xml.XmlElement
            ' Any existing CHARTINFO child is removed first. An exception, such as when none is
            ' found, is ignored, so a new element is still added.
            Try
                iNode.RemoveChild(iNode.SelectSingleNode("bi:iip[@name='CHARTINFO']", BINamespaceManager.xmlnsmgr))
            Catch ex As Exception

            End Try
            ' The element is created in the BI namespace with the prefix "bi".
            lnode = iNode.OwnerDocument.CreateElement("bi", "iip", BINamespaceManager.biuri)
            ' With a null reference node, InsertAfter puts lnode first among iNode's children.
            iNode.InsertAfter(lnode, Nothing)
            lnode.SetAttribute("name", "CHARTINFO")
            lnode.SetAttribute("datalen", iChartBlob.ByteLen.ToString)
            ' The datalen attribute stores the byte count. The data attribute holds the bytes
            ' encoded by EncStringUTF7, or is empty when there are none.
            If iChartBlob.ByteLen > 0 Then
                lnode.SetAttribute("data", com.sap.bi.et.common.EscapingServices.EncStringUTF7(iChartBlob.Data))
            Else
                lnode.SetAttribute("data", "")
            End If
        End Sub

    End Class

End Class
