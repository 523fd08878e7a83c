Imports System.ComponentModel
Imports MELRADEXEnumLib.MELRADEXEnums

''' <summary>
''' A job of this endpoint: a schedule of the master's job definitions, run by SyncFiles as its own
''' process, with the state the local status service last reported for it.
''' </summary>
Public Class MonitorJob
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private m_Status As JobObjectStatus

    Public Sub New(JobName As String)
        Me.JobName = JobName
    End Sub

    Public ReadOnly Property JobName As String
    Public Property ScheduleId As Integer
    ''' <summary>The job id of the running SyncFiles, which its commands name.</summary>
    Public Property JobID As Guid
    Public Property ExecID As Integer
    ''' <summary>Only enabled jobs are started.</summary>
    Public Property IsEnabled As Boolean
    ''' <summary>UTC time of the last start; 1/1/1900 before any.</summary>
    Public Property LastStarted As Date = #1/1/1900#
    ''' <summary>The user of this computer stopped the job.</summary>
    Public Property StoppedByClient As Boolean

    Public Property Status As JobObjectStatus
        Get
            Return m_Status
        End Get
        Set(value As JobObjectStatus)
            m_Status = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(""))
        End Set
    End Property

    Public ReadOnly Property IsRunning As Boolean
        Get
            Return m_Status = JobObjectStatus.Running OrElse m_Status = JobObjectStatus.Monitoring OrElse m_Status = JobObjectStatus.Busy
        End Get
    End Property

    ''' <summary>Asks the running job, through the local status service, to stop.</summary>
    Public Sub Cancel()
        Dim Command As New ZendaTec.CommandRequest With {.CommandType = ZendaTec.CommandRequest.CommandTypes.CancelJob, .JobId = JobID,
            .DBGuid = g_LocalDBGuid, .ScheduleId = ScheduleId, .RequestorMachine = Environment.MachineName}
        ServiceSet.LocalServiceItem.StatusSendCommand(Command)
        If Command.ExData IsNot Nothing Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Cancel of job {0}: {1}", JobName, Command.ExData.Message), True, True)
    End Sub
End Class
