Imports System.IO
Imports System.Xml
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.wad.pageobjects
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.wad.WADSnapShots

''' <summary>
''' Does the host's part: loads a compact template file, lists and renames, splits it for the
''' layout editor and takes the markup back, then writes the compact form.
''' Usage: example &lt;template file&gt; &lt;output file&gt;
''' </summary>
Module Program
    Function Main(ByVal iArgs As String()) As Integer
        If iArgs.Length <> 2 Then
            Console.Error.WriteLine("usage: example <template file> <output file>")
            Return 2
        End If
        Dim lFactory As New WebTemplateFactory(New UDController)
        Dim lTemplate As WebTemplate = CType(lFactory.CreateNewTemplate(False), WebTemplate)
        WebTemplateFactory.RegisterTemplateOrLibrary(lTemplate)
        Dim lText As String
        Try
            lText = File.ReadAllText(iArgs(0))
        Catch lError As IOException
            Console.Error.WriteLine(lError.Message)
            Return 1
        End Try
        If Not lTemplate.TrySetXML(lText) Then
            Console.Error.WriteLine(Message.LastMessage)
            Return 1
        End If

        Console.WriteLine("Template " & lTemplate.TechText())
        For Each lItem As XmlElement In lTemplate.ItemTags
            Console.WriteLine("  item " & lItem.GetAttribute("name") & " (" & lItem.GetAttribute("type") & ")")
        Next
        For Each lProvider As XmlElement In lTemplate.DataProvider
            Console.WriteLine("  data provider " & lProvider.GetAttribute("name") & " (" & lProvider.GetAttribute("type") & ")")
        Next

        ' The first item that a parameter refers to, to show the references follow the new name.
        If lTemplate.ItemTags.Count > 0 Then
            Dim lFirst As XmlElement = CType(lTemplate.ItemTags(0), XmlElement)
            For Each lItem As XmlElement In lTemplate.ItemTags
                If lTemplate.XML.SelectSingleNode("//bi:param[@value='" & lItem.GetAttribute("name") & "']", BINamespaceManager.xmlnsmgr) IsNot Nothing Then lFirst = lItem : Exit For
            Next
            Dim lOldName As String = lFirst.GetAttribute("name")
            CType(lTemplate, IWebTemplateControllerCalls).RenameItem(lFirst, lOldName & "_RENAMED", lOldName, True)
            Console.WriteLine("Renamed " & lOldName & " to " & lFirst.GetAttribute("name"))
        End If

        Dim lSplitter As New WADSplitTemplate
        lSplitter.XMLToSplitTemplate(lTemplate.XML)
        Dim lDocument As New mshtml.HTMLDocumentClass(lSplitter.HTMLText)
        lSplitter.HTMLDocument = lDocument
        ' A template without layout markup has no document element to take back.
        If lDocument.documentElement IsNot Nothing Then
            Dim lBack As com.sap.bi.et.common.BExXMLServices.BExXMLDoc = lTemplate.XML
            lSplitter.SplitTemplate2XML(lDocument.documentElement.outerHTML, lBack)
            Console.WriteLine("Layout markup: " & lSplitter.HTMLText.Length & " characters, taken back")
        End If

        Dim lCompact As String = lTemplate.CompactRepresentation().ToIndentString()
        File.WriteAllText(iArgs(1), lCompact)
        Console.WriteLine("Wrote " & iArgs(1) & ":")
        Console.WriteLine(lCompact)
        Return 0
    End Function
End Module
