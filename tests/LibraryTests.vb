Imports System.Xml
Imports Xunit
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.Communication.RZX2
Imports com.sap.bi.et.wad.pageobjects
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.wad.WADSnapShots

''' <summary>Library items and chart blobs (issue 8).</summary>
Public Class LibraryTests

    Private Shared Function Element(ByVal iXml As String) As XmlElement
        Dim lDoc As New BExXMLDoc
        lDoc.LoadXml(iXml.Replace("<bi:item ", "<bi:item xmlns:bi='" & BisP & "' xmlns:h='http://www.w3.org/1999/xhtml' "))
        Return lDoc.DocumentElement
    End Function

    Private Shared Function Sel(ByVal iNode As XmlNode, ByVal iXPath As String) As XmlElement
        Return CType(iNode.SelectSingleNode(iXPath, BINamespaceManager.xmlnsmgr), XmlElement)
    End Function

    Private Shared Function Blob(ByVal iLength As Integer, ByVal iSeed As Integer, ByVal iType As Short) As ChartBlobInfo3x
        Dim lBlob As New ChartBlobInfo3x With {.ByteLen = iLength, .ChartType = iType}
        lBlob.Data = Enumerable.Range(0, iLength).Select(Function(i) CByte((i * iSeed + 7) Mod 256)).ToArray()
        Return lBlob
    End Function

    <Fact>
    Public Sub ChartBlobsWrittenToTablesComeBackOntoLibraryItemsAndItemTags()
        Dim lLong As ChartBlobInfo3x = Blob(300, 37, 4), lEmpty As ChartBlobInfo3x = Blob(0, 1, 2), lShort As ChartBlobInfo3x = Blob(20, 11, 7)
        Dim lInfo As New RSZW_BLOBINFOTable, lData As New RSZW_BLOBDATATable
        ChartBlobInfo3x.WADBackendServicesChart35.ChartObjToBLOBTable(lLong, "CHART_A", lInfo, lData)
        ChartBlobInfo3x.WADBackendServicesChart35.ChartObjToBLOBTable(lEmpty, "CHART_Z", lInfo, lData)
        ChartBlobInfo3x.WADBackendServicesChart35.ChartObjToBLOBTable(lShort, "CHART_C", lInfo, lData)
        Assert.Equal({"CHART_A:300:4", "CHART_Z:0:2", "CHART_C:20:7"}, lInfo.Select(Function(r) r.BLOBID & ":" & r.BLOBLEN & ":" & r.CHARTTYPE).ToArray())
        ' 255 bytes a line, two hex digits a byte.
        Assert.Equal(3, lData.Count)
        Assert.Equal("07" & (37 + 7).ToString("X2"), Text.Encoding.ASCII.GetString(lData(0).LINE, 0, 4))
        Assert.Equal(((254 * 37 + 7) Mod 256).ToString("X2"), Text.Encoding.ASCII.GetString(lData(0).LINE, 508, 2))

        ' Onto a library item whose tech name matches, behind the lines of the blobs before it.
        Dim lItem As New WebLibItem(Element("<bi:item type='CHART'><bi:param name='WIDTH' value='1'/></bi:item>"), "CHART_C")
        Dim lNoLibrary As WebItemLib35 = Nothing
        ChartBlobInfo3x.WADBackendServicesChart35.CreateBlobFromTables(lNoLibrary, lItem, lInfo, lData)
        Dim lIIP As XmlElement = CType(lItem.pNode.FirstChild, XmlElement)
        Assert.Equal({"iip", "CHARTINFO", "20", EscapingServices.EncStringUTF7(lShort.Data)},
                     {lIIP.LocalName, lIIP.GetAttribute("name"), lIIP.GetAttribute("datalen"), lIIP.GetAttribute("data")})

        ' Onto the library's item tags, found by name; a second load replaces the first.
        Dim lLib As New WebItemLib35(New UDController)
        Dim lTagA As XmlElement = Element("<bi:item type='CHART' name='CHART_A'/>"), lTagZ As XmlElement = Element("<bi:item type='CHART' name='CHART_Z'/>")
        lLib.ItemKeys.Add(lTagA, "CHART_A")
        lLib.ItemKeys.Add(lTagZ, "CHART_Z")
        Assert.Same(lTagZ, lLib.FindItemTagByName("CHART_Z"))
        Assert.Null(lLib.FindItemTagByName("CHART_C"))
        lLib.CreateBlobFromTables(lInfo, lData)
        lLib.CreateBlobFromTables(lInfo, lData)
        Dim lA As XmlElement = Assert.Single(lTagA.ChildNodes.Cast(Of XmlElement))
        Assert.Equal({"300", EscapingServices.EncStringUTF7(lLong.Data)}, {lA.GetAttribute("datalen"), lA.GetAttribute("data")})
        Assert.Equal(lLong.Data, Text.Encoding.Latin1.GetBytes(EscapingServices.DecStringUTF7(lA.GetAttribute("data"))))
        Dim lZ As XmlElement = Assert.Single(lTagZ.ChildNodes.Cast(Of XmlElement))
        Assert.Equal({"0", ""}, {lZ.GetAttribute("datalen"), lZ.GetAttribute("data")})
        ' No data lines: nothing is read.
        lLib.CreateBlobFromTables(lInfo, New RSZW_BLOBDATATable)
        lLib.CreateBlobFromTables(Nothing, lData)
        Assert.Single(lTagA.ChildNodes)
    End Sub

    <Fact>
    Public Sub ChartTypeNamesAndBlobClones()
        Assert.Equal({"Columns", "Horizontal Bars", "Multicolor Bars"}, {ChartBlobInfo3x.GetChartTypeName(0), ChartBlobInfo3x.GetChartTypeName(1), ChartBlobInfo3x.GetChartTypeName(20)})
        Assert.Null(ChartBlobInfo3x.GetChartTypeName(21))
        Assert.Null(ChartBlobInfo3x.GetChartTypeName(-1))
        For i As Short = 0 To 20
            Assert.False(String.IsNullOrEmpty(ChartBlobInfo3x.GetChartTypeName(i)))
        Next

        Dim lBlob As ChartBlobInfo3x = Blob(5, 3, 9)
        lBlob.Used = True
        lBlob.Changed = True
        lBlob.NumOfSeries = 2
        Dim lCopy As IChartBlobInfo3x = lBlob.Clone()
        Assert.NotSame(lBlob, lCopy)
        Assert.Same(lBlob.Data, lCopy.Data)
        Assert.Equal({"5", "9", "6", "2", "True", "True"}, {lCopy.ByteLen, lCopy.ChartType, lCopy.NumOfDatapoints, lCopy.NumOfSeries, lCopy.Used, lCopy.Changed}.Select(Function(v) v.ToString()).ToArray())

        Dim lOld As New ChartBlobInfo With {.pNode = Element("<bi:item name='C1'/>"), .ChartType = 3, .Used = True}
        Dim lOldCopy As ChartBlobInfo = lOld.Clone()
        Assert.NotSame(lOld.pNode, lOldCopy.pNode)
        Assert.Equal(lOld.pNode.OuterXml, lOldCopy.pNode.OuterXml)
        Assert.Equal({"3", "6", "5", "True", "False"}, {lOldCopy.ChartType, lOldCopy.NumOfDatapoints, lOldCopy.NumOfSeries, lOldCopy.Used, lOldCopy.Changed}.Select(Function(v) v.ToString()).ToArray())
    End Sub
End Class
