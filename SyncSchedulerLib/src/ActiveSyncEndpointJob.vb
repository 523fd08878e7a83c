''' <summary>
''' Tracks one schedule's running job; a shared dictionary keyed by integer holds the instances, and
''' GetNewExecId draws the next counter value and records it on that schedule's row with the UTC
''' start time.
''' </summary>
Public Class ActiveSyncEndpointJob
    Public Shared Property ActiveSyncEndpointJobs As New Generic.Dictionary(Of Integer, ActiveSyncEndpointJob)
    Public Property ScheduleId As Integer
    Public Property ExecId As Integer

    Public Property JobStartMsg As String = "Starting SureSync Endpoint log"

    Public Property NextLogClose As Date = #1/1/1900#
    Public Property EventNum As Integer

    Public Sub GetNewExecId(cSyncDBAccess As SyncDBLib.SyncDBAccess)
        ExecId = cSyncDBAccess.ControlNumIncrement("ExecId", 1, False, 0, 0)
        ' Set ScheduleId before calling, since it picks the row to update.
        cSyncDBAccess.cADONet.ExecuteCmd(String.Format("Update Schedules Set ExecId={0}, LastStarted={1} Where ScheduleId={2} ", ExecId, cSyncDBAccess.cADONet.SQLDateTime(Date.UtcNow, False), ScheduleId), CommandType.Text, 600, Nothing, Nothing, Nothing, False)
    End Sub

End Class
