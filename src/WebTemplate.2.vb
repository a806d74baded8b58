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

#Region " and state transition declarations, starting with the base type CTemplateInternalState"
    ''' <summary>
    ''' Holds the two template state flags. Both start as False on a new instance.
    ''' </summary>
    Friend Class CTemplateInternalState
        Implements wadconst.IWebTemplate.ITemplateInternalState

#Region "Declarations"
        Dim mProperty_XMLAbout As Boolean
        Dim mProperty_XMLValid As Boolean
#End Region

#Region "Properties"
        Friend Property XMLAbout() As Boolean
            Get
                Return mProperty_XMLAbout
            End Get
            Set(ByVal value As Boolean)
                mProperty_XMLAbout = value
            End Set
        End Property

        Friend Property XMLValid() As Boolean
            Get
                Return mProperty_XMLValid
            End Get
            Set(ByVal value As Boolean)
                mProperty_XMLValid = value
            End Set
        End Property
#End Region

#Region "Clone"
        ''' <summary>
        ''' Copies the fields directly, not through the properties. Any field added to this
        ''' class must also be copied here, or a clone gets False for it. Both fields are
        ''' Booleans, so the copy shares nothing with the source, and later sets on either one
        ''' do not affect the other.
        ''' </summary>
        Public Function Clone() As com.sap.bi.et.wad.wadconst.IWebTemplate.ITemplateInternalState Implements com.sap.bi.et.wad.wadconst.IWebTemplate.ITemplateInternalState.Clone
            Dim lOut = New CTemplateInternalState
            lOut.mProperty_XMLValid = Me.mProperty_XMLValid
            lOut.mProperty_XMLAbout = Me.mProperty_XMLAbout
            Return lOut
        End Function
#End Region
    End Class
#End Region

#End Region

End Class
