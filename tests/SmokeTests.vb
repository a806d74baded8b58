Imports Xunit
Imports com.sap.bi.et.wad.pageobjects

Public Class SmokeTests
    <Fact>
    Public Sub FactoryMakesTemplate()
        Dim lFactory As New WebTemplateFactory(New com.sap.bi.et.wad.WADSnapShots.UDController)
        Dim lTemplate = lFactory.CreateNewTemplate(False)
        Assert.StartsWith("NewTemplate_", lTemplate.TechName)
    End Sub
End Class
