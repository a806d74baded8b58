' Adds to WebTemplate a nested Friend class carrying two private Boolean flags as the template's
' internal state.
Imports com.sap.bi.et.wad.BExXMLServices
Imports com.sap.bi.et.wad.WADLowLevelServices
Imports com.sap.bi.et.wad.WADSnapShots
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.wad


Partial Public Class WebTemplate
    Implements IUDPrimaryObject, IWebTemplate, IWebTemplateControllerCalls

    Friend Class CTemplateInternalState
        Implements IWebTemplate.ITemplateInternalState

        ''' <summary>
        ''' Both flags start as False, the Visual Basic default for Boolean fields.
        ''' </summary>
        Private mXMLAbout As Boolean
        Private mXMLValid As Boolean
    End Class
End Class
