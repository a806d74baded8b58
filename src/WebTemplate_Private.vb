Imports com.sap.bi.et.wad.BExXMLServices
Imports com.sap.bi.et.wad.WADLowLevelServices
Imports com.sap.bi.et.wad.WADSnapShots
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.wad


Partial Public Class WebTemplate
    Implements IUDPrimaryObject, IWebTemplate, IWebTemplateControllerCalls

    ''' <summary>
    ''' A new instance starts with both flags False until they are set.
    ''' </summary>
    Friend Class CTemplateInternalState
        Implements IWebTemplate.ITemplateInternalState

        Private mXMLAbout As Boolean
        Private mXMLValid As Boolean

        Friend Property XMLAbout As Boolean
            Get
                Return mXMLAbout
            End Get
            Set(Value As Boolean)
                mXMLAbout = Value
            End Set
        End Property

        Friend Property XMLValid As Boolean
            Get
                Return mXMLValid
            End Get
            Set(Value As Boolean)
                mXMLValid = Value
            End Set
        End Property

        ''' <summary>
        ''' Both flags are Boolean values, so the copy is fully independent, and later changes to
        ''' either instance never affect the other.
        ''' </summary>
        Public Function Clone() As IWebTemplate.ITemplateInternalState Implements IWebTemplate.ITemplateInternalState.Clone
            Clone = New CTemplateInternalState With
                {
                .mXMLValid = mXMLValid,
                .mXMLAbout = mXMLAbout
                }
        End Function
    End Class
End Class
