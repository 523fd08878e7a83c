Imports DorleTra

''' <summary>
''' The bandwidth settings of the jobs and connections of this agent (peak bandwidth, share of the network) and
''' the transfer statistics by job, task and endpoint.
''' </summary>
Public Class MELRADEXThrottle
    ''' <summary>The throttle of this program.</summary>
    Public Shared ReadOnly Property cMELRADEXThrottle As New MELRADEXThrottle

    Private Class JobInfo
        Public DisplayId As String
        Public PeakBandwidth As Double
        Public MaxNetLoad As Double
        Public ReadOnly Statistics As New TransmissionStatistics
        Public ReadOnly Tasks As New Dictionary(Of Guid, TransmissionStatistics)
    End Class

    Private Class ConnectionInfo
        Public BytesPerMS As Double
        Public PercentOfNet As Double
        Public ReadOnly Statistics As New TransmissionStatistics
    End Class

    Private ReadOnly m_Jobs As New Dictionary(Of Guid, JobInfo)
    Private ReadOnly m_Connections As New Dictionary(Of String, ConnectionInfo)(StringComparer.OrdinalIgnoreCase)

    Private Function Job(JobId As Guid) As JobInfo
        Dim Info As JobInfo = Nothing
        If Not m_Jobs.TryGetValue(JobId, Info) Then
            Info = New JobInfo
            m_Jobs.Add(JobId, Info)
        End If
        Return Info
    End Function

    ''' <summary>Keeps a job's peak bandwidth (kilobits a second, 0 for none) and share of the network (1 for all).</summary>
    Public Sub SaveJobInfo(JobId As Guid, JobDisplayId As String, PeakBandwidth As Double, MaxNetLoad As Double, Common As MELRADEXCommon)
        SyncLock m_Jobs
            With Job(JobId)
                .DisplayId = JobDisplayId
                .PeakBandwidth = PeakBandwidth
                .MaxNetLoad = MaxNetLoad
            End With
        End SyncLock
    End Sub

    ''' <summary>Keeps the limits of the connection with a computer: bytes a millisecond (0 for none) and share of the network.</summary>
    Public Sub SaveConnectionInfo(ComputerName As String, BytesPerMS As Double, PercentOfNet As Double, Common As MELRADEXCommon)
        SyncLock m_Connections
            Dim Info As ConnectionInfo = Nothing
            If Not m_Connections.TryGetValue(ComputerName, Info) Then
                Info = New ConnectionInfo
                m_Connections.Add(ComputerName, Info)
            End If
            Info.BytesPerMS = BytesPerMS
            Info.PercentOfNet = PercentOfNet
        End SyncLock
    End Sub

    ''' <summary>The statistics of a task of a job.</summary>
    Public Function StatisticsForTask(TaskId As Guid, JobId As Guid, Common As MELRADEXCommon) As TransmissionStatistics
        SyncLock m_Jobs
            Dim Tasks As Dictionary(Of Guid, TransmissionStatistics) = Job(JobId).Tasks
            Dim Stats As TransmissionStatistics = Nothing
            If Not Tasks.TryGetValue(TaskId, Stats) Then
                Stats = New TransmissionStatistics
                Tasks.Add(TaskId, Stats)
            End If
            Return Stats
        End SyncLock
    End Function

    Public Function StatisticsForJob(JobId As Guid, Common As MELRADEXCommon) As TransmissionStatistics
        SyncLock m_Jobs
            Return Job(JobId).Statistics
        End SyncLock
    End Function

    ''' <summary>When transfers with a computer began (milliseconds of MELRADEXCommon.HighResTimer) and the bytes a millisecond they reached since; both 0 while none were counted.</summary>
    Public Sub StatisticsForEndpoint(Common As MELRADEXCommon, ComputerName As String, ByRef TransferStarts As Double, ByRef BytesPerMS As Double)
        SyncLock m_Connections
            Dim Info As ConnectionInfo = Nothing
            If m_Connections.TryGetValue(ComputerName, Info) AndAlso Info.Statistics.TransferStarts > 0 Then
                TransferStarts = Info.Statistics.TransferStarts
                Dim Elapsed As Double = MELRADEXCommon.HighResTimer() * 1000 - TransferStarts
                If Elapsed > 0 Then BytesPerMS = (Info.Statistics.ReadEncodedBytes + Info.Statistics.WriteEncodedBytes) / Elapsed
            End If
        End SyncLock
    End Sub

    ''' <summary>Forgets a job that has ended.</summary>
    Public Sub ReleaseJob(JobId As Guid, Common As MELRADEXCommon)
        SyncLock m_Jobs
            m_Jobs.Remove(JobId)
        End SyncLock
    End Sub
End Class
