Imports System.Threading
Imports ZendaTec
Imports DorleTra
Imports DorleTra.MELRADEXCommon

Partial Friend Class FileTask
    Implements IDisposable

    ''' <summary>Requests from the other tasks of a copy (blocks, replies, pauses), run in order by InterTaskQueueThread.</summary>
    Private m_InterTaskRequestsQueue As New Queue(Of FileTaskRequest)
    Private m_LocalCopyBlockTask As CopyBlockTask
    Private m_OpensCopyBlockTask As CopyBlockTask
    Private m_ProgressTimer As Timers.Timer
    Private m_SourceIsFtp As Boolean
    Private m_HasFtpDest As Boolean
    Private m_FtpIsOnFileCatalyst As Boolean
    Private m_FileCatalystHelper As MELRADEXFileCatalyst
    Private m_GeneratingNeeds As Boolean
    Private m_Thread As Thread

    ''' <summary>A task of the job JobState; StartFileTaskThread hands it its request.</summary>
    Public Sub New(ByVal oJobState As JobStateItem)
        ModuleName = "FileTask"
        m_TaskId = Guid.NewGuid
        JobState = oJobState
        m_InterTaskRequestQueueAvailable = New ManualResetEvent(False)
        m_LockCopyDests = New Mutex(False)
        m_LocalFileIOItemsLock = New Object
        m_CopyLocalFileIOItems = New Dictionary(Of Guid, FileIOItem)
        m_CopyRemoteDests = New Dictionary(Of String, FileTaskRequest)(StringComparer.OrdinalIgnoreCase)
        m_BackgroundDestWriterPauseRequesters = New Dictionary(Of String, PauseResumeState)(StringComparer.OrdinalIgnoreCase)
        m_DeltaNeedsQueue = New Dictionary(Of Guid, DeltaRequestState)
        m_UdpCopyBlocks = New SortedList(Of Integer, FileBuffer)
        m_DeltaBufferQueue = New PriorityQueue(Of FileTaskRequest)
        m_DeltaBufferAvailable = New ManualResetEvent(False)
        ' A block and its request fit in one message of the service.
        m_MaxDataBlksize = ValriRiaLib.ServiceConfig.DefaultIOMaxBuffSize - FileTaskRequest.SerializedOverheadSize
    End Sub

    Public ReadOnly Property TaskId As Guid
        Get
            Return m_TaskId
        End Get
    End Property

    Public Property JobState As JobStateItem

    ''' <summary>The privileges of the task's thread.</summary>
    Public ReadOnly Property ThreadPoolClass As New FileIOService.ThreadPoolItem

    ''' <summary>The bytes a block of this task's copy carries (SetBlocksize).</summary>
    Public Property DataBlockSize As Integer

    ''' <summary>Set when the task is to stop; its loops end at the next check.</summary>
    Public Property CancelAction As Boolean
        Get
            Return m_CancelAction
        End Get
        Set(value As Boolean)
            m_CancelAction = value
        End Set
    End Property

    ''' <summary>The request the task is carrying out.</summary>
    Public ReadOnly Property CurrentFileTaskRequest As FileTaskRequest
        Get
            Return m_TaskRequest
        End Get
    End Property

    Public ReadOnly Property FileCopyStatus As FileActionStatus
        Get
            Return m_FileCopyStatus
        End Get
    End Property

    Public ReadOnly Property NumberOfCopyDestinations As Integer
        Get
            Return m_NumberOfDestinations
        End Get
    End Property

    ''' <summary>Carries out Request on a thread of its own (ProcessRequest); the task is disposed when it ends.</summary>
    Friend Sub StartFileTaskThread(ByVal Request As FileTaskRequest)
        m_TaskRequest = Request
        m_Thread = New Thread(Sub()
                                  Try
                                      cMELRADEX.LogTaskId = Request.JobDisplayId
                                      ProcessRequest()
                                  Finally
                                      FileIOService.cFileIOService.FileTaskDisposed(m_TaskId)
                                      Dispose()
                                  End Try
                              End Sub) With {.IsBackground = True, .Name = "FileTask"}
        m_Thread.Start()
    End Sub

    ''' <summary>The full path of a path of the request.</summary>
    Private Function FullPath(ByVal ActnPath As ActionPath) As String
        Return m_TaskRequest.FullPath(ActnPath.IdxPath)
    End Function

    ''' <summary>
    ''' Records an event on a path of the request: its exception (Message, with the cause Ex, at Severity in
    ''' Category); at error severity or worse a path still running counts as failed.
    ''' </summary>
    Private Sub CreatePathEvent(ByVal ActnPath As ActionPath, Optional ByVal Severity As EventSeverity = EventSeverity.None, Optional ByVal Category As EventCategory = EventCategory.None,
                                Optional ByVal Message As String = "", Optional ByVal Ex As Exception = Nothing, Optional ByVal ErrNumber As Integer = 0)
        If ActnPath Is Nothing Then Return
        Dim Number As Integer = If(ErrNumber = Integer.MinValue, 0, ErrNumber)
        Dim MEx As MELRADEXException = TryCast(Ex, MELRADEXException)
        If MEx IsNot Nothing AndAlso Len(Message) = 0 Then
            If Severity <> EventSeverity.None Then MEx.EventSeverity = Severity
            If Category <> EventCategory.None Then MEx.EventCategory = Category
            Severity = MEx.EventSeverity
        Else
            MEx = New MELRADEXException(cMELRADEX, Ex, Number, Message & If(Ex Is Nothing, "", MELRADEXException.MELRADEX_ExceptionMessage(Ex)), Severity, Category, "")
        End If
        ActnPath.ResultEx = MEx
        If Severity >= EventSeverity.Error AndAlso
           (ActnPath.ActionResult = ActionPath.ActionResults.Busy OrElse ActnPath.ActionResult = ActionPath.ActionResults.Unknown) Then
            ActnPath.ActionResult = ActionPath.ActionResults.ActionFailed
        End If
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Path event on {FullPath(ActnPath)}: {MEx.Message}", True, True)
    End Sub

    ''' <summary>Fails the copy to a path: its event (Message, with the cause Ex) and the result CopyFailed.</summary>
    Private Sub InvalidateFileCopy(ByVal ActnPath As ActionPath, ByVal Message As String, Optional ByVal Ex As Exception = Nothing)
        If ActnPath Is Nothing Then Return
        CreatePathEvent(ActnPath, EventSeverity.Error, EventCategory.RequestCopy, Message, Ex)
        ActnPath.ActionResult = ActionPath.ActionResults.CopyFailed
    End Sub

    ''' <summary>Hands a request from another task of the copy to this task's queue.</summary>
    Friend Sub EnqueInterTaskRequest(ByVal Request As FileTaskRequest)
        SyncLock m_InterTaskRequestsQueue
            m_InterTaskRequestsQueue.Enqueue(Request)
            m_InterTaskRequestQueueAvailable.Set()
        End SyncLock
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue AndAlso disposing Then
            CancelAction = True
            If m_ProgressTimer IsNot Nothing Then m_ProgressTimer.Dispose()
            m_InterTaskRequestQueueAvailable.Set()
            m_DeltaBufferAvailable.Set()
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
