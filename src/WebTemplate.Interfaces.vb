Imports com.sap.bi.et.wad.WADSnapShots
Imports com.sap.bi.et.wad.Services
Imports com.sap.bi.et.wad.wadconst


''' <summary>
''' The webtemplate object. 
''' </summary>
Partial Public Class WebTemplate
    Implements IUDPrimaryObject
    Implements wadconst.IWebTemplate
    Implements IWebTemplateControllerCalls

#Region "The StateProperties - Interface-Parts"


#End Region

End Class
