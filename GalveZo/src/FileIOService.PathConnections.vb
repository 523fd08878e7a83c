Imports System.Threading
Imports ZendaTec
Imports DorleTra

Partial Public Class FileIOService

    ''' <summary>Connects to the network share of each path of Request that names a user, for the job of the request.</summary>
    Private Sub ConnectToPaths(ByVal Request As FileTaskRequest)
        If Request.ActionPaths Is Nothing Then Return
        For Each ap As ActionPath In Request.ActionPaths.Where(Function(p) p IsNot Nothing AndAlso Len(p.PathUserId) > 0 AndAlso Len(p.RootPath) > 2 AndAlso p.RootPath.StartsWith("\\"))
            Dim ex As MELRADEXException = ConnectToPath(ProcessValue(ap.PathUserId), ProcessValue(ap.PathPassword), ap.RootPath, Request.JobId)
            If ex IsNot Nothing AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"Connection to {ap.RootPath} failed: {ex.Message}", True, True)
        Next
    End Sub

    ''' <summary>
    ''' Connects to the share of the UNC path RootPath as UserName for the job JobId; Nothing when connected. A share
    ''' already connected is shared by the jobs that use it and keeps the result of its first connection.
    ''' </summary>
    Private Function ConnectToPath(ByVal UserName As String, ByVal Password As String, ByVal RootPath As String, ByVal JobId As Guid) As MELRADEXException
        Dim Parts() As String = RootPath.TrimStart("\"c).Split("\"c)
        Dim ShareKey As String = "\\" & String.Join("\", Parts.Take(2))
        Dim Connection As UNCPathConnection = Nothing
        SyncLock m_UNCPathConnections
            If m_UNCPathConnections.TryGetValue(ShareKey, Connection) Then
                Connection.JobKeys.Add(JobId)
                Connection.ThreadIds.Add(Thread.CurrentThread.ManagedThreadId)
                Return Connection.ConnectionResult
            End If
        End SyncLock
        Connection = New UNCPathConnection With {.PathKey = ShareKey, .Reg1e = UserName}
        Connection.ConnectionResult = MELRADEXServerInfo.Connect(ShareKey, UserName, Password)
        Connection.JobKeys.Add(JobId)
        Connection.ThreadIds.Add(Thread.CurrentThread.ManagedThreadId)
        SyncLock m_UNCPathConnections
            m_UNCPathConnections(ShareKey) = Connection
        End SyncLock
        Return Connection.ConnectionResult
    End Function

    ''' <summary>
    ''' A program older than SetCredentials (SourceId, session SessionId) sends none: its jobs use the service's own
    ''' account, which the trace notes.
    ''' </summary>
    Private Sub MELRADEXThreadedSetCredentials(ByVal SourceId As Guid, ByVal SessionId As String)
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
            cMELRADEX.cMELRADEXLog.InsertMsg($"SourceId={SourceId}, SessionId={SessionId} sends no credentials: its paths are opened under the service's account.", True, True)
        End If
    End Sub

    ''' <summary>While jobs are open, asks the agent of this computer for its state each minute, so its connection stays open.</summary>
    Private Sub MELRADEXThreadedKeepAlive()
        Do
            Thread.Sleep(60000)
            If cMELRADEX.MELRADEX_TerminateProgram Then Exit Do
            SyncLock JobStatesLock
                If m_JobStates.Count = 0 Then Exit Do
            End SyncLock
            Try
                m_ServiceSet.LocalServiceItem.SendRPCHeartBeat()
            Catch ex As Exception
                MELRADEX_AssertErrAttach(ex)
            End Try
        Loop
    End Sub

    ''' <summary>Reads the agent configuration file again.</summary>
    Friend Sub RefreshAgentConfig()
        ValriRiaLib.ServiceConfig.InitServiceConfig1(cMELRADEX)
    End Sub
End Class
