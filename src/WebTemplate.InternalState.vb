' Holds two Boolean flags for a web template's internal state, each exposed through a property of
' the internal-state interface, and lets callers take an independent copy through Clone.
Imports com.sap.bi.et.wad.WADSnapShots
Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.wad.WADServices
Imports com.sap.bi.et.xml.lowlevel
Imports com.sap.bi.et.xmlservices

Partial Public Class WebTemplate
    Implements WADConst.IWebTemplate
    Implements IWebTemplateControllerCalls

#Region "Member"
#Region "Resultset"

#Region "Internal State"

    Partial Friend Class CTemplateInternalState
        Implements WADConst.IWebTemplate.ITemplateInternalState

        ''' <summary>
        ''' Both properties store and return their backing field as is, with no checks or side
        ''' effects.
        ''' </summary>
        Friend Property XMLAbout() As Boolean Implements wadconst.IWebTemplate.ITemplateInternalState.XMLAbout
            Get
                Return mXMLAbout
            End Get
            Set(ByVal Value As Boolean)
                mXMLAbout = Value
            End Set
        End Property
        Friend Property XMLValid() As Boolean Implements wadconst.IWebTemplate.ITemplateInternalState.XMLValid
            Get
                Return mXMLValid
            End Get
            Set(ByVal Value As Boolean)
                mXMLValid = Value
            End Set
        End Property
        ''' <summary>
        ''' Clone copies the backing fields directly onto a new instance. Any field added to this
        ''' state must also be copied here, or clones will keep that field's default value.
        ''' </summary>
        Public Function Clone() As WADConst.IWebTemplate.ITemplateInternalState Implements wadconst.IWebTemplate.ITemplateInternalState.Clone
            Dim oReturnObject As New CTemplateInternalState
            oReturnObject.mXMLValid = Me.mXMLValid
            oReturnObject.mXMLAbout = Me.mXMLAbout
            Return oReturnObject
        End Function
    End Class
#End Region
#End Region
#End Region
End Class
