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
    ''' The shared constructor runs on the first use of the type, at the latest when the error
    ''' refresh first hands over a best XML, and starts the pusher thread once per process.
    ''' </summary>
    Shared Sub New()
        PreviewThreadStart()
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
        DoPushPreview = RefreshPreview()
        msPending = False
    End Function

    ''' <summary>
    ''' Makes the layout preview of the best XML that the error refresh handed over, writes its
    ''' markup to a new file of the cache folder and raises PreviewUpdate with the file's URL and
    ''' the current template. Only a changed XML is previewed, and it counts as shown before the
    ''' split, so a failed split is not tried again for the same XML. False only when it failed.
    ''' </summary>
    Private Shared Function RefreshPreview() As Boolean
        Dim lOut As Boolean = False
        Dim lXMLString As String
        SyncLock fsPreviewLockObject
            lXMLString = fsPreviewCurrentBestXML
        End SyncLock
        If lXMLString Is Nothing OrElse lXMLString = msLastPreviewXMLString Then Return True
        msLastPreviewXMLString = lXMLString
        Try
            Dim lXML As New common.BExXMLServices.BExXMLDoc
            lXML.LoadXml(lXMLString)
            Splitter.HTMLText = Nothing
            Splitter.XMLToSplitTemplate(lXML)
            If Splitter.HTMLText Is Nothing Then Return lOut
            Dim lFN As String = common.BExFileServices.ResolveFilename("cache\Preview_" & common.BExGUID.GetGuid25() & ".html")
            common.BExFileServices.StringToFileFN(lFN, Splitter.HTMLText)
            RaiseEvent PreviewUpdate(New Uri(lFN).AbsoluteUri, WebTemplateFactory.CurTemplate)
            lOut = True
        Catch ex As Exception
            common.appl.Log.Debug.Exception("Preview push failed", ex)
        End Try
        Return lOut
    End Function

#End Region


End Class
