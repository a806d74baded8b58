Imports System.Xml
Imports com.sap.bi.et.wad.pageobjects
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.wad.WADServices
Imports com.sap.bi.et.wad.WADSnapShots

''' <summary>Templates as a host makes them, with names no other test uses.</summary>
Friend Module TestTemplates
    Friend Const BisP As String = "http://xml.sap.com/2005/01/bi/wad/bisp"

    Friend Function UniqueName(ByVal iPrefix As String) As String
        Return iPrefix & "_" & Guid.NewGuid().ToString("N").Substring(0, 8).ToUpperInvariant()
    End Function

    ''' <summary>A new template of a new factory, registered (and so current), holding the XML.</summary>
    Friend Function NewRegisteredTemplate(ByVal iXml As String, Optional ByVal iFactory As WebTemplateFactory = Nothing) As WebTemplate
        Dim lFactory As WebTemplateFactory = If(iFactory, New WebTemplateFactory(New UDController))
        Dim lTemplate As WebTemplate = CType(lFactory.CreateNewTemplate(False, UniqueName("T")), WebTemplate)
        If iXml IsNot Nothing Then lTemplate.SetXMLFromStringDirect(iXml)
        WebTemplateFactory.RegisterTemplateOrLibrary(lTemplate)
        Return lTemplate
    End Function

    ''' <summary>The value of the direct parameter of that name.</summary>
    Friend Function PV(ByVal iNode As XmlElement, ByVal iName As String) As String
        Return WADsBIXDoc.Simple.getParameterNode(iNode, iName).GetAttribute("value")
    End Function

    Friend Function Sel(ByVal iNode As XmlNode, ByVal iXPath As String) As XmlElement
        Return CType(iNode.SelectSingleNode(iXPath, BINamespaceManager.xmlnsmgr), XmlElement)
    End Function
End Module
