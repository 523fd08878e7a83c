' Deletes aged session entries from the temp folder under each action path's root and releases UDP
' copy buffers once the other side acknowledges them. Each action path that still shows Success is
' scanned in batches through one FileIOItem, which is disposed at the end. Entries older than
' eight days are deleted. Newer entries only lower the path's FileRecoveryLastWriteTime. Small
' nested classes hold pause/resume and delta-copy state and a per-service ping key, and the
' delegates give signatures for asynchronous file operations.
Imports MELRADEXComServiceSetLib.ComServiceSet
Imports ZendaTec.ShareRoutines
Imports ZendaTec.FileIO
Imports ZendaTec.SharedUtility
Imports ZendaTec.FileErrorClass
Imports System.ComponentModel
Imports System.ServiceModel
Imports ZendaTec.JobSharedData
Imports MELRADEXComServiceSetLib
Imports System.Text
Imports ZendaTec.ActionPath
Imports ZendaTec.FileActionStatus
Imports System.IO
Imports MELRADEXLicenseLib4.MELRADEXCrypto
Imports ZendaTec.CopyStats
Imports MELRADEXBrowseLib
Imports System.Management.Automation.Runspaces
Imports ZendaTec.FileTaskRequest
Imports ZendaTec.PowerShellParameters
Imports ZendaTec
Imports DorleTra

Partial Class FileTask
  Implements IDisposable

#Region " Class Fields "

  'Store Udp blocks until ack is received. Can be resent upon request of destination side.


#End Region

#Region " Class Routines "

  ''' <summary>
  ''' Frees every stored UDP block whose sequence number is at or below ToSeqNumber, returning its
  ''' buffer to BufferManager before dropping the entry.
  ''' </summary>
  Private Sub ReleaseUdpBuffers(ToSeqNumber As Int32)

    Try
      If cMELRADEX.cMELRADEXLog.LogIsActive Then
        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Releasing Udp blocks through sequence={0}", ToSeqNumber), True, True)
      End If
      ' The lock keeps other threads from adding or resending blocks while entries are released.
      SyncLock m_UdpCopyBlocks
        ' The keys are copied into a list first, because removing entries while enumerating the
        ' live key collection would break the enumeration.
        Dim lst = (From btch In m_UdpCopyBlocks.Keys Where btch <= ToSeqNumber).ToList
        For Each sndBlock In lst
          Dim fb = m_UdpCopyBlocks(sndBlock)
          BufferManager.ReleaseBuffer(fb.Buffer)
          m_UdpCopyBlocks.Remove(sndBlock)
        Next
      End SyncLock
    Catch ex As Exception
      Throw
    End Try

  End Sub

  ''' <summary>
  ''' Routine will enumerate temp delete folder, delete files or folders older than 8 days.
  ''' </summary>
  Private Sub ProcessDeleteTempFiles()
    ' RoutineId pairs the push below with the pop in Finally, so the routine is popped even when
    ' an exception is raised.
    Dim RoutineId As Int32
    Dim FileIO As FileIOItem = Nothing

    Try
      RoutineId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".ProcessDeleteTempFiles", -2)
      Dim FindData As New MELRADEXFindData With {.FileIOGuid = Guid.NewGuid, .FilesToReturn = 1000}

      ' A fresh guid is used for the lookup, and a new FileIOItem is created when none is
      ' registered for it.
      FileIO = FileIOItem.GetFileIOClass(FindData.FileIOGuid, ThreadPoolClass)
      If FileIO Is Nothing Then
        FileIO = FileIOItem.CreateFileIOItem(JobState, m_TaskId, DataBlockSize, ThreadPoolClass)
      End If
      FileIO.TraceLogId = m_TaskRequest.JobDisplayId
      ' Cutoff for deletion: for example, run now, an entry created nine days ago is older than
      ' GoBackDate and is deleted, while one created three days ago is kept.
      Dim GoBackDate = DateTime.UtcNow.AddDays(-8)

      For x = 0 To m_TaskRequest.ActionPaths.Length - 1
        m_CurActionPath = m_TaskRequest.ActionPaths(x)
        If m_CurActionPath IsNot Nothing Then
          With m_CurActionPath
            ' Only paths that have not already failed are cleaned, and a failure found here marks
            ' the path Failed for later steps.
            If Not .ActionResult = ActionPath.ActionResults.Success Then Continue For

            If .StorageType = 2 Then
              Continue For
            End If

            Dim Path As New MELRADEXPathInfo(.RootPath & FileIOService.SureSyncTempFolder, False)
            'Initialize action path file recovery value, to far in future
            .FileRecoveryLastWriteTime = DateTime.UtcNow.AddDays(8)

            FindData.ServerName = .ServerName
            FileIO.PathServerName = FindData.ServerName
            FindData.FtpProperties = .FtpProperties
            FindData.IsFTPPath = .IsFTP
            FindData.PathPassword = .PathPassword
            FindData.PathUserName = .PathUserId
            FindData.RequestType = MELRADEXFindData.MELRADEXFindData_Requests.GetAllFiles
            ' The trailing wildcard asks for every entry in the temp folder, and GetAllFiles
            ' returns both files and folders.
            FindData.SearchPath = New MELRADEXPathInfo(.RootPath & FileIOService.SureSyncTempFolder & "\*", False)
            FindData.StorageType = .StorageType
            Dim FileList As Queue(Of MELRADEXFindDataMember)

            If FileIO.FolderExists(Path) Then
              FileList = New Queue(Of MELRADEXFindDataMember)
              ' Byte budget for one batch of results: the data block size less serialization
              ' overhead and the fixed size of FindData, so a batch fits in one block.
              Dim DataSize As Int32 = DataBlockSize - ZendaTec.FileTaskRequest.SerializedOverheadSize - FindData.ClassSizeWithoutDataMembers
              Dim FileIOError As Boolean = False
              ' When the first search fails, any handle it may have opened is closed and the path
              ' is left as is.
              If Not FileIO.FindFirstFile(FindData, FileList, DataSize, FileIOError) Then
                'Try to close here
                If Not FileIO.FindClose(FindData) Then
                  'nothing to do just close out the folder if any open
                End If
              Else
                Do While True
                  ' The queue is empty only after FindNextFile returns nothing more, so this check
                  ' ends the scan and closes the search.
                  If FileIOError OrElse FileList.Count = 0 Then
                    ProcessFindClose(FindData)
                    'Finished, 
                    Exit Do
                  End If

                  Dim fileMember As MELRADEXFindDataMember = FileList.Dequeue

                  'If file date is older than 8 days then delete the file (old session data)
                  If fileMember.Created > GoBackDate Then
                    ' Kept entries only move the recovery time earlier. Starting from now plus 8
                    ' days, entries created 5 and 2 days ago leave it at the 5-day-old time. If no
                    ' entry is kept, it stays in the future.
                    If fileMember.Created < m_CurActionPath.FileRecoveryLastWriteTime Then
                      .FileRecoveryLastWriteTime = fileMember.Created
                    End If
                    GoTo NextItem
                  End If


                  ' The same path form serves files and subfolders, since DeleteFile is given
                  ' whichever the entry is.
                  Dim delFolder As New MELRADEXPathInfo(Path.FullPath & "\" & fileMember.FileName, False)

                  ' A True result from DeleteFile sets the path's result to Failed.
                  If DeleteFile(m_CurActionPath, delFolder) Then
                    .ActionResult = ActionPath.ActionResults.Failed
                  End If

NextItem:
                  'Queue is empty get more
                  If FileList.Count = 0 Then
                    ' The budget is recomputed before each refill, in the same way as for the
                    ' first batch.
                    DataSize = DataBlockSize - ZendaTec.FileTaskRequest.SerializedOverheadSize - FindData.ClassSizeWithoutDataMembers

                    FileIO.FindNextFile(FindData, FileList, DataSize, FileIOError, True)
                  End If
                Loop
              End If
            End If


          End With
        End If
      Next

    Catch ex As Exception
      ' Errors are recorded on the task rather than raised, so Finally still disposes FileIO and
      ' clears m_CurActionPath.
      Me.CreateTaskException(ex)
    Finally
      If FileIO IsNot Nothing Then
        FileIO.Dispose()
        FileIO = Nothing
      End If
      m_CurActionPath = Nothing
      cMELRADEX.MELRADEX_RoutinePop(RoutineId)
    End Try

  End Sub


#End Region

#Region " Support Classes "

  Private Class PauseResumeState
    Property DestMachineName As String
    Property LastPauseResumeTime As Date
    Property LastRequestWasPause As Boolean
    Property ReplyRequestTime As Date
    Property LastBlockSequenceReplyReceived As Int32
    Property IsDeltaStateObject As Boolean
    Public Overrides Function ToString() As String
      Dim sb As New StringBuilder(2048)
      sb.AppendFormat("PauseResumeState DestMachineName={0}", DestMachineName)
      sb.AppendFormat(", LastBlockSequenceReplyReceived={0:n0}", LastBlockSequenceReplyReceived)
      sb.AppendFormat(", LastRequestWasPause={0}", LastRequestWasPause)
      sb.Append(Environment.NewLine)
      ' Times are shown in local time; the reply time carries milliseconds for ordering pause and
      ' resume replies.
      sb.AppendFormat("ReplyRequestTime={0:HH:mm:ss.fff}", ReplyRequestTime.ToLocalTime)
      sb.AppendFormat(", LastPauseResumeTime={0}", LastPauseResumeTime.ToLocalTime)
      sb.AppendFormat(", IsDeltaStateObject={0}", IsDeltaStateObject)

      Return sb.ToString
    End Function

  End Class

  Private Class LocalDeltaCopyState
    Property SourceFileIO As FileIOItem
    Property FileBuffer As FileBuffer
  End Class

Private Class CopyBlockServiceToPing
    Property SourceId As Guid
    Property ComService As ComServiceItem

    ReadOnly Property Key() As String
      Get
        ' Joins the upper-cased server name and source id with "|", so the same source on the same
        ' server yields one key regardless of name case.
        Return ComService.ComServerNameUpper & "|" & SourceId.ToString
      End Get
    End Property
  End Class


#End Region

#Region " Delegates "

  ''' <summary>
  ''' The ByRef arguments return the close outcome, whether to delete or drop the FileIOItem, and
  ''' the updated copy statistics to the caller.
  ''' </summary>
  Private Delegate Function AsyncCloseFile(FileIO As FileIOItem, ActnPath As ActionPath, ByRef [Delete] As Boolean, ByRef DropFileIO As Boolean, ByRef CloseSuccess As Boolean, ByRef CopyStats As CopyStats) As Boolean
  Private Delegate Function AsyncOpenDestination(ActnPath As ActionPath, SourceHandle As IntPtr, OriginFileTaskId As Guid) As Boolean
  Private Delegate Function FolderExistsAsync(FolderPath As MELRADEXPathInfo, ActnPath As ActionPath) As Boolean
  Private Delegate Sub ProcessDeltaCopyAsync(SourceFileIO As FileIOItem, HeaderBuffer As FileBuffer, DestinationOnSource As Boolean)

#End Region

End Class
