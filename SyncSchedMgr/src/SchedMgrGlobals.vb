' Holds the objects and command-line settings the Scheduler Manager shares across its code, and
' provides routines that save scheduler flags for servers and that start, stop and query the
' scheduler Windows service on a given machine. AppInitializeSchedMgr.AppInit fills in the library
' objects and ResourceMgr, and its ProcessCommandLine fills in the database names and register
' values. Those must be set before anything here uses them. Each service routine points a
' ServiceController at the machine and the service name, refreshes it, and then acts on its
' Status. Each routine that calls RoutinePush undoes it with RoutinePop in its Finally block.
Imports DorleTra
Imports MELRADEXDBLib4
Imports DorleTra.MELRADEXCommon
Imports MELRADEXWPFLib
Imports ValriRiaLib
Imports SyncDBLib
Imports MELRADEXLicenseLib4.MELRADEXCrypto
Imports QuaroTo
Imports System.ServiceProcess


Module SchedMgrGlobals
    '
    '   SchedMgrGlobals.vb  - Global definitions and data and utility routines for the Synchronizer Enterprise Open Architecture Component Sync Scheduler
    '
    '
    Private Const ModuleName As String = "SchedMgrGlobals"

    ''' <summary>
    ''' AppInit creates these in dependency order: cAdoNet first, then cSyncDBAccess built on it,
    ''' then cSyncCommon built on cSyncDBAccess.
    ''' </summary>
    Friend cSyncCommon As SyncCommonLib.SyncCommon
    Friend cSyncDBAccess As SyncDBLib.SyncDBAccess
    Friend cAdoNet As Global.MELRADEXDBLib4.MELRADEXAdoNet
    ''' <summary>
    ''' Loaded by AppInit from the resource set named "&lt;assembly name&gt;.SchedMgrResources" in
    ''' the executing assembly.
    ''' </summary>
    Public ResourceMgr As System.Resources.ResourceManager

    ''' <summary>
    ''' SchedulersSaveUpdates writes this set to the database, so it must be assigned first;
    ''' otherwise the failure is caught there and reported through g_WPFThemes.DebugNotify.
    ''' </summary>
    Friend ServerSet As MELRADEXServerSet
    '
    '   User interface variables
    '
    Friend g_WPFThemes As WPFTheme

    '
    '   Command line properties and associated variables
    '
    Public WrapTracingOn As Boolean
    ''' <summary>
    ''' These three have no initial value, so they stay Nothing when the command line is empty,
    ''' because ProcessCommandLine exits before assigning them; only one of JetDBName and SQLDBName
    ''' can be non-empty, since giving both is rejected.
    ''' </summary>
    Public JetDBName As String
    Public SQLDBName As String
    Public SQLDBServer As String
    Public SQLFailServer As String = ""
    ''' <summary>
    ''' Filled from /$ and /#: a value starting with "*" is kept as given, and any other value goes
    ''' through Symmetric.TranslateTo with 1 or 2; AppInit copies both into cAdoNet only after
    ''' ValidateDB returns 0.
    ''' </summary>
    Public Register1 As String = ""
    Public Register2 As String = ""


    Public Sub SchedulersSaveUpdates()
        Dim StackLevel As Integer
        '
        '   SchedulerUpdates - Save updated scheduler information
        '
        Try
            StackLevel = cMELRADEX.MELRADEX_RoutinePush("SchedMgrGlobals.SchedulersSaveUpdates", -2)

            ServerSet.UpdateDatabase()

        Catch ex As Exception
            g_WPFThemes.DebugNotify(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StackLevel)
        End Try

    End Sub


    ''' <summary>Marks the Servers given as having a scheduler and saves the server set.</summary>
    Public Sub SchedulersAdd(Servers As IEnumerable)
        ' Each element of the untyped collection is cast to MELRADEXServerItem, so an element of
        ' another type throws here and escapes to the caller before anything is saved; an empty
        ' collection still triggers a save.
        For Each Server As MELRADEXServerItem In Servers
            Server.HasScheduler = True
        Next
        SchedulersSaveUpdates()
    End Sub

    ''' <summary>
    ''' Because SchedCtl is ByRef, a controller created here when the caller passes Nothing is
    ''' handed back for reuse. True means only that Start or Continue was requested; it does not
    ''' wait for the new state.
    ''' </summary>
    Public Function SchedulerStart(MachineName As String, Optional ByRef SchedCtl As ServiceProcess.ServiceController = Nothing) As Boolean
        '
        '   SchedulerStart - Start service
        '
        Dim StackLevel As Integer

        SchedulerStart = False
        Try
            StackLevel = cMELRADEX.MELRADEX_RoutinePush("SchedMgrGlobals.SchedulerStart", -2)

            If SchedCtl Is Nothing Then
                SchedCtl = New ServiceProcess.ServiceController
            End If

            SchedCtl.MachineName = MachineName
            ' SchedulerStop and SchedulerStatus build the same service name, so all three must
            ' change together.
            SchedCtl.ServiceName = cMELRADEX.ProductName + "Scheduler8"

            '   Verify whether the service is ready for a start
            SchedCtl.Refresh()

            ' Status is read after Refresh so it is current. Paused leads to Continue and Stopped
            ' leads to Start; Running and every pending state show an alert and return False.
            If SchedCtl.Status = ServiceProcess.ServiceControllerStatus.Paused Then
                SchedCtl.Continue()
                SchedulerStart = True
            ElseIf SchedCtl.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                SchedCtl.Start()
                SchedulerStart = True
            Else
                g_WPFThemes.DisplayAlert(MELRADEX_Msg(5097))
            End If

        Catch ex As Exception
            g_WPFThemes.DisplayAlert(MELRADEXException.MELRADEX_ExceptionMessage(ex))
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StackLevel)
        End Try

    End Function

    Public Function SchedulerStop(MachineName As String, ByRef SchedCtl As ServiceProcess.ServiceController) As Boolean
        '
        '   SchedulerStop - Stop service
        '
        Dim StackLevel As Integer

        SchedulerStop = False

        Try
            StackLevel = cMELRADEX.MELRADEX_RoutinePush("SchedMgrGlobals.SchedulerStop", -2)

            If SchedCtl Is Nothing Then
                SchedCtl = New ServiceProcess.ServiceController
            End If

            SchedCtl.MachineName = MachineName
            SchedCtl.ServiceName = cMELRADEX.ProductName + "Scheduler8"

            '   Verify whether the service is ready for a stop
            SchedCtl.Refresh()

            ' A service that is already stopped counts as success; any other state, pending ones
            ' included, is stopped only when CanStop allows it.
            If SchedCtl.Status <> ServiceProcess.ServiceControllerStatus.Stopped Then
                If SchedCtl.CanStop = True Then
                    SchedCtl.Stop()
                    SchedulerStop = True
                Else
                    g_WPFThemes.DisplayAlert(String.Format(MELRADEX_Msg(2849), MachineName))
                End If
            Else
                SchedulerStop = True
            End If

        Catch ex As Exception
            g_WPFThemes.DisplayAlert(String.Format(MELRADEX_Msg(2850), MachineName) +
                                 MELRADEXException.MELRADEX_ExceptionMessage(ex))
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StackLevel)
        End Try

    End Function

    ''' <summary>
    ''' Returns -1 on failure, which is not a ServiceControllerStatus member; StatusDesc then holds
    ''' message 1851 instead of a state description.
    ''' </summary>
    Friend Function SchedulerStatus(MachineName As String, ByRef SchedCtl As ServiceProcess.ServiceController, Optional ByRef StatusDesc As String = "") As ServiceProcess.ServiceControllerStatus
        '
        '   SchedulerStatus - return Status of the named scheduler
        '
        Dim StackLevel As Integer

        Try
            StackLevel = cMELRADEX.MELRADEX_RoutinePush("SchedMgrGlobals.SchedulerStatus", -2)

            If SchedCtl Is Nothing Then
                SchedCtl = New ServiceProcess.ServiceController
            End If

            SchedCtl.MachineName = MachineName
            SchedCtl.ServiceName = cMELRADEX.ProductName + "Scheduler8"

            '   Refresh the current status of the service
            SchedCtl.Refresh()

            SchedulerStatus = SchedCtl.Status
            Select Case SchedCtl.Status
                Case ServiceProcess.ServiceControllerStatus.ContinuePending
                    StatusDesc = MELRADEX_Msg(2851)
                Case ServiceProcess.ServiceControllerStatus.Paused
                    StatusDesc = MELRADEX_Msg(2852)
                Case ServiceProcess.ServiceControllerStatus.PausePending
                    StatusDesc = MELRADEX_Msg(2853)
                Case ServiceProcess.ServiceControllerStatus.Running
                    StatusDesc = MELRADEX_Msg(2854)
                Case ServiceProcess.ServiceControllerStatus.StartPending
                    StatusDesc = MELRADEX_Msg(2855)
                Case ServiceProcess.ServiceControllerStatus.Stopped
                    StatusDesc = MELRADEX_Msg(2856)
                Case ServiceProcess.ServiceControllerStatus.StopPending
                    StatusDesc = MELRADEX_Msg(2857)
            End Select
        Catch ex As InvalidOperationException
            ' InvalidOperationException is handled quietly: the error state is cleared and the
            ' message attached, instead of the assert path used for other exceptions.
            StatusDesc = MELRADEX_Msg(1851)
            SchedulerStatus = -1
            cMELRADEX.MELRADEX_ErrClear()
            cMELRADEX.MELRADEX_ErrAttach(0, MELRADEXException.MELRADEX_ExceptionMessage(ex), True, False, -1,
                                False, 0, 0, Nothing, "")

        Catch ex As Exception
            StatusDesc = MELRADEX_Msg(1851)
            SchedulerStatus = -1
            Call MELRADEX_AssertErrAttach(ex, String.Format(MELRADEX_Msg(2858), MachineName))
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StackLevel)
        End Try
    End Function

    Public Sub AssertDebugNotify(Optional Exception As Exception = Nothing, Optional OptMsg As String = "", Optional OptIcon As MsgBoxStyle = Global.Microsoft.VisualBasic.MsgBoxStyle.Critical)
        ' Forwards to cSyncCommon, so it works only after AppInit has created that object.
        Call cSyncCommon.DebugNotify(Exception, OptMsg, OptIcon)
    End Sub
End Module
