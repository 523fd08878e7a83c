' Consumes delta blocks for a file task and keeps per-destination copy statistics.
' GetNextDeltaBlock takes requests from a shared priority queue and checks each one against the
' expected recursion level, sequence number and offset. A request that does not match is put back
' in the queue, and the method waits on an event for more blocks. If a request holds several
' buffers, the extra buffers are kept between calls. On timeout or a mismatch that never resolves,
' every destination that is still unchecked is invalidated.
Imports DorleTra
Imports ZendaTec
Imports MELRADEXMsgManager4

Partial Friend Class FileTask : Implements IDisposable

#Region "Delta File methods"

    ''' <summary>
    ''' GetNextDeltaBlock puts mismatched requests back into this queue.
    ''' </summary>
    Private m_DeltaBufferQueue As PriorityQueue(Of FileTaskRequest)
    ''' <summary>
    ''' GetNextDeltaBlock waits on this event for up to the timeout after it re-queues a request.
    ''' </summary>
    Private m_DeltaBufferAvailable As Threading.ManualResetEvent

    ''' <summary>
    ''' Only non-source destinations whose result is still None are failed with msg, so destinations
    ''' that already have a result keep it.
    ''' </summary>
    Private Sub InvalidateDeltaDestinations(ByVal msg As String)
        For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(p) p IsNot Nothing)
            If ap.IsSourcePath = False AndAlso
                    ap.ActionResult = ActionPath.ActionResults.None Then 'NOT CHECKED YET

                InvalidateFileCopy(ap, msg, Nothing)
            End If
        Next
    End Sub

    ''' <summary>
    ''' CopyStats is created on first use, then the totals grow with each call. For example, calls
    ''' with 100 and then 50 give DeltaBytes=150 and DeltaBlocks=2.
    ''' </summary>
    Private Sub IncrementDeltaBytesReceived(ByVal BytesReceived As Long)
        For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(p) p IsNot Nothing)
            If ap.IsSourcePath = False AndAlso
                    ap.ActionResult = ActionPath.ActionResults.None Then 'NOT CHECKED YET

                If ap.CopyStats Is Nothing Then ap.CopyStats = New CopyStats
                ap.CopyStats.DeltaBytes += BytesReceived
                ap.CopyStats.DeltaBlocks += 1
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("IdxPath={0}, DeltaBytes={1:n0}, Total DeltaBytes={2:n0}, DeltaBlocks={3:n0}",
                                                     ap.IdxPath, BytesReceived, ap.CopyStats.DeltaBytes, ap.CopyStats.DeltaBlocks), True, True)

            End If
        Next

    End Sub

    ''' <summary>
    ''' Works the same way as the delta counter, but it adds to DataBytes and DataBlocks.
    ''' </summary>
    Private Sub IncrementDeltaDataBytesReceived(ByVal BytesReceived As Long)
        For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(p) p IsNot Nothing)
            If ap.IsSourcePath = False AndAlso
                    ap.ActionResult = ActionPath.ActionResults.None Then 'NOT CHECKED YET

                If ap.CopyStats Is Nothing Then ap.CopyStats = New CopyStats
                ap.CopyStats.DataBytes += BytesReceived
                ap.CopyStats.DataBlocks += 1
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("IdxPath={0}, Source DataBytes={1:n0}, Total DataBytes={2:n0}, DataBlocks={3:n0}",
                                                     ap.IdxPath, BytesReceived, ap.CopyStats.DataBytes, ap.CopyStats.DataBlocks), True, True)

            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds only to BytesFromLocal. Unlike the delta and data counters, it keeps no block count.
    ''' </summary>
    Private Sub IncrementLocalBytesCopied(ByVal BytesCopied As Long)
        For Each ap As ActionPath In m_TaskRequest.ActionPaths.Where(Function(p) p IsNot Nothing)
            If ap.IsSourcePath = False AndAlso
                  ap.ActionResult = ActionPath.ActionResults.None Then 'NOT CHECKED YET

                If ap.CopyStats Is Nothing Then ap.CopyStats = New CopyStats
                ap.CopyStats.BytesFromLocal += BytesCopied
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("IdxPath={0}, BytesFromLocal={1:n0}, Total BytesFromLocal={2:n0}",
                                                     ap.IdxPath, BytesCopied, ap.CopyStats.BytesFromLocal), True, True)

            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns True with FileBuf set when the expected block is obtained. Returns False on cancel,
    ''' when no request is dequeued, or on timeout. Only the timeout path invalidates destinations.
    ''' </summary>
    Private Function GetNextDeltaBlock(ByVal ExpectedLevel As Integer, ByVal ExpectedOffset As Long, ByVal ExpectedSeqNum As Integer,
                                       ByRef FileBuf As FileBuffer) As Boolean

        ' A Static local in an instance method is kept per instance across calls. It holds the
        ' buffers still waiting from a multi-buffer request.
        Static DeltaBufQueue As Queue(Of FileBuffer)

        Dim iLen As Integer

        Dim bValid As Boolean = False

        Try

            iLen = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetNextDeltaBlock", -2)

            ' Buffered blocks are returned first and in order, without checking level, sequence or
            ' offset again.
            If DeltaBufQueue IsNot Nothing AndAlso
               DeltaBufQueue.Count > 0 Then

                'return the next block
                FileBuf = DeltaBufQueue.Dequeue
                Return True

            End If

            ' The same 60 seconds is used for each dequeue, for each wait and for the overall
            ' deadline.
            Dim TimeoutSecs As Integer = 60

            Dim TimeoutTime As Date = Date.UtcNow.AddSeconds(TimeoutSecs)
            Dim ErrMsg As String 'invalidate destination in error

            Do

                ErrMsg = ""
                DeltaBufQueue = Nothing
                FileBuf = Nothing

                ' A Nothing result ends the call with False and does not invalidate any
                ' destination.
                Dim TaskReq As FileTaskRequest = DequeueDeltaBlockRequest(TimeoutSecs)

                If CancelAction Then
                    Return bValid
                End If

                If TaskReq Is Nothing Then
                    Return bValid
                End If

                ' For a multi-buffer request only the first buffer is checked here.
                If TaskReq.FileBuffers IsNot Nothing AndAlso
                   TaskReq.FileBuffers.Count > 0 Then

                    'get next block
                    FileBuf = TaskReq.FileBuffers(0)

                Else
                    FileBuf = TaskReq.Buffer

                End If

                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Dequeued: {0}", FileBuf.ToString), True, True)

                ' The checks run in this order: level, then sequence, then offset. The first
                ' mismatch sets ErrMsg. A negative ExpectedOffset skips the offset check.
                If FileBuf.SignatureRecursionLevel <> ExpectedLevel Then
                    ErrMsg = String.Format("Incorrect recursion level received.  Expected={0}, Received={1}", ExpectedLevel, FileBuf.SignatureRecursionLevel)

                ElseIf FileBuf.SequenceNumber <> ExpectedSeqNum Then
                    'not expected file block sequence, re-queue the block that was received
                    ErrMsg = String.Format("File block sequence error.  Expected={0}, Received={1}", ExpectedSeqNum, FileBuf.SequenceNumber)

                ElseIf ExpectedOffset >= 0 AndAlso
                   FileBuf.BlockOffset <> ExpectedOffset Then
                    'not expected block,
                    ErrMsg = String.Format("File block offset invalid.  Expected={0:n0}, Received={1:n0}", ExpectedOffset, FileBuf.BlockOffset)

                Else
                    'received expected block
                    bValid = True
                    ' The queue gets the whole list, including buffer 0, so Dequeue returns the
                    ' buffer that was just checked. For example, with three buffers the call
                    ' returns buffer 0 and the queue keeps buffers 1 and 2.
                    If TaskReq.FileBuffers IsNot Nothing AndAlso
                       TaskReq.FileBuffers.Count > 1 Then
                        'save remaining blocks 
                        DeltaBufQueue = New Queue(Of FileBuffer)(TaskReq.FileBuffers)
                        'get the next block in the queue
                        FileBuf = DeltaBufQueue.Dequeue
                    End If
                    Return bValid

                End If

                ' The request goes back into the shared queue, and the loop tries again until the
                ' deadline passes.
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Re-queuing to wait for proper block sequence. " & ErrMsg, True, True)
                'throw this TaskRequest in the queue:
                m_DeltaBufferQueue.Enqueue(TaskReq)
                'wait for more blocks to come in

                m_DeltaBufferAvailable.WaitOne(TimeoutSecs * 1000)

                'continue to process timeout, etc.

            Loop While Date.Compare(Date.UtcNow, TimeoutTime) < 0


            ' After the deadline, ErrMsg keeps the last mismatch if there was one. Otherwise the
            ' timeout message is used.
            If Date.Compare(Date.UtcNow, TimeoutTime) >= 0 Then
                'hit the timeout trying to get the next buffer

                If Len(ErrMsg) = 0 Then ErrMsg = String.Format("Timeout after waiting {0:n0} seconds for a delta data block. ", TimeoutSecs)
            End If

            ' Destinations are invalidated only here, after the loop has run out of time.
            If Len(ErrMsg) > 0 Then
                InvalidateDeltaDestinations(ErrMsg)
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw

        Finally
            ' Matches the push made on entry, so it runs on every exit, including the early
            ' returns and the rethrow.
            cMELRADEX.MELRADEX_RoutinePop(iLen)

        End Try

        ' Reached only after the deadline, when bValid is still False.
        Return bValid

    End Function

#End Region

End Class
