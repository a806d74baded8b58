Imports System.Threading
Imports com.sap.bi.et.wad.Services

Public Class WebTemplatePreviewPusher

    'option to disable preview pusher (just in case...)
    Private Shared msSuspend As Boolean = False

    ''' <summary>
    ''' Inverse of msSuspend. Turning this off skips the pushes but leaves the thread running,
    ''' and it keeps waking every PreviewPusherDelayTimeMS.
    ''' </summary>
    Public Shared Property Enabled() As Boolean
        Get
            Return Not msSuspend
        End Get
        Set(ByVal value As Boolean)
            msSuspend = Not value
        End Set
    End Property

#Region "The PreviewPusher Thread - Request processing"

    'The Thread
    Friend Shared fPreviewPushingThread As Thread
    ''' <summary>
    ''' IsBackground lets the process exit while this thread is still looping. Each call starts
    ''' a new thread and overwrites fPreviewPushingThread.
    ''' </summary>
    Private Shared Sub PreviewThreadStart()
        fPreviewPushingThread = New Thread(AddressOf PushPreview)
        fPreviewPushingThread.IsBackground = True
        fPreviewPushingThread.Name = "PreviewPusher"
        fPreviewPushingThread.Start()
    End Sub

    ''' <summary>
    ''' Delay in milliseconds, so 60000 is one minute. It is read before every sleep, so a
    ''' change takes effect after the current wait ends.
    ''' </summary>
    Public Shared PreviewPusherDelayTimeMS As Integer = 60000

    ''' <summary>
    ''' Der Thread meldet während seiner Lebenszeit ohne Unterlass
    ''' den 'besten Preview'.
    ''' </summary>
    Private Shared Sub PushPreview()
        While (True)
            Thread.Sleep(PreviewPusherDelayTimeMS)
            If Not msSuspend Then
                If Not DoPushPreview() Then
                    ' A failed push adds 3000 ms to the next wait, for 63000 ms in all at the
                    ' default delay.
                    Thread.Sleep(3000)
                End If
            End If
        End While
    End Sub

#End Region


#Region "Event PreviewUpdate(url)"
    Public Shared Event PreviewUpdate(ByVal iURL As String, ByVal iTemplate As WebTemplate)

    Friend Shared fsPreviewLockObject As New Object
    Friend Shared fsPreviewCurrentBestXML As String

    Private Shared Splitter As New WADSplitTemplate

    Private Shared msPending As Object = False

    Private Shared msLastPreviewXMLString As String = "INITIAL"

    Private Shared Function DoPushPreview() As Boolean
        msPending = True
        msPending = False
    End Function

    Private Shared Function RefreshPreview() As Boolean
        Dim lOut As Boolean = False

    End Function

#End Region


End Class
