Imports System.ComponentModel
Imports MELRADEXComServiceSetLib

''' <summary>
''' A scheduler this client works with: its configuration, the connection to its agent's services
''' and what the connection found out. ConnectionStatusChanged tells a bound view to show it again.
''' </summary>
Public Class SchedulerServiceItem
    Implements INotifyPropertyChanged, IComparable(Of SchedulerServiceItem)

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New(ServiceConfig As ValriRiaLib.ServiceConfig, ComService As ComServiceItem)
        Me.ServiceConfig = ServiceConfig
        Me.ComService = ComService
    End Sub

    Public ReadOnly Property ServiceConfig As ValriRiaLib.ServiceConfig
    Public ReadOnly Property ComService As ComServiceItem
    Public Property ToolTipMessage As String = ""
    ''' <summary>The scheduler accepted this client's subscription (or sent it job definitions).</summary>
    Public Property Licensed As Boolean
    ''' <summary>The scheduler holds job definitions for this client.</summary>
    Public Property ConfiguredOnServer As Boolean
    Public Property SchedulerRunning As Boolean
    ''' <summary>The user was last told that the scheduler is connected; cleared by a failure.</summary>
    Public Property ReportedAsConnected As Boolean
    ''' <summary>Job definitions were asked for and their jobs are not started yet.</summary>
    Public Property JobStartsArePending As Boolean
    ''' <summary>UTC time before which no new connection to the scheduler is tried.</summary>
    Public Property NextConnectionAttempt As Date = #1/1/1900#

    Public ReadOnly Property DisplayName As String
        Get
            Return ComService.DisplayName
        End Get
    End Property

    ''' <summary>Tells a bound view that every property may have changed.</summary>
    Public Sub ConnectionStatusChanged()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(""))
    End Sub

    ''' <summary>Schedulers sort by their names.</summary>
    Public Function CompareTo(other As SchedulerServiceItem) As Integer Implements IComparable(Of SchedulerServiceItem).CompareTo
        Return String.Compare(DisplayName, other.DisplayName, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Overrides Function ToString() As String
        Return DisplayName
    End Function
End Class
