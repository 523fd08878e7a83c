' Runs a WPF window that lists the servers recorded as hosting the scheduler service, shows each
' one's service status, and lets the user start, stop, pause, remove, add, install or uninstall
' the local scheduler. Refreshing, installing and uninstalling run on BackgroundWorkers: their
' DoWork handlers reach the UI only through the Dispatcher, and their RunWorkerCompleted handlers
' run on the UI thread, set the install and uninstall buttons, and hide the busy indicator. A
' refresh rebuilds the observable collection bound to the list. If any server reports a pending
' state, a one-shot one-second timer starts another refresh, so the display polls until every
' status settles. One ServiceController field is shared and re-targeted by several routines, and
' most routines pair a push on the common tracing stack with a pop in Finally. The Loaded handler
' must run first, because it creates the timer and the service and server sets and binds the
' collection before the first refresh.
Imports System.ComponentModel
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports System.Windows
Imports System.Windows.Input
Imports SystemSettings = DorleTra.SystemSettings
Imports MELRADEXCommon = DorleTra.MELRADEXCommon
Imports MELRADEXConvert = DorleTra.MELRADEXConvert
Imports MELRADEXComServiceSet = MELRADEXComServiceSetLib.ComServiceSet
Imports MELRADEXComServiceItem = MELRADEXComServiceSetLib.ComServiceItem
Imports MELRADEXServerItem = QuaroTo.MELRADEXServerItem
Imports MELRADEXServerSet = QuaroTo.MELRADEXServerSet
Imports MELRADEXWPFLib


Public Class SyncSchedMgr
  Implements INotifyPropertyChanged

  ''' <summary>
  ''' Joined to the product trace prefix in the Loaded handler to form this window's log file name
  ''' prefix.
  ''' </summary>
  Const ModuleName As String = "SyncSchedMgr"

  ''' <summary>
  ''' Created in Loaded, used there to build the server set and to get the local service item, and
  ''' disposed when the window closes.
  ''' </summary>
  Dim ServiceSet As MELRADEXComServiceSet
  Dim StatusServer As MELRADEXComServiceItem

  Private m_LastDBGuid As String = ""
  ''' <summary>
  ''' One controller shared by pause, status, start, stop and install code. Each of them points it
  ''' at a machine and service name before use, so its target is whatever was set last.
  ''' </summary>
  Dim SchedCtl As ServiceController = Nothing
  ''' <summary>
  ''' Created in Loaded with AutoReset off, so each Elapsed fires once. It is only re-armed by a
  ''' refresh that finds a pending status.
  ''' </summary>
  Dim WithEvents StatusTimer As Timers.Timer
  ''' <summary>
  ''' The three workers are created lazily on first use. Their IsBusy checks stop a second run of
  ''' the same operation from starting while one is active.
  ''' </summary>
  Private WithEvents m_BackgroundRefreshList As BackgroundWorker
  Private WithEvents m_BackgroundUninstallScheduler As BackgroundWorker
  Private WithEvents m_BackgroundInstallScheduler As BackgroundWorker


  ''' <summary>
  ''' Set as the Source of the ServerListCollection resource in Loaded. It must only be changed on
  ''' the UI thread, which is why the worker adds to it and clears it through Dispatcher delegates.
  ''' </summary>
  Protected m_SchedCollection As New ObjectModel.ObservableCollection(Of ServerListItem)

  Private m_BusyMessage As String = "Loading ..."
  Private m_ProgressMessage As String = ""

  ''' <summary>
  ''' The common object is built with default product settings. It is then switched to the alternate
  ''' product name and id when that product's executable sits in the application folder, so later
  ''' service names and icons follow that product.
  ''' </summary>
  Public Sub New()

    ' ADDED FOR MIGRATEPRO - When run from MigratePro.exe, override the default product settings to "MigratePro"
    cMELRADEX = New MELRADEXCommon("SureSync", MELRADEXCommon.ProductIds.SureSync, MELRADEX_ProductVersion, _
                         MELRADEX_AssemblyFileVersion, True, MELRADEXCommon.MELRADEXProgramIds.SchedMgr)
    If IO.File.Exists(AppPath & "MigratePro.exe") Then
      cMELRADEX.ProductName = "MigratePro"
      cMELRADEX.MELRADEX_ProductId = MELRADEXCommon.ProductIds.MigratePro
    End If

    ' The theme helper is created before InitializeComponent builds the window.
    g_WPFThemes = New WPFTheme(cMELRADEX, Application.Current, "")
    InitializeComponent()


  End Sub

  ''' <summary>
  ''' The setter goes through UpdateBusyMessage, so it can be assigned from a worker thread. Binding
  ''' sees the change through PropertyChanged.
  ''' </summary>
  Public Property BusyMessage() As String
    Get
      Return m_BusyMessage
    End Get
    Set(value As String)
      UpdateBusyMessage(value)
    End Set
  End Property

  ''' <summary>
  ''' Set from the refresh worker thread while it runs. Like BusyMessage, it is routed through the
  ''' Dispatcher and raises PropertyChanged.
  ''' </summary>
  Public Property ProgressMessage() As String
    Get
      Return m_ProgressMessage
    End Get
    Set(value As String)
      UpdateProgressMessage(value)
    End Set
  End Property

  ''' <summary>
  ''' Collects credentials, then installs the scheduler in the background. The user name and
  ''' password are passed as installer command-line switches, along with an empty log-file switch.
  ''' </summary>
  Private Sub InstallScheduler_Click(sender As Object, e As RoutedEventArgs)
    Dim ndx As Integer
    Try
      ndx = cMELRADEX.MELRADEX_RoutinePush("SyncSchedMgr.cmdInstall_Click", MELRADEXCommon.ProductIds.Undefined)

      Dim frmLogon As SchedLogonForm
      Dim user As String = ""
      Dim pwd As String = ""
      frmLogon = New SchedLogonForm(user, pwd, False, True)
      frmLogon.Title = MELRADEX_Msg(3962) ' Install Scheduler
      ' ShowDialog returns a nullable Boolean. Both a cancel (False) and Nothing take the
      ' cancelled branch.
      If frmLogon.ShowDialog() Then
        If m_BackgroundInstallScheduler Is Nothing Then m_BackgroundInstallScheduler = New BackgroundWorker
        ' If an install is already running, the click is ignored without a message. Finally still
        ' pops the trace entry.
        If m_BackgroundInstallScheduler.IsBusy Then Exit Sub
        BusyMessage = MELRADEX_Msg(5487) ' Installing ...
        BusyIndicator.IsBusy = True
        m_BackgroundInstallScheduler.RunWorkerAsync(New String() {"/LogFile=", "/username=" & _
            frmLogon.txtUserId.Text, "/password=" & frmLogon.txtPassword.Password})
      Else
        DispatchAlertMsg(MELRADEX_Msg(3966)) ' "Scheduler installation was cancelled."
      End If
      frmLogon = Nothing
      Exit Sub

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me, "", "")
      BusyIndicator.IsBusy = False
      Exit Sub

    Finally
      cMELRADEX.MELRADEX_RoutinePop(ndx)
    End Try

  End Sub

  ''' <summary>
  ''' Starts the uninstall worker. The busy indicator stays up until the completed handler either
  ''' hides it or hands off to a refresh, which hides it.
  ''' </summary>
  Private Sub UninstallScheduler_Click(sender As Object, e As RoutedEventArgs)
    Dim ndx As Integer
    Try
      ndx = cMELRADEX.MELRADEX_RoutinePush("SyncSchedMgr.UninstallScheduler_Click", MELRADEXCommon.ProductIds.Undefined)

      If m_BackgroundUninstallScheduler Is Nothing Then m_BackgroundUninstallScheduler = New BackgroundWorker
      If m_BackgroundUninstallScheduler.IsBusy Then Exit Sub

      BusyIndicator.BusyContent = MELRADEX_Msg(5488) ' Uninstalling...
      BusyIndicator.IsBusy = True

      m_BackgroundUninstallScheduler.RunWorkerAsync()
      Exit Sub

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me, "", "")
      Exit Sub

    Finally
      cMELRADEX.MELRADEX_RoutinePop(ndx)
    End Try

  End Sub


  ''' <summary>
  ''' Safe to call repeatedly, for example from the timer and after each button action. A call made
  ''' while a refresh is running returns at once and does nothing.
  ''' </summary>
  Friend Sub RefreshServerList()
    Dim ndx As Integer
    Try
      ndx = cMELRADEX.MELRADEX_RoutinePush("SyncSchedMgr.RefreshServerList", MELRADEXCommon.ProductIds.Undefined)

      If m_BackgroundRefreshList Is Nothing Then m_BackgroundRefreshList = New BackgroundWorker
      If m_BackgroundRefreshList.IsBusy Then Exit Sub

      BusyMessage = MELRADEX_Msg(5489) ' Loading Server Set...
      BusyIndicator.IsBusy = True

      m_BackgroundRefreshList.RunWorkerAsync()
      Exit Sub

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      Exit Sub

    Finally
      cMELRADEX.MELRADEX_RoutinePop(ndx)
    End Try

  End Sub

  Private Sub ClearServerCollection()
    m_SchedCollection.Clear()
  End Sub

  ''' <summary>
  ''' Runs on the UI thread through AddToServerCollectionDelegate, because the bound collection
  ''' cannot be changed from the worker.
  ''' </summary>
  Private Sub AddToServerCollection(srvritem As ServerListItem)
    m_SchedCollection.Add(srvritem)
  End Sub

  Private Sub CmdHelp_Executed(sender As System.Object, e As ExecutedRoutedEventArgs)
    Try
      ' Opens help topic 60 in the shared help namespace. A failure is reported but not rethrown.
      System.Windows.Forms.Help.ShowHelp(Nothing, cSyncCommon.HelpNamespace, _
          System.Windows.Forms.HelpNavigator.TopicId, "60")
    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me, "", "")
    End Try
  End Sub


  ''' <summary>
  ''' Hides the window before disposing the service set so the user does not wait on teardown. Then
  ''' it releases the shared controller and stops the log.
  ''' </summary>
  Private Sub SyncSchedMgr_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
    Dim ndx As Integer
    Try
      ndx = cMELRADEX.MELRADEX_RoutinePush("SyncSchedMgr.FSPISchedMgr_FormClosing", MELRADEXCommon.ProductIds.Undefined)

      If ServiceSet IsNot Nothing Then
        Me.Hide()
        StatusServer = Nothing
        ServiceSet.Dispose()
        ServiceSet = Nothing
      End If

      If SchedCtl IsNot Nothing Then
        SchedCtl.Dispose()
        SchedCtl = Nothing
      End If

      cMELRADEX.cMELRADEXLog.LogStop()

      Exit Sub

    Catch ex As Exception
      MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
      Exit Sub

    Finally
      cMELRADEX.MELRADEX_RoutinePop(ndx)
    End Try

  End Sub

  ''' <summary>
  ''' Button states follow the selected item's cached Status from the last refresh. Stopped allows
  ''' only Start, Paused allows Start and Stop, Running allows Stop and Pause, and any other state
  ''' (pending or unknown) disables all three.
  ''' </summary>
  Private Sub EnableStartStop()
    Try
      If listServers.SelectedItem Is Nothing Then
        cmdStart.IsEnabled = False
        cmdStop.IsEnabled = False
        cmdPause.IsEnabled = False
      Else
        Dim srvritem As ServerListItem = listServers.SelectedItem

        ' Go through the possible statuses and enable the buttons appropriatelty.
        Select Case srvritem.Status
          Case ServiceControllerStatus.Stopped
            cmdStart.IsEnabled = True
            cmdStop.IsEnabled = False
            cmdPause.IsEnabled = False
          Case ServiceControllerStatus.Paused
            cmdStart.IsEnabled = True
            cmdStop.IsEnabled = True
            cmdPause.IsEnabled = False
          Case ServiceControllerStatus.Running
            cmdStart.IsEnabled = False
            cmdStop.IsEnabled = True
            cmdPause.IsEnabled = True
          Case Else
            cmdStart.IsEnabled = False
            cmdStop.IsEnabled = False
            cmdPause.IsEnabled = False
        End Select

        Try
          ' Pause visibility comes from the shared controller as it was last targeted, not from
          ' the selected row. If the controller is Nothing or the query fails, the catch hides
          ' Pause.
          If SchedCtl.CanPauseAndContinue = True Then
            cmdPause.Visibility = Windows.Visibility.Visible
          Else
            cmdPause.Visibility = Windows.Visibility.Hidden
          End If

        Catch ex As Exception
          cmdPause.Visibility = Windows.Visibility.Hidden
        End Try
      End If

      ' Remove is allowed exactly when Stop is not. For example, a Running row disables Remove,
      ' while a Stopped row, an unknown status, or no selection enables it.
      cmdRemove.IsEnabled = Not cmdStop.IsEnabled

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me, "", "")
    End Try

  End Sub

  ''' <summary>
  ''' Returns True only when the service reports that it can pause and Pause returns. The alert path
  ''' and the exception path both leave the result False, so callers skip the refresh.
  ''' </summary>
  Private Function SchedulerPause(MachineName As String) As Boolean
    Dim ndx As Integer
    Dim retval As Boolean = False
    Try
      ndx = cMELRADEX.MELRADEX_RoutinePush("SyncSchedMgr.SchedulerPause", MELRADEXCommon.ProductIds.Undefined)

      If SchedCtl Is Nothing Then SchedCtl = New ServiceController
      SchedCtl.MachineName = MachineName
      ' The service name is the current product name plus a fixed suffix. The same rule is used in
      ' every place that targets the scheduler service.
      SchedCtl.ServiceName = cMELRADEX.ProductName & "Scheduler8"

      If SchedCtl.CanPauseAndContinue Then
        SchedCtl.Pause()
        retval = True
      Else
        DispatchAlertMsg(String.Format(MELRADEX_Msg(3126), MachineName)) ' ##1: 'Not possible to pause the service on server ##!'

      End If

    Catch ex As Exception
      cSyncCommon.DebugNotify(ex, _
                 String.Format(MELRADEX_Msg(3127), MachineName), MsgBoxStyle.Critical)              ' ##1: 'An error occurred while attempting to pause the service on server ##!'"

    Finally
      cMELRADEX.MELRADEX_RoutinePop(ndx)
    End Try

    Return retval

  End Function

  Private Sub Pause_Click(sender As Object, e As RoutedEventArgs)
    Dim ndx As Integer
    Try
      ndx = cMELRADEX.MELRADEX_RoutinePush("SyncSchedMgr.cmdPause_Click", MELRADEXCommon.ProductIds.Undefined)

      If listServers.SelectedItem Is Nothing Then
        DispatchAlertMsg(MELRADEX_Msg(5490)) ' Please select a server by clicking on it then press the ... button again.'
        Return
      End If

      ' The list rows are ServerListItem objects, so the cast exposes the underlying server record
      ' and its name.
      If SchedulerPause(CType(listServers.SelectedItem, ServerListItem).Server.ServerName) Then
        RefreshServerList()
      End If

      Exit Sub

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me, "", "")
      Exit Sub

    Finally
      cMELRADEX.MELRADEX_RoutinePop(ndx)
    End Try

  End Sub

  Private Sub listServers_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)
    EnableStartStop()
  End Sub

  Private Sub Stop_Click(sender As Object, e As RoutedEventArgs)
    Dim ndx As Integer
    Try
      ndx = cMELRADEX.MELRADEX_RoutinePush("SyncSchedMgr.cmdStop_Click", MELRADEXCommon.ProductIds.Undefined)

      If listServers.SelectedItem Is Nothing Then
        DispatchAlertMsg(MELRADEX_Msg(820)) ' Please select a server by clicking on it then press the ... button again.'
        Return
      End If

      ' The shared controller is passed to SchedulerStop, and the list is refreshed only when it
      ' reports success. Start_Click below follows the same pattern.
      If SchedulerStop(CType(listServers.SelectedItem, ServerListItem).Server.ServerName, SchedCtl) Then
        RefreshServerList()
      End If

      Exit Sub

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me, "", "")
      Exit Sub

    Finally
      cMELRADEX.MELRADEX_RoutinePop(ndx)
    End Try

  End Sub

  Private Sub Start_Click(sender As Object, e As RoutedEventArgs)
    Dim ndx As Integer
    Try
      ndx = cMELRADEX.MELRADEX_RoutinePush("SyncSchedMgr.cmdStart_Click", MELRADEXCommon.ProductIds.Undefined)

      If listServers.SelectedItem Is Nothing Then
        DispatchAlertMsg(MELRADEX_Msg(818)) ' Please select a server by clicking on it then press the ... button again.'
        Return
      End If

      If SchedulerStart(CType(listServers.SelectedItem, ServerListItem).Server.ServerName, SchedCtl) Then
        RefreshServerList()
      End If

      Exit Sub

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me, "", "")
      Exit Sub

    Finally
      cMELRADEX.MELRADEX_RoutinePop(ndx)
    End Try

  End Sub

  Private Sub Remove_Click(sender As Object, e As RoutedEventArgs)

    Dim ndx As Integer
    Try
      ndx = cMELRADEX.MELRADEX_RoutinePush("SyncSchedMgr.cmdRemove_Click", MELRADEXCommon.ProductIds.Undefined)

      If listServers.SelectedItem Is Nothing Then
        DispatchAlertMsg(MELRADEX_Msg(816)) ' Please select the computer to remove from the listbox.'
        Return
      End If

      ' Removal only changes the stored server record: the scheduler flag is cleared and the busy
      ' process id is reset to 0. The changes are saved, and the refresh then drops the row
      ' because the list shows only servers whose flag is set.
      Dim srvrItem As MELRADEXServerItem = CType(listServers.SelectedItem, ServerListItem).Server
      srvrItem.HasScheduler = False
      srvrItem.SchedBusyProcessId = 0
      SchedulersSaveUpdates()
      RefreshServerList()

      Exit Sub

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me, "", "")
      Exit Sub

    Finally
      cMELRADEX.MELRADEX_RoutinePop(ndx)
    End Try

  End Sub

  Private Sub Add_Click(sender As Object, e As RoutedEventArgs)
    Dim ndx As Integer
    Try
      ndx = cMELRADEX.MELRADEX_RoutinePush("SyncSchedMgr.cmdAdd_Click", MELRADEXCommon.ProductIds.Undefined)

      Dim addForm As New AddSchedulerForm

      ' After the add dialog confirms, the scheduler database reference is checked. The Finally
      ' makes sure the list is refreshed even when that check throws, and the exception then
      ' reaches the outer catch.
      If addForm.ShowDialog() Then
        Try
          CheckSchedulerDBChange()
        Finally
          RefreshServerList()
        End Try
      End If

      Exit Sub

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me, "", "")
      Exit Sub

    Finally
      cMELRADEX.MELRADEX_RoutinePop(ndx)
    End Try

  End Sub

  Private Sub StatusTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles StatusTimer.Elapsed
    Try
      ' Timers.Timer raises Elapsed on a thread-pool thread, so the refresh is marshalled to the
      ' UI thread. Invoke waits until RefreshServerList has queued the worker.
      Me.Dispatcher.Invoke(New RefershServerListDelegate(AddressOf RefreshServerList))

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me, "", "")
      ' Any failure turns the timer off, which stops the polling until a later refresh re-enables
      ' it.
      StatusTimer.Enabled = False
    End Try

  End Sub


  ''' <summary>
  ''' Runs off the UI thread. It reloads the server set from the database, rebuilds the bound
  ''' collection through the Dispatcher, and queries each scheduler host's service status one by
  ''' one. e.Result becomes True only if the whole pass completes.
  ''' </summary>
  Private Sub BackgroundRefreshList_DoWork(sender As System.Object, e As System.ComponentModel.DoWorkEventArgs) _
      Handles m_BackgroundRefreshList.DoWork
    Dim ndx As Integer
    Dim item As ServerListItem
    Dim DisplayName As String = ""
    e.Result = False
    Dim PendingFound As Boolean = False

    Try
      ndx = cMELRADEX.MELRADEX_RoutinePush("SyncSchedMgr.BackgroundRefreshList_DoWork", MELRADEXCommon.ProductIds.Undefined)

      ProgressMessage = MELRADEX_Msg(5491) ' Getting server set ...
      ServerSet.InitializeFromDatabase()

      ' The collection is cleared before the loop, so servers that no longer have a scheduler
      ' disappear from the list.
      Me.Dispatcher.Invoke(New ClearServerCollectionDelegate(AddressOf ClearServerCollection))

      Using enumer As IEnumerator(Of MELRADEXServerItem) = ServerSet.Servers.GetEnumerator

        While enumer.MoveNext()
          Dim server As MELRADEXServerItem = enumer.Current

          With server
            ProgressMessage = String.Format(MELRADEX_Msg(5492), .ServerName)
            If .HasScheduler Then
              item = New ServerListItem
              ' SchedulerStatus fills DisplayName, which becomes part of the row text. For
              ' example, a server S1 with display text X is shown as "S1 (X)".
              item.Status = SchedulerStatus(.ServerName, SchedCtl, DisplayName)
              item.DisplayName = .ServerName & " (" & DisplayName & ")"
              item.Server = enumer.Current

              ' Any of the four pending states marks the pass for a follow-up refresh.
              Select Case item.Status
                Case ServiceControllerStatus.StartPending, _
                ServiceControllerStatus.StopPending, ServiceControllerStatus.ContinuePending, _
                ServiceControllerStatus.PausePending
                  PendingFound = True
              End Select
              ' Invoke is synchronous, so each row is in the collection before the next server is
              ' queried.
              Me.Dispatcher.Invoke(New AddToServerCollectionDelegate(AddressOf AddToServerCollection), New Object() {item})
            End If
          End With
        End While
      End Using

      ' A pending status arms the one-shot timer for one second, so the list keeps re-polling
      ' about once a second until no server is pending. Otherwise the timer is turned off.
      If PendingFound Then
        StatusTimer.Interval = 1000
        StatusTimer.Enabled = True
      Else
        StatusTimer.Enabled = False
      End If
      e.Result = True
      Exit Sub

    Catch ex As Exception
      ' Exceptions are handled here rather than left to the worker, so the completed handler
      ' normally sees no Error even after a failed pass.
      g_WPFThemes.DebugNotify(ex, Me, "", "")
      Exit Sub

    Finally
      cMELRADEX.MELRADEX_RoutinePop(ndx)
    End Try

  End Sub


  ''' <summary>
  ''' Runs on the UI thread. It probes the local scheduler service to decide which of Install or
  ''' Uninstall to enable, then updates the start and stop buttons. Its Finally hides the busy
  ''' indicator, including the early exit on an error.
  ''' </summary>
  Private Sub BackgroundRefreshList_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) _
      Handles m_BackgroundRefreshList.RunWorkerCompleted
    Try
      If e.Error IsNot Nothing Then
        Exit Sub
      End If

      Try
        ProgressMessage = MELRADEX_Msg(5493) ' Checking installation of Scheduler ...
        If SchedCtl Is Nothing Then SchedCtl = New ServiceController
        SchedCtl.MachineName = cMELRADEX.MELRADEX_GetComputerName
        SchedCtl.ServiceName = cMELRADEX.ProductName & "Scheduler8"

        ' Reading CanPauseAndContinue on a service that does not exist throws, so this read
        ' doubles as the installed test. Success means the service is installed (Uninstall
        ' enabled), and an exception means it is not (Install enabled).
        If SchedCtl.CanPauseAndContinue Then
          cmdPause.Visibility = Windows.Visibility.Visible
        Else
          cmdPause.Visibility = Windows.Visibility.Hidden
        End If
        cmdInstall.IsEnabled = False
        cmdUninstall.IsEnabled = True

      Catch ex As Exception
        cmdInstall.IsEnabled = True
        cmdUninstall.IsEnabled = False

      End Try

      ' Update the install/uninstall commands according to our ability to install / uninstall
      ' the Scheduler and the state of the server list


      EnableStartStop()
      Exit Sub

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      Exit Sub

    Finally
      ProgressMessage = ""
      BusyIndicator.IsBusy = False
    End Try

  End Sub

  ''' <summary>
  ''' Uninstalls the scheduler executable from the application folder, then probes the local
  ''' service. e.Result is True whenever it gets past the probe, whichever branch the probe took.
  ''' </summary>
  Private Sub BackgroundUninstallScheduler_DoWork(sender As System.Object, e As System.ComponentModel.DoWorkEventArgs) _
      Handles m_BackgroundUninstallScheduler.DoWork
    e.Result = False

    Dim ndx As Integer
    Try
      ndx = cMELRADEX.MELRADEX_RoutinePush("SyncSchedMgr.BackgroundUninstallScheduler_DoWork", MELRADEXCommon.ProductIds.Undefined)
      Dim sbMsg As New System.Text.StringBuilder(256)

      Dim installerObj As New AssemblyInstaller()
      Dim savedState As New Hashtable()
      installerObj.Path = AppPath & "SyncScheduler.exe"
      ' With UseNewContext False, the installer uses the fresh InstallContext assigned on the next
      ' line instead of creating its own.
      installerObj.UseNewContext = False
      installerObj.Context = New InstallContext()
      savedState.Clear()
      installerObj.Uninstall(savedState)

      Try
        SchedCtl = New ServiceController

        SchedCtl.MachineName = cMELRADEX.MELRADEX_GetComputerName
        SchedCtl.ServiceName = cMELRADEX.ProductName & "Scheduler8"
        ' Reading Status is the probe. If it succeeds, the first message is shown. If it throws,
        ' the catch shows the other message and marks the local server record as having no
        ' scheduler in the database.
        Dim SchedStatus As ServiceControllerStatus = SchedCtl.Status

        DispatchAlertMsg(MELRADEX_Msg(3133)) ' Scheduler uninstalled successfully'
      Catch ex As Exception
        ' Exceptions are throw if there is not scheduler present
        DispatchAlertMsg(String.Format(MELRADEX_Msg(3134), cMELRADEX.MELRADEX_GetComputerName))

        ' Exception indicates no Scheduler
        Dim MELRADEXSrvr As MELRADEXServerItem = ServerSet.FindServer(cMELRADEX.MELRADEX_GetComputerName())
        If MELRADEXSrvr IsNot Nothing Then
          MELRADEXSrvr.HasScheduler = False
          ServerSet.UpdateDatabase()
        End If

      End Try

      e.Result = True
      Exit Sub

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me, "", "")
      Exit Sub

    Finally
      cMELRADEX.MELRADEX_RoutinePop(ndx)
    End Try

  End Sub

  ''' <summary>
  ''' On success, Install is enabled, Uninstall is disabled, and a refresh starts whose completion
  ''' hides the busy indicator. On failure or an error, the indicator is hidden here because no
  ''' refresh will do it.
  ''' </summary>
  Private Sub BackgroundUninstallScheduler_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) _
      Handles m_BackgroundUninstallScheduler.RunWorkerCompleted
    Dim ndx As Integer
    Try
      ndx = cMELRADEX.MELRADEX_RoutinePush("SyncSchedMgr.BackgroundUninstallScheduler_RunWorkerCompleted", MELRADEXCommon.ProductIds.Undefined)
      If e.Error Is Nothing AndAlso CType(e.Result, Boolean) Then
        cmdInstall.IsEnabled = True
        cmdUninstall.IsEnabled = False
        RefreshServerList()
      Else
        BusyIndicator.IsBusy = False
      End If

      Exit Sub

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      BusyIndicator.IsBusy = False
      Exit Sub

    Finally
      cMELRADEX.MELRADEX_RoutinePop(ndx)
    End Try

  End Sub

  ''' <summary>
  ''' Installs and commits the scheduler executable, passing the switches built in the click handler
  ''' as its command line. Success means the local service then reads as Stopped, and in that case
  ''' the server record is flagged and saved.
  ''' </summary>
  Private Sub BackgroundInstallScheduler_DoWork(sender As System.Object, e As System.ComponentModel.DoWorkEventArgs) Handles m_BackgroundInstallScheduler.DoWork
    e.Result = False

    Dim ndx As Integer
    Try
      ndx = cMELRADEX.MELRADEX_RoutinePush("SyncSchedMgr.cmdInstall_Click", MELRADEXCommon.ProductIds.Undefined)
      Dim sbMsg As New System.Text.StringBuilder(256)

      Dim assemInstall As New AssemblyInstaller()
      Dim savedState As New Hashtable()
      assemInstall.Path = AppPath & "SyncScheduler.exe"
      assemInstall.CommandLine = CType(e.Argument, String())
      assemInstall.UseNewContext = True
      savedState.Clear()
      ' Install and Commit share the same savedState table. Commit relies on the state that
      ' Install recorded in it.
      assemInstall.Install(savedState)


      assemInstall.Commit(savedState)

      ' The shared controller is cleared before the status query, so the query does not start from
      ' a controller targeted by an earlier call.
      SchedCtl = Nothing
      ' A freshly installed service is expected to be Stopped. Any other status shows the failure
      ' message and leaves e.Result False, so the completed handler only hides the busy indicator.
      If SchedulerStatus(cMELRADEX.MELRADEX_GetComputerName, SchedCtl, "") = ServiceControllerStatus.Stopped Then
        Dim MELRADEXSrvr As MELRADEXServerItem = ServerSet.FindServer(cMELRADEX.MELRADEX_GetComputerName)
        If MELRADEXSrvr IsNot Nothing Then
          MELRADEXSrvr.HasScheduler = True
          ServerSet.UpdateDatabase()
        End If

        SchedulersSaveUpdates()
        DispatchAlertMsg(String.Format(MELRADEX_Msg(3128), (cMELRADEX.MELRADEX_GetComputerName)))            ' ##1 Scheduler service was successfully installed
        e.Result = True

      Else
        DispatchAlertMsg(MELRADEX_Msg(3129) + MELRADEX_Msg(3130) + MELRADEX_Msg(3131) + MELRADEX_Msg(3132) _
                         & vbCrLf & vbCrLf & cMELRADEX.MELRADEXErr_Description)            ' Run  - unable to determine service status
      End If

      Exit Sub

    Catch ex As System.ComponentModel.Win32Exception
      DispatchAlertMsg(MELRADEX_Msg(3129) + MELRADEX_Msg(5494) + MELRADEX_Msg(3131) + MELRADEX_Msg(3132) _
                       & vbCrLf & vbCrLf & cMELRADEX.MELRADEXErr_Description)            ' Run  - unable to determine service status
      ' After the alert, the exception is rethrown, so the completed handler receives it in
      ' e.Error and takes its failure branch.
      Throw

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me, "", "")
      Exit Sub

    Finally
      cMELRADEX.MELRADEX_RoutinePop(ndx)
    End Try

  End Sub

  ''' <summary>
  ''' On success, this makes sure a scheduler connection file exists. When none is present, it
  ''' copies the main ADO.NET definition file in its place, and if that file is also missing it logs
  ''' an error. The copy runs only after the existence check, so it never overwrites an existing
  ''' file.
  ''' </summary>
  Private Sub BackgroundInstallScheduler_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_BackgroundInstallScheduler.RunWorkerCompleted

    Dim ndx As Integer
    Try
      ndx = cMELRADEX.MELRADEX_RoutinePush("SyncSchedMgr.BackgroundInstallScheduler_RunWorkerCompleted", MELRADEXCommon.ProductIds.Undefined)

      If e.Error Is Nothing AndAlso CType(e.Result, Boolean) Then
        cmdInstall.IsEnabled = False
        cmdUninstall.IsEnabled = True

        ' If a SchedulerDB.xml has not yet been created, create it
        ' Check for Scheduler connection file, if not exist, create it
        If IO.File.Exists(cAdoNet.DBInfoFolder & "SchedulerDB.xml") = False Then
          Dim dbDefinitonfile As String = cAdoNet.DBInfoFolder & "MELRADEXAdoNet.xml"
          If IO.File.Exists(dbDefinitonfile) Then
            ' Just replace MELRADEXAdoNet with the Scheduler name
            IO.File.Copy(dbDefinitonfile, cAdoNet.DBInfoFolder & "SchedulerDB.xml")
          Else
            cMELRADEX.MELRADEX_LogEvent("No database definition was found for the Scheduler. ", EventLogEntryType.Error, 0)
          End If
        End If

        RefreshServerList()
      Else
        BusyIndicator.IsBusy = False
      End If

      Exit Sub

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Nothing, "", "")
      BusyIndicator.IsBusy = False
      Exit Sub

    Finally
      cMELRADEX.MELRADEX_RoutinePop(ndx)
    End Try

  End Sub


  Private Sub UpdateProgressMessage(ByVal msg As String)
    Me.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Normal, _
                                       New SetProgressDelegate(AddressOf SetProgressMessage), msg)

  End Sub

  Private Sub SetProgressMessage(msg As String)
    ' Len returns 0 for Nothing as well as for an empty string, so a Nothing message is stored as
    ' an empty string.
    If Len(msg) = 0 Then
      m_ProgressMessage = ""
    Else
      m_ProgressMessage = msg
    End If

    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProgressMessage"))
  End Sub

  Private Sub UpdateBusyMessage(ByVal msg As String)
    Me.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Normal, _
                                       New SetBusyMessageDelegate(AddressOf SetBusyMessage), msg)

  End Sub


  Private Sub SetBusyMessage(msg As String)
    m_BusyMessage = msg

    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BusyMessage"))
  End Sub


  Private Sub DispatchAlertMsg(Message As String)
    ' On the UI thread, the alert is shown directly. From a worker thread, Invoke is synchronous,
    ' so the worker waits until DisplayAlert returns.
    If System.Threading.Thread.CurrentThread Is Me.Dispatcher.Thread Then
      DisplayAlert(Message)
    Else
      Me.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Normal, _
                           New DisplayAlertDelegate(AddressOf DisplayAlert), Message)
    End If

  End Sub

  Private Sub DisplayAlert(Message As String)
    g_WPFThemes.DisplayAlert(Message, Me, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
  End Sub

  Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

  Private Delegate Sub ClearServerCollectionDelegate()
  Private Delegate Sub AddToServerCollectionDelegate(srvritem As ServerListItem)
  Friend Delegate Sub RefershServerListDelegate()
  Private Delegate Sub DisplayAlertDelegate(Message As String)
  Private Delegate Sub SetProgressDelegate(msg As String)
  Private Delegate Sub SetBusyMessageDelegate(msg As String)

  ''' <summary>
  ''' Sets up logging and theming, then runs application initialization. If initialization fails,
  ''' the window closes before any set, timer or binding is created.
  ''' </summary>
  Private Sub SyncSchedMgr_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    Dim AppInit As New AppInitializeSchedMgr
    Dim ndx As Integer

    Try
      ' Reset the path and name of the service log file in case we want it to be different from the
      ' underlying service's log file
      cMELRADEX.cMELRADEXLog.StartFileNameWithDate = False
      ' The log naming is set before the first push on the tracing stack, so this window's trace
      ' entries use the new prefix.
      cMELRADEX.cMELRADEXLog.LogFileNamePrefix = cMELRADEX.ProductTracePrefix & ModuleName

      ndx = cMELRADEX.MELRADEX_RoutinePush("SyncSchedMgr.Form_Load", MELRADEXCommon.ProductIds.Undefined)
      g_WPFThemes.SetWindowToTheme(Me)
      g_WPFThemes.SetPanelToTheme(panelPage, Nothing, Nothing, Nothing, True, True, False)
      g_WPFThemes.SetPanelToTheme(panelBusy, Nothing, Nothing, Nothing, True, True, False)

      ' Set the binding to the busy indicator
      BusyIndicator.DataContext = Me

      Dim initok As Boolean = AppInit.AppInit()
      AppInit = Nothing

      If cMELRADEX.ProductCategory = MELRADEXCommon.ProductCategories.MigratePro Then
        ' Rename MigratePro Scheduler - Generic icon will be used by default
        Me.Icon = CType(Application.Current.Resources("MigrateProIcon"), System.Windows.Media.Imaging.BitmapImage)
      Else
        Me.Icon = CType(Application.Current.Resources("SureSyncIcon"), System.Windows.Media.Imaging.BitmapImage)
      End If


      If initok = True Then
        ' The timer must exist before the first refresh, because the refresh worker sets its
        ' Interval and Enabled.
        StatusTimer = New Timers.Timer
        StatusTimer.AutoReset = False
        BusyIndicator.IsBusy = True

        ' Global modular
        ServiceSet = New MELRADEXComServiceSet(cMELRADEX)

        ServerSet = New MELRADEXServerSet(cMELRADEX, ServiceSet, cAdoNet)
        ServerSet.InitializeFromDatabase()

        StatusServer = ServiceSet.LocalServiceItem

        ' The bound collection is attached to the XAML view source before the first refresh fills
        ' it.
        CType(Me.Resources("ServerListCollection"), Windows.Data.CollectionViewSource).Source = m_SchedCollection

        RefreshServerList()
      Else
        Me.Close()
      End If

      Exit Sub

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex, Me, "", "")
      Exit Sub

    Finally
      cMELRADEX.MELRADEX_RoutinePop(ndx)
    End Try
  End Sub

  Private Sub SyncSchedMgr_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
    WPFScreen.FitOntoScreen(Me, e)
  End Sub

  ''' <summary>
  ''' Checks to see if the SchedulerDB path has changed and updates the Scheduler service
  ''' to reference the current database.
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub CheckSchedulerDBChange()
    Dim ndx As Integer
    Try
      ndx = cMELRADEX.MELRADEX_RoutinePush("SyncSchedMgr.CheckSchedulerDBChange", _
                                 MELRADEXCommon.ProductIds.Undefined)


      ' The server set is reloaded first, so the local server's scheduler flag reflects what the
      ' add dialog saved.
      ServerSet.InitializeFromDatabase()

      Dim DBIsChanged As Boolean = False

      ' Update server set to reflect if scheduler current exists

      If ServerSet.LocalServer IsNot Nothing AndAlso ServerSet.LocalServer.HasScheduler Then
        'If a change to the database is detected update the scheduler service 
        Dim DBXMLFileName As String = cMELRADEX.SharedDataFolderForProductVersion & "SchedulerDB.xml"

        Dim jetPath As String = ""
        Dim sqlServerName As String = ""
        Dim failOverPartner As String = ""
        Dim regName1 As String = ""
        Dim regName2 As String = ""
        Dim sqlDBName As String = ""

        ' If the scheduler connection file is missing or has no rows, every stored value stays an
        ' empty string. That is then treated as a Jet definition with an empty path.
        If IO.File.Exists(DBXMLFileName) Then

          ' Load the Scheduler database definition into a datatable...
          Dim m_dtAdoNet As New System.Data.DataTable("MELRADEXAdoNet")
          With m_dtAdoNet
            .Columns.Add("JetPath", GetType(String))
            .Columns.Add("SQLServerName", GetType(String))
            .Columns.Add("SQLDBName", GetType(String))
            .Columns.Add("Register1", GetType(String))
            .Columns.Add("Register2", GetType(String))
            .Columns.Add("SQLFailoverPartner", GetType(String))
            .ReadXml(DBXMLFileName)
            .AcceptChanges()
            If .Rows.Count > 0 Then
              jetPath = cMELRADEX.MELRADEX_StringFromObj(.Rows(0).Item("JetPath"))
              sqlServerName = cMELRADEX.MELRADEX_StringFromObj(.Rows(0).Item("SQLServerName"))
              sqlDBName = cMELRADEX.MELRADEX_StringFromObj(.Rows(0).Item("SQLDBName"))
              regName1 = cMELRADEX.MELRADEX_StringFromObj(.Rows(0).Item("Register1"))
              regName2 = cMELRADEX.MELRADEX_StringFromObj(.Rows(0).Item("Register2"))
              failOverPartner = cMELRADEX.MELRADEX_StringFromObj(.Rows(0).Item("SQLFailoverPartner"))
            End If
          End With

          m_dtAdoNet.Dispose()
        End If
        ' AndAlso binds tighter than OrElse. The stored definition counts as changed when it has
        ' no SQL database name and either its Jet path differs or the current database is not Jet,
        ' or when it has a SQL database name and either the database, server or failover partner
        ' differs or the current database is not SQL Server. For example, an empty SQLDBName, the
        ' same Jet path (compared case-insensitively) and a Jet database mean no change.
        If Len(sqlDBName) = 0 AndAlso (jetPath.ToLower <> cAdoNet.JetPath.ToLower OrElse Not cAdoNet.IsJet) OrElse _
            (Len(sqlDBName) > 0 AndAlso (sqlDBName.ToLower <> cAdoNet.SQLDBName.ToLower OrElse _
            sqlServerName.ToLower <> cAdoNet.SQLServerName.ToLower OrElse _
            failOverPartner.ToLower <> cAdoNet.SQLFailoverPartner.ToLower OrElse Not cAdoNet.IsSqlServer)) Then
          DBIsChanged = True

          ' Display Message
          g_WPFThemes.DisplayAlert("Your Scheduler Service has been modified to reference your current database. ", Nothing, Nothing, WindowStartupLocation.CenterOwner, Nothing, 400)
        End If

      End If

      ' On a change, the connection file is rewritten from the current connection settings, so the
      ' scheduler follows the database this program uses.
      If DBIsChanged Then
        cAdoNet.WriteConnectionInfo("", "SchedulerDB.xml")
      End If

      Exit Sub

    Catch ex As Exception
      ' The error is attached and then rethrown, so the caller's Finally still refreshes the list
      ' and its catch reports the failure.
      MELRADEXMsgManager4.MELRADEX_AssertErrAttach(ex, "", "")
      Throw

    Finally
      cMELRADEX.MELRADEX_RoutinePop(ndx)
    End Try
  End Sub

End Class
