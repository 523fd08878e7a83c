' Opens every destination of a file copy and then positions those files at the resume point.
' Remote destinations are sent requests asynchronously, while the local destination is handled on
' the calling thread. OpenDestinations picks the shared m_BlocksBeforeAck window and stamps each
' request with a new id and hash flags matching m_HashProvider. It waits up to five minutes for
' remote replies and merges each path's result back into m_TaskRequest.ActionPaths and
' m_CopyRemoteDests. PrepareToCopy expects each ready local path to already have a FileIOItem
' registered under its FileIOGuid, and it seeks local and remote files to ResumeOffset. Both
' return True only when no path failed, timed out or raised an exception, and both release the
' collected wait handles in Finally.
Imports DorleTra
Imports MELRADEXComServiceSetLib
Imports AltaNix
Imports ZendaTec.MELRADEXFileIOCommon
Imports ZendaTec
Imports MELRADEXMsgManager4


Partial Friend Class FileTask
    Implements IDisposable

    'private fields
    Private m_BlocksBeforeAck As Integer 'number of data blocks before an ack is forced

    ''' <summary>
    ''' Send open file request to each destination and open the file at this end
    ''' </summary>
    ''' <returns>True if successful.  Else false.</returns>
    ''' <remarks></remarks>
    Private Function OpenDestinations(ByVal SourceHandle As IntPtr) As Boolean
        Dim IntReturn As Integer
        Dim DestRequests As New List(Of Threading.WaitHandle)
        Dim ListAsyncResults As New List(Of IAsyncResult)
        Dim AsyncDest As FileIOService.AsyncSendRequestToRemotes = Nothing
        Dim IsError As Boolean = False

        Try
            ' The value returned here is handed back to MELRADEX_RoutinePop in Finally, so push
            ' and pop stay paired even when an exception is caught.
            IntReturn = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".OpenDestinations", -2)
            ' The mutex is held for the whole method, including the wait for remote replies, so
            ' the destination collections are not changed while requests are outstanding; Finally
            ' releases it on every exit path.
            m_LockCopyDests.WaitOne()

            'estimate maximum number of data blocks to send before requiring an ack
            If m_CopyRemoteDests.Count = 0 Then
                ' With only the local file to write there is no remote round trip to overlap, so a
                ' small window is used.
                m_BlocksBeforeAck = 4
            Else
                ' VB evaluates * before \, so this is ((2 MiB \ DataBlockSize) * 40) \ 32 + 10.
                ' For 65536-byte blocks: 32 * 40 = 1280, 1280 \ 32 = 40, + 10 = 50. For 32768-byte
                ' blocks: 64 * 40 \ 32 + 10 = 90, which the next line caps at 64.
                m_BlocksBeforeAck = (2048 * 1024 \ DataBlockSize) * 40 \ 32 + 10
                If m_BlocksBeforeAck > 64 Then m_BlocksBeforeAck = 64
                ' The window drops to 10 when async is disallowed or any system-wide throttle is
                ' set, meaning a nonzero bytes-per-ms limit or a percent-of-net below 1.
                If m_BlocksBeforeAck > 10 AndAlso (Not JobState.AllowAsync OrElse FileIOService.cFileIOService.ServiceSet.SystemLimitBytesPerMS <> 0 OrElse FileIOService.cFileIOService.ServiceSet.SystemLimitPercentOfNet < 1) Then
                    m_BlocksBeforeAck = 10
                End If
            End If
            If (cMELRADEX.cMELRADEXLog.LogIsActive) Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("m_BlocksBeforeAck={0:n0}", m_BlocksBeforeAck), True, True)

            'send open file request to all outgoing destinations
            AsyncDest = AddressOf FileIOService.cFileIOService.SendRequestToRemotes
            For Each fr As FileTaskRequest In m_CopyRemoteDests.Values
                Dim frTemp As FileTaskRequest = fr
                Dim ssComServer As ComServiceItem
                Dim ar As IAsyncResult

                fr.FileAction = FileTaskRequest.ActionRequests.OpenFile
                PrepDestinationRequest(fr)
                frTemp.RequestId = Guid.NewGuid
                ' Both hash bits are cleared first, so a hash choice from an earlier use of the
                ' request does not linger. A provider other than MD5 or SHA1 leaves neither bit
                ' set.
                frTemp.Flags = (frTemp.Flags And (Not (FileTaskRequest.RequestFlags.UseHash_MD5 Or FileTaskRequest.RequestFlags.UseHash_SHA1)))
                If m_HashProvider = MELRADEXLicenseLib4.MELRADEXCrypto.Hash.Provider.MD5 Then
                    frTemp.Flags = frTemp.Flags Or FileTaskRequest.RequestFlags.UseHash_MD5
                ElseIf m_HashProvider = MELRADEXLicenseLib4.MELRADEXCrypto.Hash.Provider.SHA1 Then
                    frTemp.Flags = frTemp.Flags Or FileTaskRequest.RequestFlags.UseHash_SHA1
                End If
                ' The per-server throttle lookup runs only while the window is still above 10.
                ' Once any destination's server has a byte limit or a percent-of-net below 1, the
                ' single shared field stays at 10 for the remaining destinations.
                If m_BlocksBeforeAck > 10 Then
                    ssComServer = FileIOService.cFileIOService.ServiceSet.FindServiceByComputerName(frTemp.ComServerNameUpper)
                    If ssComServer IsNot Nothing Then
                        If ssComServer.LimitBytesPerMS <> 0 OrElse ssComServer.LimitPercentOfNet < 1 Then m_BlocksBeforeAck = 10
                    End If
                End If

                If (cMELRADEX.cMELRADEXLog.LogIsActive) Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Sending OpenFile request(s) to {0} for {1}", frTemp.ComServerName, m_TaskRequest.Subfolder & m_TaskRequest.PrimaryFileName), True, True)
                ' fr is passed as the request and also as the AsyncState, so the result loop can
                ' tell which destination each IAsyncResult belongs to. No completion callback is
                ' used; completion is observed only through the wait handle.
                ar = AsyncDest.BeginInvoke(fr, frTemp.ex, m_ParentSourceId, m_ParentSourceAgent, False, Nothing, fr)
                ListAsyncResults.Add(ar)
                DestRequests.Add(ar.AsyncWaitHandle)
            Next

            'open local destination file
            If m_CopyLocalDest IsNot Nothing Then
                m_CopyLocalDest.Flags = (m_CopyLocalDest.Flags And (Not (FileTaskRequest.RequestFlags.UseHash_MD5 Or FileTaskRequest.RequestFlags.UseHash_SHA1)))
                If m_HashProvider = MELRADEXLicenseLib4.MELRADEXCrypto.Hash.Provider.MD5 Then
                    m_CopyLocalDest.Flags = m_CopyLocalDest.Flags Or FileTaskRequest.RequestFlags.UseHash_MD5
                ElseIf m_HashProvider = MELRADEXLicenseLib4.MELRADEXCrypto.Hash.Provider.SHA1 Then
                    m_CopyLocalDest.Flags = m_CopyLocalDest.Flags Or FileTaskRequest.RequestFlags.UseHash_SHA1
                End If
                ' Only non-source paths in the Ready state are opened. A failed open sets IsError
                ' but the loop goes on with the remaining paths, and each processed path is cloned
                ' into m_TaskRequest at its IdxPath.
                For Each ap As ActionPath In From p In m_CopyLocalDest.ActionPaths Where p IsNot Nothing
                    If ap.IsSourcePath = False AndAlso ap.ActionResult = ActionPath.ActionResults.Ready Then
                        'open local file at this end
                        If Not OpenDestination(ap, SourceHandle, m_CopyLocalDest.OriginFileTaskId) Then IsError = True
                        m_TaskRequest.ActionPaths(ap.IdxPath) = ap.Clone
                    End If
                Next
            End If

            ' On cancellation, remote results are not awaited or merged. The result reflects only
            ' errors seen so far, and Finally still releases the mutex and handles.
            If CancelAction Then Exit Try

            If ListAsyncResults.Count = 0 Then Exit Try

            'wait for responses from remotes
            Dim trWait As TimeSpan = TimeSpan.FromMinutes(5)
            ' The return value of WaitAll is ignored; each result is checked afterward through
            ' IsCompleted, so a partial timeout affects only the requests that did not finish.
            Threading.WaitHandle.WaitAll(DestRequests.ToArray, trWait)
            For Each arr As IAsyncResult In ListAsyncResults
                Dim ftr As FileTaskRequest = CType(arr.AsyncState, FileTaskRequest)
                Dim ftrProc As FileTaskRequest

                'Check if remote failed to return status before timeout
                If Not arr.IsCompleted Then
                    For Each ap As ActionPath In From p In ftr.ActionPaths Where p IsNot Nothing
                        If ap.IsSourcePath = False AndAlso ap.ActionResult = ActionPath.ActionResults.Ready Then
                            cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, 53, False, MELRADEXCommon.EventSeverity.None, MELRADEXCommon.EventCategory.None, Nothing, "")
                            InvalidateFileCopy(ap, String.Format(MELRADEX_Msg(5814), trWait.TotalMinutes, ap.ComServerName, ftr.FileAction), Nothing)
                            ap.ActionResult = ActionPath.ActionResults.TimedOut
                            m_TaskRequest.ActionPaths(ap.IdxPath) = ap.Clone
                            IsError = True
                        End If
                    Next
                    Continue For
                End If

                'The remote service failed to complete the OpenFile request
                ftrProc = Nothing
                ' EndInvoke fills ftrProc and ftr.ex through the delegate's ByRef parameters. A
                ' False return means the send itself failed, and every ready destination path of
                ' the sent request is then failed with that exception.
                If Not AsyncDest.EndInvoke(ftrProc, ftr.ex, arr) Then
                    If (cMELRADEX.cMELRADEXLog.LogIsActive) Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SendToRemote failed.  Ex={0}", ftr.ex), True, True)
                    For Each ap As ActionPath In From p In ftr.ActionPaths Where p IsNot Nothing
                        If ap.ActionResult = ActionPath.ActionResults.Ready AndAlso ap.IsSourcePath = False Then
                            'command to remote failed so fail the file
                            IsError = True
                            ap.ActionResult = ActionPath.ActionResults.Failed
                            ap.ResultEx = ftr.ex
                            m_TaskRequest.ActionPaths(ap.IdxPath) = ap.Clone
                        End If
                    Next
                    Continue For
                End If

                'Process OpenFile results returned from remote file ActionPaths
                If ftrProc.ex IsNot Nothing Then
                    If (cMELRADEX.cMELRADEXLog.LogIsActive) Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Error returned in FileTaskRequest={0}", ftrProc.ex), True, True)
                    For Each ap As ActionPath In From p In ftrProc.ActionPaths Where p IsNot Nothing
                        ' Only paths that carry no exception of their own take the request-level one. A
                        ' SourceFileContainedChanges category keeps the path's current result
                        ' instead of failing it.
                        If ap.ActionResult = ActionPath.ActionResults.Ready AndAlso ap.ResultEx Is Nothing Then
                            ap.ResultEx = ftrProc.ex
                            If ftrProc.ex.EventCategory <> MELRADEXCommon.EventCategory.SourceFileContainedChanges Then ap.ActionResult = ActionPath.ActionResults.Failed
                        End If
                    Next
                End If
                ' Reconciles each non-source path that has a defined result, whatever the
                ' request-level outcome was.
                For Each ap As ActionPath In From p In ftrProc.ActionPaths Where p IsNot Nothing
                    If ap.IsSourcePath = False AndAlso ap.ActionResult <> ActionPath.ActionResults.Undefined Then
                        ' A path reported as usable but without a FileIOGuid has no remote handle
                        ' for later writes, so it is marked Invalid with a critical parameter
                        ' error.
                        If ap.FileIOGuid = Guid.Empty AndAlso ap.ActionResult <> ActionPath.ActionResults.Failed AndAlso ap.ResultEx Is Nothing Then
                            ap.ActionResult = ActionPath.ActionResults.Invalid
                            ap.ResultEx = New MELRADEXException(cMELRADEX, True, Nothing, 0, MELRADEX_Msg(4990) & String.Format("FileIOGuid not returned for open for path={0}", ftrProc.FullPath(ap.IdxPath, False)), MELRADEXCommon.EventSeverity.Critical, MELRADEXCommon.EventCategory.ParameterError, "")
                        End If
                        ' Warning counts as usable and is reset to Ready. Any other non-Ready
                        ' result is a failure, and the path inherits the request-level exception
                        ' if it has none of its own.
                        If ap.ActionResult = ActionPath.ActionResults.Warning Then
                            ap.ActionResult = ActionPath.ActionResults.Ready
                        ElseIf ap.ActionResult <> ActionPath.ActionResults.Ready Then
                            'Copy failed
                            If ap.ResultEx Is Nothing AndAlso ftrProc.ex IsNot Nothing Then ap.ResultEx = ftrProc.ex
                            IsError = True
                        End If
                        'Update event log with error at this end
                        If m_TaskRequest.ActionPaths(ap.IdxPath).ResultEx IsNot Nothing Then
                            If ap.ResultEx IsNot Nothing Then CreatePathEvent(m_TaskRequest.ActionPaths(ap.IdxPath), ap.ResultEx.EventSeverity, ap.ResultEx.EventCategory, "", ap.ResultEx, Integer.MinValue)
                            ap.ResultEx = m_TaskRequest.ActionPaths(ap.IdxPath).ResultEx
                        End If
                        ' The path is stored in m_TaskRequest with its exception, and only then is
                        ' the exception cleared before cloning into the destination's own request.
                        ' That copy therefore carries the result and FileIOGuid but no exception;
                        ' swapping the order would drop the exception from the task record.
                        m_TaskRequest.ActionPaths(ap.IdxPath) = ap.Clone
                        ap.ResultEx = Nothing
                        ' The destination is looked up by its upper-case server name; a missing
                        ' key would throw and be handled by the Catch.
                        m_CopyRemoteDests(ftr.ComServerNameUpper).ActionPaths(ap.IdxPath) = ap.Clone
                    End If
                Next
            Next
        Catch ex As Exception
            ' Any unexpected exception is recorded against the task and makes the method return
            ' False.
            CreateTaskException(ex)
            IsError = True
        Finally
            m_LockCopyDests.ReleaseMutex()
            ' Each IAsyncResult wait handle collected above is released here, whether or not its
            ' request completed.
            ReleaseWaitHandles(DestRequests)
            OpenDestinations = Not IsError
            cMELRADEX.MELRADEX_RoutinePop(IntReturn)
        End Try
    End Function

    ''' <summary>
    ''' Send file utility reposition request to each destination and reposition to resume position at this end
    ''' </summary>
    ''' <param name="ResumeOffset">The file position to which all files will be repositioned</param>
    ''' <returns>True if successful</returns>
    ''' <remarks></remarks>
    Private Function PrepareToCopy(ByVal ResumeOffset As Long) As Boolean
        Dim IntReturn As Integer
        Dim DestRequests As New List(Of Threading.WaitHandle)
        Dim ListAsyncResults As New List(Of IAsyncResult)
        Dim AsyncDest As FileIOService.AsyncSendRequestToRemotes = Nothing
        Dim ReturnedRequest As FileTaskRequest = Nothing
        Dim IsError As Boolean = False

        Try
            IntReturn = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".PrepareToCopy", -2)
            ' One Reposition utility request is built and shared by every remote destination,
            ' carrying the same ResumeOffset to each.
            Dim UtilityRequest As New MELRADEXFileUtility
            UtilityRequest.Request = MELRADEXFileUtility.MELRADEX_File_Utility_Req.Reposition
            UtilityRequest.FileOffset = ResumeOffset
            ' A new delegate is created here; after the wait, each result's own delegate is
            ' recovered from its AsyncResult before EndInvoke.
            AsyncDest = New FileIOService.AsyncSendRequestToRemotes(AddressOf FileIOService.cFileIOService.SendRequestToRemotes)

            'set to start of resume position
            For Each fr As FileTaskRequest In m_CopyRemoteDests.Values
                Dim frTemp As FileTaskRequest = fr
                Dim ar As IAsyncResult
                ' Remote requests are skipped only when the offset is 0 and there is no FTP path.
                ' For example, ResumeOffset 0 with no FTP sends nothing, while ResumeOffset 4096
                ' or any FTP path sends a reposition.
                If frTemp.HasFtpActionPath = False AndAlso ResumeOffset = 0 Then Continue For
                frTemp.FileAction = FileTaskRequest.ActionRequests.PerformFileUtility
                frTemp.FileUtility = UtilityRequest
                PrepDestinationRequest(fr)
                frTemp.RequestId = Guid.NewGuid
                ar = AsyncDest.BeginInvoke(fr, frTemp.ex, m_ParentSourceId, m_ParentSourceAgent, False, Nothing, fr)
                ListAsyncResults.Add(ar)
                DestRequests.Add(ar.AsyncWaitHandle)
            Next

            If m_CopyLocalDest IsNot Nothing Then
                'set destination files to start of resume offset if ResumeOffset or if it is an FTP file
                For Each ap As ActionPath In From p In m_CopyLocalDest.ActionPaths Where p IsNot Nothing
                    If ap.IsSourcePath = False AndAlso ap.ActionResult = ActionPath.ActionResults.Ready Then
                        ' The same rule applies per local path: reposition when resuming past 0 or
                        ' when the path is FTP.
                        If ResumeOffset <> 0 OrElse ap.IsFTP Then
                            Dim fioDest As FileIOItem = Nothing

                            'set destination file to start of resume position
                            If ap.CopyStats Is Nothing Then ap.CopyStats = New CopyStats
                            SyncLock m_LocalFileIOItemsLock
                                ' A path with no registered FileIOItem cannot be positioned. It is
                                ' invalidated, its FileIOGuid is cleared and stored, and the loop
                                ' moves to the next path; Continue For leaves the SyncLock block
                                ' normally.
                                If Not m_CopyLocalFileIOItems.TryGetValue(ap.FileIOGuid, fioDest) Then
                                    If (cMELRADEX.cMELRADEXLog.LogIsActive) Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("FileIOItem {0} not found for FileIOItem {1}", ap.FileIOGuid, FullPath(ap)), True, True)
                                    InvalidateFileCopy(ap, "", New MELRADEXException(cMELRADEX, Nothing, 0, "FileIOItem not found.", MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.UnexpectedError, ""))
                                    If Not m_TaskRequest.IsCopyAction Then FileIOItem.DisposeFileIOClass(ap.FileIOGuid)
                                    ap.FileIOGuid = Guid.Empty
                                    m_TaskRequest.ActionPaths(ap.IdxPath) = ap
                                    IsError = True
                                    Continue For
                                End If
                            End SyncLock

                            'close connection for FTP reconnect
                            If fioDest.IsFtp Then
                                Try
                                    fioDest.PrepareFtpForCopy(ResumeOffset, False)
                                    Continue For
                                Catch ex2 As Exception
                                    MELRADEX_AssertErrAttach(ex2, "", "")
                                    fioDest.CloseFile(ap.CopyStats, ResumeOffset <> 0, True)
                                    SyncLock m_LocalFileIOItemsLock
                                        m_CopyLocalFileIOItems.Remove(fioDest.FileIOGuid)
                                    End SyncLock
                                    FileIOItem.DisposeFileIOClass(fioDest.FileIOGuid)
                                    If Not m_TaskRequest.IsCopyAction Then FileIOItem.DisposeFileIOClass(ap.FileIOGuid)
                                    ap.FileIOGuid = Guid.Empty
                                    InvalidateFileCopy(ap, MELRADEX_Msg(4992), New MELRADEXException(MELRADEX_Msg(4991), ex2))
                                    m_TaskRequest.ActionPaths(ap.IdxPath) = ap
                                    IsError = True
                                    Continue For
                                End Try
                            End If

                            'set destination file to start of resume position
                            If Not fioDest.SetFilePosition(ResumeOffset, IO.SeekOrigin.Begin) Then
                                fioDest.CloseFile(ap.CopyStats, ResumeOffset <> 0, True)
                                SyncLock m_LocalFileIOItemsLock
                                    m_CopyLocalFileIOItems.Remove(fioDest.FileIOGuid)
                                End SyncLock
                                FileIOItem.DisposeFileIOClass(fioDest.FileIOGuid)
                                ap.FileIOGuid = Guid.Empty
                                InvalidateFileCopy(ap, "", New MELRADEXException(cMELRADEX, Nothing, 0, "Error repositioning file.", MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.UnexpectedError, ""))
                                m_TaskRequest.ActionPaths(ap.IdxPath) = ap
                                IsError = True
                                Continue For
                            End If
                        End If
                    End If
                Next
            End If

            ' With no remote requests sent, local positioning alone decides the result.
            If ListAsyncResults.Count = 0 Then Exit Try

            'wait for responses from remotes
            Dim trWait As TimeSpan = TimeSpan.FromMinutes(5)
            Threading.WaitHandle.WaitAll(DestRequests.ToArray, trWait)
            For Each arr As IAsyncResult In ListAsyncResults
                Dim ftr As FileTaskRequest = CType(arr.AsyncState, FileTaskRequest)

                'Check if remote failed to return status before timeout
                If Not arr.IsCompleted Then
                    For Each ap As ActionPath In From p In ftr.ActionPaths Where p IsNot Nothing AndAlso p.IsSourcePath = False AndAlso p.ActionResult = ActionPath.ActionResults.Ready
                        InvalidateFileCopy(ap, "", New MELRADEXException(cMELRADEX, Nothing, 0, String.Format(MELRADEX_Msg(5815), trWait.TotalSeconds, ap.ComServerName), MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.CommunicationFailed, ""))
                        ap.ActionResult = ActionPath.ActionResults.TimedOut
                        m_TaskRequest.ActionPaths(ap.IdxPath) = ap
                        IsError = True
                    Next
                    Continue For
                End If

                ' The delegate is taken from the remoting AsyncResult that delegate BeginInvoke
                ' returns, so EndInvoke is called on the instance that started the call.
                AsyncDest = CType(CType(arr, System.Runtime.Remoting.Messaging.AsyncResult).AsyncDelegate, FileIOService.AsyncSendRequestToRemotes)
                ' When EndInvoke reports failure, the sent request stands in for the reply so its
                ' paths are still merged. ReturnedRequest is reused across iterations and is
                ' overwritten by each EndInvoke.
                If Not AsyncDest.EndInvoke(ReturnedRequest, ftr.ex, arr) Then ReturnedRequest = ftr
                For Each ap As ActionPath In From p In ReturnedRequest.ActionPaths Where p IsNot Nothing AndAlso p.ActionResult <> ActionPath.ActionResults.Undefined AndAlso p.IsSourcePath = False
                    ' Warning is treated as Ready. Failed sets the overall error, and the path
                    ' inherits the request-level exception if it has none.
                    If ap.ActionResult = ActionPath.ActionResults.Warning Then ap.ActionResult = ActionPath.ActionResults.Ready
                    If ap.ActionResult = ActionPath.ActionResults.Failed Then
                        IsError = True
                        If ap.ResultEx Is Nothing AndAlso ReturnedRequest.ex IsNot Nothing Then ap.ResultEx = ReturnedRequest.ex
                    End If
                    m_TaskRequest.ActionPaths(ap.IdxPath) = ap
                Next
                ftr.FileUtility = Nothing
            Next
        Catch ex As Exception
            CreateTaskException(ex)
            IsError = True
        Finally
            ' This method takes no mutex, so Finally only releases the wait handles and sets the
            ' result from IsError.
            ReleaseWaitHandles(DestRequests)
            PrepareToCopy = Not IsError
            cMELRADEX.MELRADEX_RoutinePop(IntReturn)
        End Try
    End Function

End Class
