' Stand-in for the maker's undo assembly (com.sap.bi.et.wad.WADSnapShots): the controller keeps
' the steps that primaries save; undoing the last step hands it to every registered primary.
Imports System.Collections.Generic

Namespace com.sap.bi.et.wad.WADSnapShots

    Public Interface IUDPrimaryObject
        Property ChainID() As Integer
        Event SerializeStep(ByVal Sender As Object, ByVal Args As UDSerializeStepEventArgs)
        Sub StoreStep(ByVal cStep As UDSerializeStepEventArgs)
        Sub RestoreStep(ByVal iArgs As UDDeSerializeStepEventArgs)
    End Interface

    ''' <summary>One step being saved: the contexts that its owners add.</summary>
    Public Class UDSerializeStepEventArgs
        Inherits EventArgs

        Public ReadOnly Primary As IUDPrimaryObject
        Public ReadOnly OperationID As Integer
        Public ReadOnly OperationText As String
        Public ReadOnly Parameters() As Object
        Friend ReadOnly Contexts As New List(Of KeyValuePair(Of Object, Object))

        Friend Sub New(ByVal iPrimary As IUDPrimaryObject, ByVal iOperationID As Integer, ByVal iOperationText As String, ByVal iParameters() As Object)
            Primary = iPrimary
            OperationID = iOperationID
            OperationText = iOperationText
            Parameters = iParameters
        End Sub

        Public Sub AddContext(ByVal iOwner As Object, ByVal iContext As Object)
            Contexts.Add(New KeyValuePair(Of Object, Object)(iOwner, iContext))
        End Sub
    End Class

    ''' <summary>One step being undone.</summary>
    Public Class UDDeSerializeStepEventArgs
        Inherits EventArgs

        Public ReadOnly [Step] As UDSerializeStepEventArgs

        Friend Sub New(ByVal iStep As UDSerializeStepEventArgs)
            [Step] = iStep
        End Sub

        ''' <summary>What the owner stored in the step, or Nothing.</summary>
        Public Function GetMyContext(ByVal iOwner As Object) As Object
            For Each lContext As KeyValuePair(Of Object, Object) In [Step].Contexts
                If lContext.Key Is iOwner Then Return lContext.Value
            Next
            Return Nothing
        End Function
    End Class

    Public Class UDController
        Private Shared ReadOnly msPrimaries As New List(Of IUDPrimaryObject)
        Private ReadOnly mSteps As New Stack(Of UDSerializeStepEventArgs)
        Private mActive As IUDPrimaryObject

        Public Shared Sub RegisterPrimary(ByVal iPrimary As IUDPrimaryObject)
            SyncLock msPrimaries
                If Not msPrimaries.Contains(iPrimary) Then msPrimaries.Add(iPrimary)
            End SyncLock
        End Sub

        Public Shared Function MakeNewSnapshot(ByVal iPrimary As IUDPrimaryObject, ByVal iOperationID As Integer, ByVal iOperationText As String, ByVal iParameters() As Object) As UDSerializeStepEventArgs
            Return New UDSerializeStepEventArgs(iPrimary, iOperationID, iOperationText, iParameters)
        End Function

        Public Sub SaveStep(ByVal iStep As UDSerializeStepEventArgs)
            SyncLock mSteps
                mSteps.Push(iStep)
            End SyncLock
        End Sub

        ''' <summary>The primary whose chain the user works on now.</summary>
        Public ReadOnly Property ActivePrimary() As IUDPrimaryObject
            Get
                Return mActive
            End Get
        End Property

        Public Sub ChainActivated(ByVal iPrimary As IUDPrimaryObject)
            mActive = iPrimary
        End Sub

        ''' <summary>Undoes the last saved step; False when there is none.</summary>
        Public Function Undo() As Boolean
            Dim lStep As UDSerializeStepEventArgs
            SyncLock mSteps
                If mSteps.Count = 0 Then Return False
                lStep = mSteps.Pop()
            End SyncLock
            Dim lPrimaries() As IUDPrimaryObject
            SyncLock msPrimaries
                lPrimaries = msPrimaries.ToArray()
            End SyncLock
            Dim lArgs As New UDDeSerializeStepEventArgs(lStep)
            For Each lPrimary As IUDPrimaryObject In lPrimaries
                lPrimary.RestoreStep(lArgs)
            Next
            Return True
        End Function
    End Class

End Namespace
