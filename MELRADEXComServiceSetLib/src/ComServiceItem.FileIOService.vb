Imports System.ServiceModel

''' <summary>
''' The service side of a program connected to this agent's file I/O service: the callback channels it
''' connected on, one for each of its service sets (SourceId), through which completed requests and browse
''' results go back to it.
''' </summary>
Partial Public Class ComServiceItem
    Private ReadOnly m_Callbacks As New Dictionary(Of Guid, IFileIOCallback)

    ''' <summary>The kind of program (MELRADEXProgramIds) connected as this item.</summary>
    Public Property ClientType As Integer

    ''' <summary>The version (BytesToInt form) of the program connected as this item; 0 while unknown.</summary>
    Public ReadOnly Property AgentVersion As Integer

    Public Sub SetAgentVersion(VersionInt As Integer)
        _AgentVersion = VersionInt
    End Sub

    ''' <summary>Keeps the callback channel of the call in Context for the service set SourceId.</summary>
    Public Sub SaveOperationContext(Context As OperationContext, SourceId As Guid, Optional ClientVersion As Integer = 0)
        Dim Callback As IFileIOCallback = Nothing
        Try
            Callback = Context.GetCallbackChannel(Of IFileIOCallback)()
        Catch ex As InvalidOperationException
            ' A call on a channel without a callback (one-way or not duplex) leaves nothing to keep.
        End Try
        If Callback Is Nothing Then Return
        SyncLock m_Callbacks
            m_Callbacks(SourceId) = Callback
        End SyncLock
    End Sub

    ''' <summary>True while the service set SourceId has an open callback channel.</summary>
    Public Function FileIOAnyCallbackConnections(SourceId As Guid) As Boolean
        Return CallbackFor(SourceId) IsNot Nothing
    End Function

    Public Sub FileIODropCallbacksForSourceId(SourceId As Guid)
        SyncLock m_Callbacks
            m_Callbacks.Remove(SourceId)
        End SyncLock
    End Sub

    Private Function CallbackFor(SourceId As Guid) As IFileIOCallback
        Dim Callback As IFileIOCallback = Nothing
        SyncLock m_Callbacks
            If m_Callbacks.TryGetValue(SourceId, Callback) AndAlso CType(Callback, ICommunicationObject).State <> CommunicationState.Opened Then
                m_Callbacks.Remove(SourceId)
                Callback = Nothing
            End If
        End SyncLock
        Return Callback
    End Function

    ''' <summary>Sends a completed request back to the service set that queued it; False when it has no open channel.</summary>
    Public Function FileIOSendResponse(Request As FileTaskRequest) As Boolean
        Dim Callback As IFileIOCallback = CallbackFor(Request.SourceId)
        If Callback Is Nothing Then Return False
        Callback.FileIOResponse(Request)
        Return True
    End Function

    ''' <summary>Sends a browse result to the service set that asked (SourceId), or to each one of the program with an open channel.</summary>
    Public Sub FileIOBrowseResponse(Request As BrowseRequest)
        Dim Callbacks As List(Of IFileIOCallback)
        Dim Asker As IFileIOCallback = CallbackFor(Request.SourceId)
        SyncLock m_Callbacks
            Callbacks = If(Asker Is Nothing, m_Callbacks.Values.ToList(), New List(Of IFileIOCallback) From {Asker})
        End SyncLock
        For Each Callback As IFileIOCallback In Callbacks
            Try
                Callback.BrowseResponse(Request)
            Catch ex As CommunicationException
                MELRADEX_AssertErrAttach(ex)
            End Try
        Next
    End Sub
End Class
