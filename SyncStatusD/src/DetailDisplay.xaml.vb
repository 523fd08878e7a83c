''' <summary>
''' The status window of a job: its messages, and Cancel, which asks in the cancel-job dialog what to
''' do and sends the answer to the job.
''' </summary>
Public Class DetailDisplay

    Private Const ModuleName As String = "DetailDisplay"

    ''' <summary>The last answer of the cancel-job dialog.</summary>
    Friend Property CancelChoice As SyncCancelChoices = SyncCancelChoices.IgnoreRequest
    ''' <summary>Whether the job's locks are kept when it is cancelled.</summary>
    Friend Property PreserveLocks As Boolean

    Public Sub New()
        cMELRADEX = New MELRADEXCommon("SureSync", MELRADEXCommon.ProductIds.SureSync, MELRADEX_ProductVersion,
                                       MELRADEX_AssemblyFileVersion, True, MELRADEXCommon.MELRADEXProgramIds.Unassigned)
        g_WPFThemes = New MELRADEXWPFLib.WPFTheme(cMELRADEX, Application.Current, "")
        frmStatus = Me
        InitializeComponent()
    End Sub

    Private Sub DetailDisplay_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        g_WPFThemes.SetWindowToTheme(Me)
        txtMessages.Text = g_CurrentStatus.Messages
        Try
            ProcessCommandLine(Environment.GetCommandLineArgs)
            ' After Globals' handler, which keeps the package.
            AddHandler ServiceSet.StatusPackages, Sub() Dispatcher.BeginInvoke(Sub() txtMessages.Text = g_CurrentStatus.Messages)
            FollowJob()
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Dim RoutineFrame As Integer
        Try
            RoutineFrame = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".btnCancel_Click", -2)
            Dim Locks As Boolean = PreserveLocks
            Dim IsMonitor As Boolean = g_CurrentStatus.JobStatus.JobType = MELRADEXEnumLib.MELRADEXEnums.SyncObjectTypes.stMonitor
            CancelChoice = New CancelJobDialog With {.Owner = Me}.GetUserResponse(IsMonitor, Locks)
            PreserveLocks = Locks
            Dim Sent As ZendaTec.CommandRequest = SendCancelJob(CancelChoice, PreserveLocks)
            If Sent IsNot Nothing AndAlso Sent.ExData IsNot Nothing Then g_WPFThemes.DisplayAlert(Sent.ExData.Message, Me)
        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex, Me, "", "")
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineFrame)
        End Try
    End Sub

End Class

''' <summary>The status window, kept apart from Globals, whose logic runs without WPF.</summary>
Friend Module StatusWindow
    Friend frmStatus As DetailDisplay
End Module
