Imports ZendaTec
Imports DorleTra

Partial Public Class TaskQueueManager
    Implements IDisposable

    'Journal Work Items where request[s] have not yet been submitted to the queue.
    'Not used for most task types, as journal work is not broken down and submitted to the queue until resync,
    '  initial sync, and add/remove to DB.
    'This dictionary is needed to find the current owner of a QID when QueueRequest occurs where
    '   the FTR is from a previous journal work. Otherwise the journal work would be orphaned and never complete.

    'Queue indexes are used to increase the performance of queuing FTRs and finding existing items in the queue

    ''' <summary>
    '''  Check whether a specified QID is in use by any other work (journal, task request, active file transfer) in the
    '''  specified TaskQueueManager.
    ''' </summary>
    ''' <param name="ftRequest"></param>
    ''' <returns>True if QID is in use. False if not in use.</returns>
    Public Function QIDInUse(ByVal ftRequest As FileTaskRequest) As Boolean
        Dim tFTR As FileTaskRequest
        Dim tPlace As Integer

        Try
            ' The routine is pushed before the lock is taken, and in Finally it is popped before
            ' unlocking, which also runs on every early Return.
            tPlace = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.QIDInUse QID=" & ftRequest.QID.ToString(), -2)

            LockQueues()

            'Quick exit for items created but not assigned to a QID yet.
            If ftRequest.QID = Guid.Empty Then
                Return False
            End If

            'Force answer of TRUE when System is terminating, so that no Items will be submitted to the queue.
            If m_Terminating Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Terminating, so QIDInUse forced True.", True, True)
                Return True
            End If

            'To be extra safe, check these not-used-with-FTRs lists as well as the FTR lists.
            'Guid.Empty.ToString: "00000000-0000-0000-0000-000000000000"

            'Must check JrnlWorkQueue to avoid concurrent insert into Db collision.
            For Each tFTR In m_JrnlWorkQueue.Values
                ' Matches are by QID but skip the very same object, so a request already sitting
                ' in a queue does not collide with itself. Completed journal work is not scanned
                ' by this overload, unlike the Guid overload.
                If (tFTR.QID = ftRequest.QID) AndAlso (Not tFTR Is ftRequest) Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("QID in use in JrnlWorkQueue. ", True, True)
                    Return True
                End If
            Next

            'Check the pending requests that are not currently being processed.
            For Each tFTR In m_RequestQueue.Values
                If (tFTR.QID = ftRequest.QID) AndAlso (Not tFTR Is ftRequest) Then
                    'Exception: temp folder has duplicate QID so re-use it for new requests.
                    If tFTR.IsFolder AndAlso (tFTR.FileAction = FileTaskRequest.ActionRequests.Remove) AndAlso
                            (tFTR.PrimaryFileName = SureSyncTempFolder) Then
                        'This condition does not apply, check next QID.
                    Else
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("QID in use in RequestQueue. ", True, True)
                        Return True
                    End If
                End If
            Next

            'Check the pending requests that are not currently being processed.
            For Each tFTR In m_DelayedRequestQueue
                If (tFTR.QID = ftRequest.QID) AndAlso (Not tFTR Is ftRequest) Then
                    'Exception: temp folder has duplicate QID so re-use it for new requests.
                    If tFTR.IsFolder AndAlso (tFTR.FileAction = FileTaskRequest.ActionRequests.Remove) AndAlso
                            (tFTR.PrimaryFileName = SureSyncTempFolder) Then
                        'This condition does not apply, check next QID.
                    Else
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("QID in use in DelayedRequestQueue. ", True, True)
                        Return True
                    End If
                End If
            Next

            'Check requests that are completed (history data) but may have not been saved yet.
            For Each tFTR In m_CompletedRequestQueue
                If (tFTR.QID = ftRequest.QID) AndAlso (Not tFTR Is ftRequest) Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("QID in use in CompletedRequestQueue. ", True, True)
                    Return True
                End If
            Next

            'Check requests currently being processed on TaskRequestListener methods.
            For Each tFTR In m_BusyRequests.Values
                ' Busy requests have no identity exclusion, so a request that is itself busy
                ' always reports its own QID as in use.
                If tFTR.QID = ftRequest.QID Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("QID in use in BusyRequest. ", True, True)
                    Return True
                End If
            Next

        Catch expErr As Exception
            MELRADEX_AssertErrAttach(expErr, "", "")
            ' The error gets context attached, then the same exception is rethrown to the caller.
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(tPlace)
            UnlockQueues()
        End Try
    End Function

    ''' <summary>
    '''  Check whether a specified QID is in use by any other work (journal, task request, active file transfer) in the
    '''  specified TaskQueueManager.
    ''' </summary>
    ''' <param name="ftRequest"></param>
    ''' <param name="NumJrnlWorkQueue">Will be updated with count of times in JWQ</param>
    ''' <param name="NumRequestQueue">Will be updated with count of times in RQ</param>
    ''' <param name="NumDelayedRequestQueue">Will be updated with count of times in DRQ</param>
    ''' <param name="NumCompletedRequestQueue">Will be updated with count of times in CRQ</param>
    ''' <param name="NumBusyRequest">Will be updated with count of times in BR</param>
    ''' <returns>True if QID is in use. False if not in use.</returns>
    Private Function QIDInUseCounts(ByVal ftRequest As FileTaskRequest,
                ByRef NumJrnlWorkQueue As Integer, ByRef NumRequestQueue As Integer,
                ByRef NumDelayedRequestQueue As Integer, ByRef NumCompletedRequestQueue As Integer,
                ByRef NumBusyRequest As Integer) As Boolean
        Dim tFTR As FileTaskRequest
        ' bAns can only be True at the point it is returned, so the final Return below always
        ' gives False.
        Dim bAns As Boolean = False

        Try
            LockQueues()

            'Quick exit for items created but not assigned to a QID yet.
            If ftRequest.QID = Guid.Empty Then
                Return False
            End If

            'Force answer of TRUE when System is terminating, so that no Items will be submitted to the queue.
            If m_Terminating Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Terminating, so QIDInUseCounts forced True.", True, True)
                Return True
            End If

            'To be extra safe, check these not-used-with-FTRs lists as well as the FTR lists.
            'Guid.Empty.ToString: "00000000-0000-0000-0000-000000000000"

            'Must check JrnlWorkQueue to avoid concurrent insert into Db collision.
            For Each tFTR In m_JrnlWorkQueue.Values
                If (tFTR.QID = ftRequest.QID) AndAlso (Not tFTR Is ftRequest) Then
                    NumJrnlWorkQueue += 1
                    bAns = True
                    Return True
                End If
            Next

            'Check the pending requests that are not currently being processed.
            For Each tFTR In m_RequestQueue.Values
                If (tFTR.QID = ftRequest.QID) AndAlso (Not tFTR Is ftRequest) Then
                    'Exception: temp folder has duplicate QID so re-use it for new requests.
                    If tFTR.IsFolder AndAlso (tFTR.FileAction = FileTaskRequest.ActionRequests.Remove) AndAlso
                            (tFTR.PrimaryFileName = SureSyncTempFolder) Then
                        'This condition does not apply, check next QID.
                    Else
                        NumRequestQueue += 1
                        bAns = True
                        Return True
                    End If
                End If
            Next

            'Check the pending requests that are not currently being processed.
            For Each tFTR In m_DelayedRequestQueue
                If (tFTR.QID = ftRequest.QID) AndAlso (Not tFTR Is ftRequest) Then
                    'Exception: temp folder has duplicate QID so re-use it for new requests.
                    If tFTR.IsFolder AndAlso (tFTR.FileAction = FileTaskRequest.ActionRequests.Remove) AndAlso
                            (tFTR.PrimaryFileName = SureSyncTempFolder) Then
                        'This condition does not apply, check next QID.
                    Else
                        NumDelayedRequestQueue += 1
                        bAns = True
                        Return True
                    End If
                End If
            Next

            'Check requests that are completed (history data) but may have not been saved yet.
            For Each tFTR In m_CompletedRequestQueue
                If (tFTR.QID = ftRequest.QID) AndAlso (Not tFTR Is ftRequest) Then
                    NumCompletedRequestQueue += 1
                    bAns = True
                    Return True
                End If
            Next

            'Check requests currently being processed on TaskRequestListener methods.
            For Each tFTR In m_BusyRequests.Values
                If tFTR.QID = ftRequest.QID Then
                    NumBusyRequest += 1
                    bAns = True
                    Return True
                End If
            Next

            Return bAns

        Catch expErr As Exception
            MELRADEX_AssertErrAttach(expErr, "", "")
            Throw
        Finally
            UnlockQueues()
        End Try
    End Function

    ''' <summary>
    '''  Check whether a specified QID is in use by any other work (journal, task request, active file transfer) in the
    '''  specified TaskQueueManager.
    ''' </summary>
    ''' <param name="QID">GUID to be checked.</param>
    ''' <returns>True if QID is in use. False if not in use.</returns>
    Public Function QIDInUse(ByVal QID As Guid) As Boolean
        ' This overload has no request to exclude, so a request that already holds this QID finds
        ' itself in use. The temp folder exception is not applied here either.
        Dim tFTR As FileTaskRequest
        Dim tPlace As Integer

        Try
            tPlace = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.QIDInUse QID=" & QID.ToString(), -2)

            LockQueues()

            'Quick exit for items created but not assigned to a QID yet.
            If QID = Guid.Empty Then
                Return False
            End If

            'Force answer of TRUE when System is terminating, so that no Items will be submitted to the queue.
            If m_Terminating Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Terminating, so QIDInUse forced True.", True, True)
                Return True
            End If

            'To be extra safe, check these not-used-with-FTRs lists as well as the FTR lists.
            'Guid.Empty.ToString: "00000000-0000-0000-0000-000000000000"

            'Must check JrnlWorkQueue to avoid concurrent insert into Db collision.
            For Each tFTR In m_JrnlWorkQueue.Values
                If tFTR.QID = QID Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("QID in use in JrnlWorkQueue. ", True, True)
                    Return True
                End If
            Next

            'Check the pending requests that are not currently being processed.
            For Each tFTR In m_RequestQueue.Values
                If tFTR.QID = QID Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("QID in use in RequestQueue. ", True, True)
                    Return True
                End If
            Next

            For Each tFTR In m_DelayedRequestQueue
                If tFTR.QID = QID Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("QID in use in DelayedRequestQueue. ", True, True)
                    Return True
                End If
            Next

            'Check Jrnl Work that is completed (history data) but may have not been saved yet.
            For Each tFTR In m_CompletedJrnlWork
                If tFTR.QID = QID Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("QID in use in CompletedJrnlWork. ", True, True)
                    Return True
                End If
            Next

            'Check requests that are completed (history data) but may have not been saved yet.
            For Each tFTR In m_CompletedRequestQueue
                If tFTR.QID = QID Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("QID in use in CompletedRequestQueue. ", True, True)
                    Return True
                End If
            Next

            'Check requests currently being processed on TaskRequestListener methods.
            For Each tFTR In m_BusyRequests.Values
                If tFTR.QID = QID Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("QID in use in BusyRequest. ", True, True)
                    Return True
                End If
            Next

        Catch expErr As Exception
            MELRADEX_AssertErrAttach(expErr, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(tPlace)
            UnlockQueues()
        End Try
    End Function

    ''' <summary>
    '''  Test the specified TaskQueueManager to see if all File Task Requests have been added to the journal file
    '''  (after all pending jwork has been processed) and all FTRs have been completely processed.
    ''' </summary>
    ''' <returns>True when work is completed or if terminating.</returns>
    Public Function AllTaskRequestsComplete() As Boolean
        Dim tPlace As Integer

        Try
            tPlace = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.AllTaskRequestsComplete", -2)

            LockQueues()

            'Force answer of TRUE when System is terminating, so that no Items will be submitted to the queue.
            If m_Terminating Then
                ' Termination empties the queues before reporting completion, so callers waiting
                ' on this return instead of waiting for work that will not run.
                Call ClearQueues(False)
                AllTaskRequestsComplete = True
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Forcing AllTaskRequestsComplete=True because Terminating=True", True, True)
                Exit Try
            End If

            'Scan thru QueueIndex[name] fields used to queue into sub-queues, either to Server or Service.
            'QueueIndex[name] counts indicate how many File Task Requests are pending.
            If m_QueueIndexes.Count > 0 Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    ' {0:n0} formats counts with group separators, e.g. 12345 becomes "12,345"
                    ' under an English culture.
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("QueueIndexes={0:n0}, JrnlWorkQueueIndexes={1:n0}, JrnlWorkQueue={2:n0}, CompletedJrnlWork={3:n0}, BusyRequests={4:n0}",
                            m_QueueIndexes.Count, m_JrnlWorkQueueIndexes.Count, m_JrnlWorkQueue.Count, m_CompletedJrnlWork.Count, m_BusyRequests.Count) & vbCrLf &
                        String.Format("SentToService={0:n0}, DelayedRequestQueue={1:n0}, RequestQueue={2:n0}, CompletedRequestQueue={3:n0}",
                            m_SentToServiceCount, m_DelayedRequestQueue.Count, m_RequestQueue.Count, m_CompletedRequestQueue.Count),
                        True, True)
                End If
                ' Index entries left while every request queue, the busy list and the
                ' sent-to-service count are all zero are logged one per line as unexpected.
                If (m_BusyRequests.Count = 0) AndAlso (m_SentToServiceCount = 0) AndAlso
                        (m_RequestQueue.Count = 0) AndAlso (m_DelayedRequestQueue.Count = 0) AndAlso (m_CompletedRequestQueue.Count = 0) Then
                    Dim sbQueueIndexes As New Text.StringBuilder(1024)
                    With sbQueueIndexes
                        For Each kvp As KeyValuePair(Of String, Integer) In m_QueueIndexes
                            .Append("Unexpected QueueIndex Key=")
                            .Append(kvp.Key)
                            .Append(", Value=")
                            .Append(kvp.Value)
                            .Append(vbCrLf)
                        Next
                        If sbQueueIndexes.Length > 0 Then cMELRADEX.cMELRADEXLog.InsertMsg(sbQueueIndexes.ToString(), True, True)
                    End With
                    AllTaskRequestsComplete = True
                End If
                Exit Try
            End If

            AllTaskRequestsComplete = True
        Catch expErr As Exception
            MELRADEX_AssertErrAttach(expErr, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(tPlace)
            UnlockQueues()
        End Try
    End Function

    ''' <summary>
    '''  Test the specified TaskQueueManager to see if all Journal Work has been added to the queue[s] as FTR's
    '''  and all Journal Work has been completely processed.
    ''' </summary>
    ''' <returns>True when work is completed or if terminating.</returns>
    Public Function AllJrnlRequestsComplete() As Boolean
        Dim tPlace As Integer

        Try
            tPlace = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.AllJrnlRequestsComplete", -2)

            LockQueues()

            'Force answer of TRUE when System is terminating, so that no Items will be submitted to the queue.
            If m_Terminating Then
                ' Termination empties the queues before reporting completion, so callers waiting
                ' on this return instead of waiting for work that will not run.
                Call ClearQueues(False)
                AllJrnlRequestsComplete = True
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Forcing AllJrnlRequestsComplete=True because Terminating=True", True, True)
                Exit Try
            End If

            'Scan thru m_JrnlWorkQueue that has not yet been split into FTRs (contains journal work only)
            'Bottom until all File Task Requests have been added to the journal file.
            If m_JrnlWorkQueue.Count > 0 Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("JrnlWorkQueue.Count={0:n0}, CompletedJrnlWork.Count={1:n0} ",
                                                 m_JrnlWorkQueue.Count, m_CompletedJrnlWork.Count), True, True)
                Exit Try
            End If

            AllJrnlRequestsComplete = True
        Catch expErr As Exception
            MELRADEX_AssertErrAttach(expErr, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(tPlace)
            UnlockQueues()
        End Try
    End Function

    ''' <summary>
    '''  Find a queued request for the specified node item and file name.
    ''' </summary>
    ''' <param name="NodeItemId"></param>
    ''' <param name="FileName"></param>
    ''' <param name="IncludeBusy">True to also search the requests currently being processed.</param>
    ''' <returns>The matching request, or Nothing if not found.</returns>
    Private Function FindRequest(ByVal NodeItemId As String, ByVal FileName As String, ByVal IncludeBusy As Boolean) As FileTaskRequest
        Dim tFTR As FileTaskRequest
        Dim tPlace As Integer

        Try
            tPlace = cMELRADEX.MELRADEX_RoutinePush("TaskQueueManager.FindRequest", -2)

            ' File names compare case-insensitively with the invariant culture, while NodeItemId
            ' is compared as given. A Nothing FileName throws here and is rethrown.
            FileName = FileName.ToUpperInvariant()

            ' The search order is RequestQueue in key order, then DelayedRequestQueue, then busy
            ' requests if asked, and the first match wins.
            For Each tFTR In m_RequestQueue.Values
                If (tFTR.NodeItemId = NodeItemId) AndAlso (tFTR.PrimaryFileName.ToUpperInvariant() = FileName) Then
                    Return tFTR
                End If
            Next

            For Each tFTR In m_DelayedRequestQueue
                If (tFTR.NodeItemId = NodeItemId) AndAlso (tFTR.PrimaryFileName.ToUpperInvariant() = FileName) Then
                    Return tFTR
                End If
            Next

            If IncludeBusy Then
                For Each tFTR In m_BusyRequests.Values
                    If (tFTR.NodeItemId = NodeItemId) AndAlso (tFTR.PrimaryFileName.ToUpperInvariant() = FileName) Then
                        Return tFTR
                    End If
                Next
            End If

        Catch expErr As Exception
            MELRADEX_AssertErrAttach(expErr, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(tPlace)
        End Try

        Return Nothing
    End Function

End Class
