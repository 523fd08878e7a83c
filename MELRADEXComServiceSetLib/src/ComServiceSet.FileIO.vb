Imports System.Threading

''' <summary>
''' The file task requests this program waits on: each is released when its file I/O service sends
''' it back completed (EnqueueFileIOResponse) or when it is given up (FileIORequestAborted).
''' </summary>
Partial Public Class ComServiceSet
    ''' <summary>A request this program waits on, and its reply once it has come.</summary>
    Friend Class PendingFileIORequest
        Public ReadOnly Done As New ManualResetEvent(False)
        Public Reply As FileTaskRequest
    End Class

    Private ReadOnly m_PendingFileIORequests As New Dictionary(Of Guid, PendingFileIORequest)

    ''' <summary>The copy of DelayFileCopies of the item changed.</summary>
    Public Event DelayFileCopiesChanged(ComService As ComServiceItem)

    ''' <summary>Identifies this program to the services, which send its requests back to it.</summary>
    Public ReadOnly Property SourceId As Guid = Guid.NewGuid

    ''' <summary>The item of ComputerName; Nothing when the set has none.</summary>
    Public Function FindServiceByComputerName(ComputerName As String) As ComServiceItem
        Dim Item As ComServiceItem = Nothing
        SyncLock m_Items
            m_Items.TryGetValue(If(ComputerName, "").ToUpperInvariant, Item)
        End SyncLock
        Return Item
    End Function

    Friend Function AddPendingFileIORequest(RequestId As Guid) As PendingFileIORequest
        Dim Pending As New PendingFileIORequest
        SyncLock m_PendingFileIORequests
            m_PendingFileIORequests(RequestId) = Pending
        End SyncLock
        Return Pending
    End Function

    ''' <summary>A request came back completed: its error and its paths' errors become exceptions again, and its waiter is released.</summary>
    Public Sub EnqueueFileIOResponse(Request As FileTaskRequest)
        If Request.exData IsNot Nothing Then Request.ex = Request.exData.CreateMELRADEXException(m_Common)
        If Request.ActionPaths IsNot Nothing Then
            For Each Path As ActionPath In Request.ActionPaths.Where(Function(p) p IsNot Nothing AndAlso p.ResultExData IsNot Nothing)
                Path.ResultEx = Path.ResultExData.CreateMELRADEXException(m_Common)
            Next
        End If
        Dim Pending As PendingFileIORequest = Nothing
        SyncLock m_PendingFileIORequests
            If m_PendingFileIORequests.TryGetValue(Request.RequestId, Pending) Then m_PendingFileIORequests.Remove(Request.RequestId)
        End SyncLock
        If Pending IsNot Nothing Then
            Pending.Reply = Request
            Pending.Done.Set()
        End If
    End Sub

    ''' <summary>Gives up waiting on the request RequestId: its waiter is released with no reply.</summary>
    Public Sub FileIORequestAborted(RequestId As Guid)
        Dim Pending As PendingFileIORequest = Nothing
        SyncLock m_PendingFileIORequests
            If m_PendingFileIORequests.TryGetValue(RequestId, Pending) Then m_PendingFileIORequests.Remove(RequestId)
        End SyncLock
        If Pending IsNot Nothing Then Pending.Done.Set()
    End Sub

    Friend Sub OnDelayFileCopiesChanged(Item As ComServiceItem)
        RaiseEvent DelayFileCopiesChanged(Item)
    End Sub
End Class
