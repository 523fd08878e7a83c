Imports MELRADEXENUMLib
Imports DorleTra
Imports MELRADEXDBLib4

Imports MELRADEXWPFThemeLib
Imports MELRADEXComServiceSetLib
Imports SelriTo
Imports SyncCommonLib
Imports SyncDBLib
Imports SyncObjSecurityLib
Imports SyncUtilLib

Public Class SyncEndpointAppInitialize
  Implements IDisposable

  Const ModuleName As String = "SyncEndpointAppInitialize"


  Public Function AppInit(ByVal NotifyIcon As System.Windows.Forms.NotifyIcon, ByVal Dispatcher As System.Windows.Threading.Dispatcher, _
                          ByVal ClientAppIcon As System.Windows.Media.ImageSource) As Boolean
    Const RoutineName As String = "AppInit"
    Dim Rtn As Integer
    AppInit = False

    Try

      'routine push
      Rtn = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & RoutineName)

      'process any valid command line arguments
      'since this package overrides many of the defaults passed back
      'to WPF, it should be called here at the beginning
      If Not SelriTo.AppInitUtil.ProcessCommandLine(cMELRADEX) Then
        cMELRADEX.cMELRADEXLog.InsertMsg("Command line not valid", True, True)
        Exit Function
      End If

      'If this are not running on a client workstation, show an error and terminate
      If cMELRADEX.IsWorkstation = False Then
        g_WPFThemes.DisplayAlert(MELRADEX_Msg(6282) & String.Format(MELRADEX_Msg(6283), Environment.MachineName, cMELRADEX.OperatingSystemName),
                                 Nothing, Nothing, Windows.WindowStartupLocation.CenterOwner)
        Exit Function
      End If

      'cache the local service set object now, it gets loaded on a background thread so it's ready when needed
      ServiceSet = SelriTo.AppInitUtil.GetConfiguredComServiceSet(cMELRADEX)


      'if this application must run as an administrator, shell execute to get ourselves a proper security context
      If (SelriTo.AppInitUtil.LocalServiceConfig.Flags And SelriTo.ClientServiceFlags.RunAsAdmin) <> 0 _
        And (Command.Contains("/Admin") = False) Then

        ' IsAdmin is only logged. The relaunch happens whether or not the process is already an
        ' administrator.
        Dim Ident As New System.Security.Principal.WindowsPrincipal(System.Security.Principal.WindowsIdentity.GetCurrent())
        Dim IsAdmin As Boolean = Ident.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)


        If cMELRADEX.cMELRADEXLog.LogIsActive Then
          cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("IsAdmin={0}", IsAdmin), True)
        End If

        'we need to launch an elevated copy of ourselves
        Try : Process.Start(New System.Diagnostics.ProcessStartInfo() With {.UseShellExecute = True, .WorkingDirectory = Environment.CurrentDirectory,
                            .FileName = System.Reflection.Assembly.GetExecutingAssembly().Location, .Arguments = Command & " /Admin ", .Verb = "runas"})
          'now, terminate our low privilege copy
          Process.GetCurrentProcess.Kill()

        Catch Ex As Exception
          ' If the launch throws, the error is logged and startup continues in this process
          ' without elevation.
          cMELRADEX.MELRADEX_ErrAttach(0, "", True, , , , , , Ex)
        End Try
      End If

      'set the log folder if they specified a trace path
      If Len(cMELRADEX.cMELRADEXLog.LogFolder) = 0 Then cMELRADEX.cMELRADEXLog.LogFolder = SelriTo.AppInitUtil.LocalServiceConfig.TracePath

      ' start up the log
      If SelriTo.AppInitUtil.LocalServiceConfig.TraceTrayApp Then
        cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
      Else
        'in case it was turned on by a user running the main application
        If cMELRADEX.cMELRADEXLog.LogIsOpen = False AndAlso cMELRADEX.DebugMode = False Then cMELRADEX.cMELRADEXLog.LogStop()
      End If

      'create the global SelriTo object
      g_ClientConfig = New MELRADEXClientConfig(cMELRADEX, ServiceSet, g_WPFThemes, g_Servers, NotifyIcon, Dispatcher, ClientAppIcon)

      'create the global database access object
      If Not InitializeDatabaseObjects() Then Exit Function

      'However, if SureSync Endpoints functionality is diabled for user being impersonated 
      'or for all users on this workstation then log it
      If g_SyncEndpointEnabled Then
        ' load the list of servers that this client could talk to
        LoadServersList()

      ElseIf (cMELRADEX.cMELRADEXLog.LogIsActive) Then
        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SureSync Endpoint functionality is currently disabled for user '{0}' on machine '{1}'. ", _
                                            Environment.UserDomainName & "\" & Environment.UserName, Environment.MachineName), True)
      End If

      ' Returns True even when endpoint functionality is disabled. In that case the server list is
      ' simply not loaded.
      AppInit = True
      Exit Function

    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex)
      'notify, but allow the user to log out by clicking
      cMELRADEX.MELRADEX_DebugNotify(, MsgBoxStyle.Critical)
      Exit Function

    Finally
      'routine pop
      cMELRADEX.MELRADEX_RoutinePop(Rtn)
    End Try

  End Function

  Private Function InitializeDatabaseObjects() As Boolean
    Const RoutineName As String = "InitializeDatabaseObjects"
    Dim Rtn As Integer
    InitializeDatabaseObjects = False

    Try
      'routine push
      Rtn = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & RoutineName)

      ' These are created in dependency order: SyncDBAccess needs cAdoNet, and SyncCommon needs
      ' SyncDBAccess.
      cAdoNet = New MELRADEXAdoNet(cMELRADEX)
      cSyncDBAccess = New SyncDBAccess(cMELRADEX, cAdoNet)
      cSyncCommon = New SyncCommon(cMELRADEX, True, cSyncDBAccess)

      ' InitializeDatabase rethrows unexpected errors. They are caught below, and this function
      ' then returns False.
      If Not InitializeDatabase() Then Exit Function

      ' The adapters are set up only after the database has been opened and prepared.
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.AgentConfigs, True)
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.AgentConnections, True)
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.AlertData, True)
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.ArchiveRuleIntervals, True)
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.ArchiveRules, True)
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.DesktopFolders, True)
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.JobDefinitions, True)
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Licenses, True)
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.MonitorIntervals, True)
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Nodes, True)
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Preview, True)
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.PriorityDefinitions, True)
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.RelationAgents, True)
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.RelationRoots, True)
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.RelationRulePaths, True)
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.RelationRules, True)
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.RootPaths, True)
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Schedules, True)
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Security, True)
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Servers, True)
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.SmtpProfiles, True)
      cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.MELRADEX_Control, True)

      ' A stored value that is not a valid GUID makes the constructor throw, which fails
      ' initialization. The remote GUID starts out equal to the local one.
      g_LocalDBGuid = New Guid(cSyncCommon.GetDatabaseGUID(False))
      g_RemoteDBGuid = g_LocalDBGuid


      InitializeDatabaseObjects = True
      Exit Function

    Catch ex As Exception
      g_WPFThemes.DebugNotify(ex)
      Exit Function

    Finally
      'routine pop
      cMELRADEX.MELRADEX_RoutinePop(Rtn)
    End Try

  End Function

#Region " IDisposable Support "

  Private disposedValue As Boolean             ' To detect redundant calls

  ' IDisposable
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        If cSyncCommon IsNot Nothing Then cSyncCommon.Dispose()
      End If
    End If
    Me.disposedValue = True
  End Sub

  ' This code added by Visual Basic to correctly implement the disposable pattern.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

#End Region


  Private Function InitializeDatabase() As Boolean
    Const RoutineName As String = "InitializeDatabase"
    Dim Rtn As Integer
    InitializeDatabase = False
    Dim cMELRADEXSyncUtil As MELRADEXSyncUtil = Nothing

    Try
      'routine push
      Rtn = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & RoutineName)

      cMELRADEXSyncUtil = New MELRADEXSyncUtil(cMELRADEX, g_WPFThemes)

      'validate (prompt for database path if necessary)
      '  - true makes sure the user has access to the database through the client/server
      Dim PromptOptions As MELRADEXSyncUtil.PromptOptions = MELRADEXSyncUtil.PromptOptions.SyncDB Or MELRADEXSyncUtil.PromptOptions.DefaultDB
      Dim ProfilePath As String = "", DSN As String = "", Password As String = "", UserName As String = ""
      Dim Template As String = "", Register1 As String = "", Register2 As String = ""
      ' A True result from ValidateDB is handled as the failure path here.
      If cMELRADEXSyncUtil.ValidateDB(ProfilePath, UserName, Password, DSN, Template, Register1, Register2, cAdoNet.DBInfoFileName, Prompt:=PromptOptions) Then
        cMELRADEX.MELRADEX_ErrClear()
        'no caption provided here because we use our new routine
        cMELRADEX.MELRADEX_DebugNotify(String.Format(MELRADEX_Msg(2827), cMELRADEX.ProductName), MsgBoxStyle.Exclamation, True)
        Exit Function
      End If

      ' flag the connectionString as modified so that next database connection will be successful
      cAdoNet.Register1 = Register1
      cAdoNet.Register2 = Register2
      cAdoNet.SaveConnectionInfo("", DSN, UserName, Password, Template)

      'open the Database
      Dim OpenResult As Integer = cAdoNet.OpenDatabase()
      ' The access object is given this cAdoNet even when the open fails, so both always refer to
      ' the same connection.
      cSyncDBAccess.SetAdoNet(cAdoNet)
      If OpenResult <> 0 Then
        cMELRADEX.MELRADEX_ErrClear()
        cMELRADEX.MELRADEX_DebugNotify(String.Format(MELRADEX_Msg(2827), cMELRADEX.ProductName), MsgBoxStyle.Critical, True)
        Exit Function
      End If
      'save the DSN and connection string only after they connect to the database
      cAdoNet.WriteConnectionInfo()

      ' The variable is passed as its own default, and it is 0 at that point, so a missing value
      ' reads as 0 and is seeded to 1. Token below follows the same rule.
      Dim ExecId As Integer = cSyncDBAccess.ControlValueGet("ExecId", ExecId)
      If ExecId = 0 Then
        ExecId = 1
        cSyncDBAccess.ControlValueSet("ExecId", ExecId)
      End If

      Dim Token As Integer = cSyncDBAccess.ControlValueGet("Token", Token)
      If Token = 0 Then
        Token = 1
        cSyncDBAccess.ControlValueSet("Token", Token)
      End If

      'set all schedules to not active
      cAdoNet.ExecuteCmd("Update Schedules Set Status = 'H' where Status <> 'H' ")

      If cAdoNet.IsJet Then
        Dim LastCompact As Date = #1/1/1900#
        LastCompact = cSyncDBAccess.ControlValueGet("LastCompact", LastCompact)
        ' Compacts only when the last recorded compaction is more than 30 days old, so a value 31
        ' days old compacts and one 29 days old does not. The 1900 default makes a database with
        ' no stored value compact on its first start.
        If LastCompact.AddDays(30) < Date.UtcNow Then
          Try
            ' The database is closed before compacting so this process holds no connection to the
            ' file, and the one-second pause gives the connection time to release it.
            cAdoNet.CloseDB()
            cMELRADEX.MELRADEX_Sleep(1000)
            Dim TempPath As String = cAdoNet.JetPath & ".tmp"
            ' CompactDatabase fails if the destination file already exists, so any leftover
            ' temporary copy is removed first.
            MELRADEXCommon.DeleteFileIfExists(TempPath)
            Dim JetEng As JRO.JetEngine = CType(Activator.CreateInstance(Type.GetTypeFromCLSID(New Guid("DE88C160-FF2C-11D1-BB6F-00C04FAE22DA"))),  _
                       JRO.JetEngine)
            ' Retries for up to 30 seconds, because another user of the database can make a single
            ' attempt fail. Once time runs out, the exception goes to the outer handler, which
            ' shows an alert, and startup still continues.
            Dim EndTime As Date = Date.UtcNow.AddSeconds(30)
            Do
              'CompactDatabase will return an error if the temporary file already exists.
              'The temporary file is removed above before compacting; however, if it has not been removed
              'at this point by another compaction on the same DB, then the file will not be overwritten by this compaction.
              Try
                JetEng.CompactDatabase("Data Source=" & cAdoNet.JetPath, "Data Source=" & TempPath)
                Exit Do
              Catch Exs As Exception
                'since this is a multi user app, another process may try to access the database
                'at this moment and the compaction may fail
                cMELRADEX.MELRADEX_ErrAttach(0, "", True, , , , , , Exs)
                If Date.UtcNow > EndTime Then Throw
              End Try
            Loop
            ' The original file is deleted before the rename because Rename fails when the target
            ' already exists.
            MELRADEXCommon.DeleteFileIfExists(cAdoNet.JetPath)
            Rename(TempPath, cAdoNet.JetPath)

            ' The time is stored in UTC so the 30-day comparison above uses the same clock.
            cSyncDBAccess.ControlValueSet("LastCompact", Date.UtcNow)
          Catch Ex As Exception
            MELRADEX_AssertErrAttach(Ex)
            g_WPFThemes.DisplayAlert(MELRADEX_Msg(3183) & vbCrLf & MELRADEXException.MELRADEX_ExceptionMessage(Ex),
                                     Nothing, Nothing, Windows.WindowStartupLocation.CenterOwner)
          End Try
        End If ' time to compact
      End If ' IsJet()

      InitializeDatabase = True
      Exit Function

    Catch Ex As Exception
      MELRADEX_AssertErrAttach(Ex)
      Throw

    Finally
      ' The utility is disposed on every exit path, including the rethrow.
      If cMELRADEXSyncUtil IsNot Nothing Then
        cMELRADEXSyncUtil.Dispose()
        cMELRADEXSyncUtil = Nothing
      End If

      'routine pop
      cMELRADEX.MELRADEX_RoutinePop(Rtn)
    End Try

  End Function


End Class
