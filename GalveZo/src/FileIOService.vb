Imports System.ServiceModel.Description
Imports System.ServiceModel
Imports System.Threading
Imports DorleTra.MELRADEXCommon
Imports DorleTra.MELRADEXCommon.MELRADEXProgramIds
Imports ZendaTec.FileIOShared
Imports ZendaTec
Imports System.Reflection
Imports MELRADEXLicenseLib4
Imports MELRADEXLicenseLib4.LicenseStructures
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports ValriRiaLib.MELRADEXComService
Imports DorleTra
Imports AltaNix
Imports System.Security.Principal
Imports FenraLia
Imports MELRADEXBrowseLib
Imports FenraLia.MELRADEXSql
Imports MELRADEXEnumLib.MELRADEXEnum
Imports ZendaTec.IBShared
Imports MELRADEXComServiceSetLib
Imports System.Data.SqlClient
Imports System.Text
Imports ZendaTec.SQLShared
Imports ZendaTec.BrowseClassShared
Imports MELRADEXEnumLib.MELRADEXEnumFileIO
Imports MELRADEXVssLibInterface.MELRADEXVss
Imports System.Collections.ObjectModel
Imports ZendaTec.MELRADEXFileIOResult
Imports System.Runtime.InteropServices
Imports MELRADEXThrottleLib

Partial Public Class FileIOService : Inherits AltaNix.MELRADEXServiceBase
  Implements IFileIOService, IUdpFileIOService, IDisposable
  Private Shared _cVSSFunctions As MELRADEXVss                ' Shared class that handles shadowing
  Private m_JobStates As Dictionary(Of Guid, JobStateItem)
  Private m_DelayedCopyProgress As Dictionary(Of String, List(Of FileActionStatus))
  Private m_BrowseItems As Dictionary(Of Guid, BrowseItem)
  Private m_BrowseLock As Object
  Private m_ReceivedRequestQueue As DorleTra.PriorityQueue(Of FileTaskRequest)
  Private m_ReceviedRequestAvailable As ManualResetEvent
  Private m_DelayedFileCopies As Queue(Of FileTaskRequest)
  Private m_FileTaskPool As Dictionary(Of Guid, FileTask)
  Private m_RequestsAvailableForReturn As ManualResetEvent
  Private m_ReceivedRequestThread As Thread
  Private m_ReturnRequestThread As Thread
  Private m_ServiceLogTaskId As String
  Private disposedValue As Boolean
  Public Shared FileCopyProgressLock As Object

#Region "IDisposable Support"
  ''' <summary>
  ''' Stop the service host, wait for the file tasks to terminate and release the shadowing class.
  ''' </summary>
  ''' <param name="disposing">True when called from Dispose.</param>
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    Dim RoutineId As Integer
    If Not disposedValue Then
      ' When the common library is not initialized nothing is stopped, but the instance is still
      ' marked disposed below.
      If disposing AndAlso MELRADEXMsgManager4.IsMELRADEXCommonInitialized Then
        Try
          cMELRADEX.LogTaskId = m_ServiceLogTaskId
          RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".Dispose", -2)
          ' Set first so file tasks and worker threads that check the flag begin to stop.
          cMELRADEX.MELRADEX_TerminateProgram = True
          ' Aborting the host first stops new requests from arriving while the tasks are wound
          ' down.
          If MyBase.ServiceHost IsNot Nothing AndAlso MyBase.ServiceHost.State = CommunicationState.Opened Then
            cMELRADEX.cMELRADEXLog.InsertMsg("Executing ServiceHost.Abort", True, True)
            MyBase.ServiceHost.Abort()
          End If
          ThreadPoolItem.TerminateAllThreads()

          '== Give the file tasks time to terminate
          Dim WaitUntil As DateTime = DateTime.UtcNow.AddSeconds(30)
          cMELRADEX.cMELRADEXLog.InsertMsg("Waiting for file tasks to terminate.", True, True)
          ' Polls every 500 ms for up to 30 seconds; the sleep is outside the lock so tasks can
          ' remove themselves from the pool.
          Do While DateTime.Compare(DateTime.UtcNow, WaitUntil) < 0
            SyncLock FileCopyProgressLock
              If m_FileTaskPool.Count = 0 Then Exit Do
            End SyncLock
            cMELRADEX.MELRADEX_Sleep(500, False)
          Loop

          '== Log any file tasks that did not terminate
          SyncLock FileCopyProgressLock
            ' Anything still in the pool after the wait is logged with its job and current
            ' request, then left running.
            For Each FileTask In m_FileTaskPool.Values
              Dim sBuilder As New System.Text.StringBuilder(4096)
              sBuilder.AppendFormat("Abandoned FileTask TaskId={0}, JobDisplayId={1}, JobId={2}", FileTask.TaskId, FileTask.JobState.JobDisplayId, FileTask.JobState.JobId)
              If FileTask.CurrentFileTaskRequest IsNot Nothing Then
                sBuilder.Append(Environment.NewLine)
                sBuilder.Append(FileTask.CurrentFileTaskRequest.ToString)
              End If
              cMELRADEX.cMELRADEXLog.InsertMsg(sBuilder.ToString, True, True)
            Next
          End SyncLock

          If m_ReturnRequestThread IsNot Nothing Then
            ' Each thread is woken so it can see the terminate flag, and each join is capped at
            ' 5 seconds.
            m_RequestsAvailableForReturn.Set()
            m_ReturnRequestThread.Join(5000)
            m_ReturnRequestThread = Nothing
          End If
          If m_ReceivedRequestThread IsNot Nothing Then
            m_ReceviedRequestAvailable.Set()
            m_ReceivedRequestThread.Join(5000)
            m_ReceivedRequestThread = Nothing
          End If
          ' This field is shared, so disposing it here releases it for every instance of the
          ' service.
          If _cVSSFunctions IsNot Nothing Then
            _cVSSFunctions.Dispose()
            _cVSSFunctions = Nothing
          End If

        Catch ex As System.Exception    ' Assert Errors
          MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)          ' Display any assert errors.
        Finally
          cMELRADEX.MELRADEX_RoutinePop(RoutineId)  ' Pop off the routine.
          cMELRADEX.LogTaskIdClose()
        End Try
      End If
    End If
    disposedValue = True
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

#Region "General Methods"
  ''' <summary>
  ''' Return the files that have been or are being copied.
  ''' </summary>
  ''' <remarks>
  ''' When any copy type (copy, move, mirror) requests come in they are placed in m_ReceivedRequestQueue.  When
  ''' they are handed off to the FileTasks the items are transferred to m_FileTaskPool.  requests waiting for
  ''' a task are saved in m_DelayedFileCopies (in this regard these items are copy, not moves or mirrors).  Note
  ''' that when sorting files and data streaming files, the histories are in a copy request so the copy result
  ''' is transferred to the move request.
  '''
  ''' Note that this is a function and not an operation.
  ''' </remarks>
  Public Overloads Function GetCopyProgress(ByVal CopyProgressRequest As CopyProgressRequest) As FileActionStatus() Implements IFileIOService.GetCopyProgress
    ' Starts as an empty array so a null request or an exception before paging returns no items
    ' rather than Nothing.
    Dim StatusData As FileActionStatus() = New FileActionStatus() {}
    If CopyProgressRequest IsNot Nothing Then
      Dim RoutineId As Integer
      Try
        ' The log task id is set before the routine push so the entry is logged under the job's
        ' display id, and only when the job is known here.
        If CopyProgressRequest.JobId <> Guid.Empty Then             ' Is it a request to retrieve progress started from this FileIO?
          Dim JobState As JobStateItem = Nothing
          SyncLock m_JobStates
            If m_JobStates.TryGetValue(CopyProgressRequest.JobId, JobState) Then
              JobState.LastJobReference = DateTime.UtcNow
              cMELRADEX.LogTaskId = JobState.JobDisplayId
            End If
          End SyncLock
        Else
          If cMELRADEX.MELRADEXProgramId = MELRADEXProgramIds.MELRADEXFileIOFederator OrElse cMELRADEX.MELRADEXProgramId = MELRADEXFileIOAuditor Then
            cMELRADEX.LogTaskId = m_ServiceLogTaskId                  ' Associate any audit trace information to this module.
          End If
        End If

        RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetCopyProgress", -2) 'Log entry and set current routine for call stack tracing
        Dim sServerName As String = ""
        Dim sSessionId As String = ""
        Dim sLogMsg As String
        Dim sourceId As Guid
        Dim ComServiceItem As ComServiceItem = ExtractHeaderValues(sourceId, sSessionId, sServerName)

        If cMELRADEX.cMELRADEXLog.LogIsActive Then           ' Formatting the data takes time, don't if log is not active
          sLogMsg = String.Concat(String.Format("SourceMachine={0}, SourceId={1}, SessionId={2}", sServerName, sourceId, sSessionId), Environment.NewLine, CopyProgressRequest.ToString)
          cMELRADEX.cMELRADEXLog.InsertMsg(sLogMsg, True, True)
        End If
        ComServiceItem.SaveOperationContext(OperationContext.Current, sourceId, 0)

        '== Check to see if we have any delayed returns for this request
        Dim DelayedCopyProgress As List(Of FileActionStatus) = Nothing
        ' Remainders are kept per job and per caller, so two clients polling the same job each
        ' page through their own snapshot.
        Dim key As String = String.Concat(CopyProgressRequest.JobId.ToString, "|", sourceId.ToString)
        ' The remainder is taken out before use, so a concurrent poll with the same key builds a
        ' fresh list instead of returning the same page twice.
        SyncLock m_DelayedCopyProgress
          If m_DelayedCopyProgress.TryGetValue(key, DelayedCopyProgress) Then
            m_DelayedCopyProgress.Remove(key)
          End If
        End SyncLock
        ' A fresh snapshot is built only when no earlier remainder is waiting; pending pages are
        ' always drained before new progress is collected.
        If DelayedCopyProgress Is Nothing Then
          DelayedCopyProgress = New List(Of FileActionStatus)    ' Create a new list we'll add to the delayed collection

          '== No delayed items, build the list of file tasks
          SyncLock FileCopyProgressLock                       ' lock m_FileTaskPool
            For Each FileTask In m_FileTaskPool.Values
              If FileTask.CurrentFileTaskRequest IsNot Nothing Then
                If FileTask.CurrentFileTaskRequest.IsCopyAction OrElse FileTask.CurrentFileTaskRequest.FileAction = FileTaskRequest.ActionRequests.ListFile Then
                  ' An empty JobId matches every task, then the check below narrows it to jobs
                  ' held in m_JobStates.
                  If FileTask.CurrentFileTaskRequest.JobId = CopyProgressRequest.JobId OrElse CopyProgressRequest.JobId = Guid.Empty Then
                    If FileTask.FileCopyStatus IsNot Nothing Then
                      If CopyProgressRequest.JobId = Guid.Empty Then    ' Current Copy has been requested?
                        '== Yes, this call originated from a user interface
                        '   Filter jobs to only those recently started from this FileIOService
                        Dim JobStateItem As JobStateItem = Nothing
                        ' Lock order is FileCopyProgressLock, then m_JobStates; taking them in
                        ' the other order elsewhere can deadlock.
                        SyncLock m_JobStates
                          If Not m_JobStates.TryGetValue(FileTask.CurrentFileTaskRequest.JobId, JobStateItem) Then
                            Continue For
                          End If
                        End SyncLock
                      End If
                      ' Cloned so the running task's later updates don't change the status
                      ' already queued for return.
                      Dim CopyStatus As FileActionStatus = FileTask.FileCopyStatus.Clone
                      CopyStatus.RequestId = FileTask.CurrentFileTaskRequest.RequestId

                      '== Sum the bytes transferred and set it in the class instance
                      Dim TaskStats As TransmissionStatistics = MELRADEXThrottle.cMELRADEXThrottle.StatisticsForTask(FileTask.TaskId, FileTask.JobState.JobId, cMELRADEX)
                      CopyStatus.BytesTransmitted = TaskStats.ReadEncodedBytes + TaskStats.WriteEncodedBytes
                      DelayedCopyProgress.Add(CopyStatus) ' Add the current copy status to the delayed return
                    End If
                  End If
                End If
              End If
            Next
          End SyncLock

          ' Now we need to add the delayed file copies to the delayed list.
          ' We are indicating a zero file length, zero bytes completed, and zero bytes transmitted
          ' for this case.
          SyncLock m_ReceivedRequestQueue                               ' Lock the queue so it can't change
            For Each FileTaskRequest In m_DelayedFileCopies ' Get all copy requests in queue
              Dim DelayedCopy As New ZendaTec.FileActionStatus
              With DelayedCopy
                .BytesCopied = 0L                           ' bytes copies, not started
                ' -2 tells the client the copy is queued and has not started.
                .BytesTransmitted = -2L                     ' Bytes Transmitted, waiting for start
                Dim DestinationRoots As New List(Of String)
                For Each ActionPath In FileTaskRequest.ActionPaths.Where(Function(ap) ap IsNot Nothing)
                  If Not ActionPath.IsSourcePath AndAlso ActionPath.ActionResult = ZendaTec.ActionPath.ActionResults.Success Then
                    DestinationRoots.Add(String.Format("[{0}]{1}", ActionPath.ComServerName, ActionPath.RootPath))
                  End If
                Next
                .DestRoots = DestinationRoots.ToArray
                .FileAction = FileTaskRequest.FileAction
                .FileName = FileTaskRequest.PrimaryFileName
                .FileSize = 0L
                .Flags = 0
                .LastActionActivityCheck = DateTime.UtcNow
                .RequestId = FileTaskRequest.RequestId
                .SourceRoot = ""
                .StartTime = .LastActionActivityCheck
                .SubFolder = FileTaskRequest.Subfolder

                ' A negative index means the request has no source path, so SourceRoot stays
                ' empty and FileSize stays 0.
                If FileTaskRequest.SourcePathIdx >= 0 Then
                  Dim Source As ActionPath = FileTaskRequest.ActionPaths(FileTaskRequest.SourcePathIdx)
                  DelayedCopy.SourceRoot = String.Format("[{0}]{1}", Source.ComServerName, Source.RootPath)
                  DelayedCopy.FileSize = Source.SuperOpenParams.CurFileSize
                End If
              End With
              DelayedCopyProgress.Add(DelayedCopy)
            Next
          End SyncLock
        End If

        ' Now check to see if the amount of content exceeds allowable message size
        Dim MaxMessage As Integer = Me.MaxMessageSize \ 2 - 256     ' Set max size of return message
        Dim ActionStatusIdx As Integer
        ' The item that takes the budget to zero or below is not sent; if every item fits, the
        ' loop leaves ActionStatusIdx equal to Count.
        For ActionStatusIdx = 0 To DelayedCopyProgress.Count - 1
          MaxMessage -= DelayedCopyProgress(ActionStatusIdx).ClassSize
          If MaxMessage <= 0 Then Exit For
        Next
        If ActionStatusIdx >= DelayedCopyProgress.Count Then
          StatusData = DelayedCopyProgress.ToArray
          DelayedCopyProgress.Clear()

        Else
          ' Item 0 is the first one returned, so the flag tells the client to poll again for the
          ' rest.
          DelayedCopyProgress(0).Flags = DelayedCopyProgress(0).Flags Or FileActionStatus.FileActionFlags.HasMoreStatusItems
          ' ToArray runs the query before RemoveRange shifts the list.
          StatusData = (From pOrder In DelayedCopyProgress Take ActionStatusIdx).ToArray
          DelayedCopyProgress.RemoveRange(0, ActionStatusIdx)
          ' The unsent items are stored under the same key and returned on the caller's next
          ' poll.
          SyncLock m_DelayedCopyProgress
            Dim PendingProgress As List(Of FileActionStatus) = Nothing
            If m_DelayedCopyProgress.TryGetValue(key, PendingProgress) Then
              PendingProgress.AddRange(DelayedCopyProgress)
            Else
              m_DelayedCopyProgress.Add(key, DelayedCopyProgress)
            End If
          End SyncLock
        End If

        ' Bit 128 of the detail level turns on a dump of every returned item.
        If StatusData IsNot Nothing AndAlso StatusData.Count > 0 AndAlso cMELRADEX.cMELRADEXLog.LogIsActive AndAlso (cMELRADEX.cMELRADEXLog.DetailLevel And 128) <> 0 Then
          Dim sBuilder As New System.Text.StringBuilder(4096)
          For Each CopyStatus In StatusData
            sBuilder.AppendLine(CopyStatus.ToString)
          Next
          cMELRADEX.cMELRADEXLog.InsertMsg(sBuilder.ToString, True, True)
        End If
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
          cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("GetCopyProgress JobId={0}, ItemsReturned={1:n0}, Remaining Items={2:n0}, SessionId={3}", CopyProgressRequest.JobId.ToString, StatusData.Length, DelayedCopyProgress.Count, sSessionId), True, True)
        End If

      Catch ex As System.Exception    ' Assert Errors
        MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)          ' Display any assert errors.
      Finally
        cMELRADEX.MELRADEX_RoutinePop(RoutineId)  ' Pop off the routine.
      End Try
    End If
    Return StatusData
  End Function
#End Region

#Region "Browse"
  ''' <summary>
  ''' Get the first level of objects for a path.
  ''' </summary>
  ''' <param name="BrowseRequest">Request path.</param>
  ''' <returns>When the function returns, the request has been processed successfully.</returns>
  ''' <remarks>Returning controls back to the remote procedure requires initiating a client request to the server.
  ''' This requires additional work and thread resources. To avoid tieing up the listening service
  ''' this request is passed via a function that executes the request then returns, the server processes the
  ''' request and sends the reply via a one-way routine. See GetBrowseRequest()</remarks>
  Public Function BrowseWithReply(ByVal BrowseRequest As BrowseRequest) As FileTaskRequestReply Implements IFileIOService.BrowseWithReply
    ' The browse result is delivered through ReturnBrowseRequest; this call always returns
    ' Nothing.
    Dim RequestReply As FileTaskRequestReply = Nothing
    Browse(BrowseRequest, False)
    Return RequestReply
  End Function
  ''' <summary>
  ''' Get the first level of objects for a path.
  ''' </summary>
  ''' <param name="Request">Request.</param>
  ''' <remarks>Once the request is received the reply is initiated on a asynchronous thread pool thread.</remarks>
  Public Sub Browse(Request As BrowseRequest) Implements IUdpFileIOService.Browse
    Browse(Request, True)                    ' Otherwise, must be a one-way request
  End Sub

  ''' <summary>
  ''' Get the first level of objects for a path.
  ''' </summary>
  ''' <param name="BrowseRequest">Request path.</param>
  ''' <param name="IsOneWay">True = reply to message endpoint defined on request object.</param>
  Private Sub Browse(ByVal BrowseRequest As BrowseRequest, ByVal IsOneWay As Boolean)
    Dim Routine As Integer
    Dim BrowseItem As BrowseItem = Nothing
    Dim RequestorIdContext As WindowsImpersonationContext = Nothing
    '== Assert Errors
    Try
      cMELRADEX.LogTaskId = m_ServiceLogTaskId
      Routine = cMELRADEX.MELRADEX_RoutinePush(String.Concat(ModuleName, ".Browse"), -2)
      Dim SessionId As String = ""
      Dim ComServiceItem As ComServiceItem = ExtractHeaderValues(BrowseRequest.SourceId, SessionId, BrowseRequest.SourceMachine)
      If cMELRADEX.cMELRADEXLog.LogIsActive Then
        cMELRADEX.cMELRADEXLog.InsertMsg(String.Concat(String.Format("SourceMachine={0}, SourceId={1}, SessionId={2}", BrowseRequest.SourceMachine, BrowseRequest.SourceId, SessionId), Environment.NewLine, BrowseRequest.ToString), True, True)
      End If
      If Not IsOneWay Then
        ComServiceItem.SaveOperationContext(OperationContext.Current, BrowseRequest.SourceId, 0)
      End If


      '== Note that at times we want the program to use our alternate credentials when accessing a file.
      '   while the browse user interface runs as the privileged user.
      Dim RequestorId As WindowsIdentity = Nothing
      ' Failing to read the caller identity is not fatal; the browse then proceeds with
      ' RequestorId set to Nothing.
      Try
        If ServiceSecurityContext.Current IsNot Nothing Then      ' A Nothing identity indictes the location of calling software is the same machine
          RequestorId = ServiceSecurityContext.Current.WindowsIdentity
          ' Anonymous callers are not impersonated here, but their identity is still passed to
          ' the browse class below.
          If RequestorId IsNot Nothing AndAlso Not RequestorId.IsAnonymous Then
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("RequesterId={0}, IsAnonymous={1}", RequestorId.Name, RequestorId.IsAnonymous), True, True)
            RequestorIdContext = RequestorId.Impersonate
          End If
        End If
      Catch ex As System.Exception
        RequestorId = Nothing
      End Try

      '== Check for an existing browse request.
      If BrowseRequest.BrowseClassId = Guid.Empty Then
        '== No, there is no existing browse class, create one and initiate a browse.
        BrowseItem = New BrowseItem With {.Requester = BrowseRequest}            ' Create a new Browse Class item
        ' FileStarted selects the file browser; every other request type is handled as a SQL
        ' browse.
        If BrowseRequest.RequestType = ZendaTec.BrowseRequest.RequestTypes.FileStarted Then         ' Is this a file request?
          BrowseItem.BrowseCls = New MELRADEXBrowseLib.Browse(cMELRADEX, AddressOf Me.ReturnBrowseRequest)       ' Instantiate File Browser
          ' The new class id is written back into the request so the client can send it later to
          ' continue this browse.
          BrowseRequest.BrowseClassId = BrowseItem.BrowseCls.BrowseId
        Else                                                              ' No, must be a SQL request (database or transaction logs)
          BrowseItem.SQLCls = New MELRADEXSql(cMELRADEX, AddressOf Me.ReturnBrowseRequest)        ' Instantiate a Sql structure
          BrowseRequest.BrowseClassId = BrowseItem.SQLCls.MelradexSqlId
        End If
        SyncLock m_BrowseLock
          m_BrowseItems.Add(BrowseRequest.BrowseClassId, BrowseItem)
        End SyncLock

      Else
        '== Yes, retrieve the existing browse structure.
        SyncLock m_BrowseLock
          m_BrowseItems.TryGetValue(BrowseRequest.BrowseClassId, BrowseItem)
        End SyncLock
        ' An unknown id, including one removed when its browse completed, is reported back as a
        ' warning instead of starting a new browse.
        If BrowseItem Is Nothing Then
          BrowseRequest.ExceptionData = New DorleTra.MELRADEXExceptionData(0, "Desired browse class no longer exists.", DorleTra.MELRADEXCommon.EventSeverity.Warning, DorleTra.MELRADEXCommon.EventCategory.FileSystem)
          ReturnBrowseRequest(BrowseRequest)
          Return
        End If
      End If

      '== Save the callers identity information so the browse can take place using caller credentials
      If BrowseItem.BrowseCls IsNot Nothing Then           ' Check if the browse class instance has been created.
        ' LongRunning gives the browse its own thread, so a slow share or server does not hold a
        ' pool thread.
        Task.Factory.StartNew(Sub()
                                BrowseItem.BrowseCls.SavePrivilegedCallMembers(RequestorId)
                                If BrowseRequest.BrowseComputerName Is Nothing Then
                                  BrowseItem.BrowseCls.Browse(BrowseRequest.Path, BrowseRequest.BrowseClassId)
                                Else
                                  BrowseItem.BrowseCls.Browse(BrowseRequest.BrowseComputerName, BrowseRequest.BrowseShared, BrowseRequest.BrowseDomainName, BrowseRequest.BrowseUserName, BrowseRequest.BrowsePassword, BrowseRequest.BrowseDecryptionKeyId, BrowseRequest.Path, BrowseRequest.BrowseClassId)
                                End If
                              End Sub, TaskCreationOptions.LongRunning)
      Else
        Task.Factory.StartNew(Sub()
                                BrowseItem.SQLCls.SavePrivilegedCallMembers(RequestorId)
                                BrowseItem.SQLCls.Browse(BrowseRequest.Path, BrowseRequest.BrowseClassId)
                              End Sub, TaskCreationOptions.LongRunning)
      End If


    Catch ex As System.Exception
      MELRADEX_AssertErrAttach(ex, "", "")
      ' The error is sent back through the normal reply path so the client is not left waiting
      ' for a browse result.
      BrowseRequest.ExceptionData = New DorleTra.MELRADEXExceptionData(ex)
      ReturnBrowseRequest(BrowseRequest)
    Finally
      If RequestorIdContext IsNot Nothing Then
        RequestorIdContext.Undo()
      End If
      cMELRADEX.MELRADEX_RoutinePop(Routine)
    End Try
  End Sub
  ''' <summary>
  ''' Returns a browse request to the calling program.
  ''' </summary>
  ''' <remarks>
  ''' A browse request may be generated in response to either a user interface request, or a request type.
  ''' In the user interface or Command Line Interface (CLI) case, the reply is returned to the instance
  ''' of the User Interface on the calling system via its computer name. In the request type case, the computer name
  ''' may be the computer name defined in the BrowseRequest variable, or the request may have been received
  ''' from another FileIO source, in this case the computer name of link to that program will be used.  See
  ''' how Browse Request is handled in the RecivedRegistrationRequest in the ComLinkActivity module.
  ''' </remarks>
  Private Sub ReturnBrowseRequest(ByVal BrowseRequest As ZendaTec.BrowseRequest)
    Dim RoutineId As Integer
    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ReturnBrowseRequest", -2)
      ' A browse class answers with a request of its own: it goes back to the caller that started the browse.
      Dim StartedBy As BrowseItem = Nothing
      SyncLock m_BrowseLock
        m_BrowseItems.TryGetValue(BrowseRequest.BrowseClassId, StartedBy)
      End SyncLock
      If StartedBy IsNot Nothing AndAlso StartedBy.Requester IsNot Nothing AndAlso Len(BrowseRequest.SourceMachine) = 0 Then
        BrowseRequest.SourceMachine = StartedBy.Requester.SourceMachine
        BrowseRequest.SourceId = StartedBy.Requester.SourceId
      End If
      ' A completed file, record or instance browse frees its class id; later requests with that
      ' id get the "no longer exists" warning.
      If BrowseRequest.RequestType = ZendaTec.BrowseRequest.RequestTypes.FileCompleted OrElse
         BrowseRequest.RequestType = ZendaTec.BrowseRequest.RequestTypes.RecordsCompleted OrElse
         BrowseRequest.RequestType = ZendaTec.BrowseRequest.RequestTypes.InstancesCompleted Then
        SyncLock m_BrowseLock
          m_BrowseItems.Remove(BrowseRequest.BrowseClassId)
        End SyncLock
      End If
      Dim ComServiceItem As ComServiceItem = m_ServiceSet.FindServiceByComputerName(BrowseRequest.SourceMachine)
      ' Without a service entry for the source machine the reply is dropped and only logged.
      If ComServiceItem Is Nothing Then
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
          cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Failed to find browse reply SourceMachine={0}", BrowseRequest.SourceMachine), True, True)
        End If
        Return
      End If
      ComServiceItem.FileIOBrowseResponse(BrowseRequest)       ' Note that only the FileBrowseProgress uses the results of this call

    Catch ex As System.Exception
      MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)      ' Display any assert errors.
    Finally
      cMELRADEX.MELRADEX_RoutinePop(RoutineId) ' Pop off the routine.
    End Try
  End Sub
#End Region

End Class
