''' <summary>
''' The scheduler service: its start creates the Scheduler and starts it with the service's
''' arguments, and its stop stops it.
''' </summary>
Public Class SyncScheduler
    Inherits System.ServiceProcess.ServiceBase

    Private m_Scheduler As SyncSchedulerLib.Scheduler

    Public Sub New()
        ' The name that the command-line tool and the scheduler manager start and stop.
        Me.ServiceName = "SureSyncScheduler8"
    End Sub

    Public Shared Sub Main()
        Run(New SyncScheduler)
    End Sub

    Protected Overrides Sub OnStart(args() As String)
        m_Scheduler = New SyncSchedulerLib.Scheduler
        m_Scheduler.OnStart(args)
    End Sub

    Protected Overrides Sub OnStop()
        m_Scheduler.OnStop()
    End Sub
End Class
