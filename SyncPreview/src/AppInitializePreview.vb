' Prepares and launches a preview sync job from the command line. AppInit sets up the shared job
' status and calls ProcessCommandLine. ProcessCommandLine validates the switches and opens the Jet
' or SQL Server database. It then resolves exactly one schedule or relation, loads its relation
' roots and root paths, builds the argument string in m_OutputCmd and connects StatusServer to a
' local or remote service. AppInit then either sends that argument string as a SyncWizard command
' through StatusServer (when /L was given) or starts SyncFiles.exe or SyncFiles64.exe locally with
' it. The two methods pass their results through shared globals such as cAdoNet, cSyncCommon,
' StatusServer, FolderId, ScheduleId and RelationId rather than through return values, so
' ProcessCommandLine must finish successfully before AppInit uses any of them.
Option Explicit On

Imports MELRADEXWPFLib
Imports MELRADEXAppLib = MELRADEXComServiceSetLib
Imports ValriRiaLib
Imports MELRADEXCommonLib
Imports DorleTra
Imports MELRADEXDBLib4
Imports MELRADEXEnumLib
Imports MELRADEXLicenseLib4
Imports MELRADEXMsgManager4
Imports QuaroTo
Imports SyncCommonLib
Imports SyncDBLib
Imports System.Data
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Globalization
Imports ZendaTec
Imports System.Threading

Friend Class AppInitializePreview
    Private Const ModuleName As String = "AppInitializePreview"
    ''' <summary>
    ''' Set to True after parsing only when /L supplied a non-empty name; AppInit then hands the job
    ''' to StatusServer as a command instead of starting a local process.
    ''' </summary>
    Private m_ViaScheduler As Boolean
    Private m_paramTraceAgent As Boolean

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Returns True only after the local process was started, or after the command was sent without
    ''' an error-severity reply. It returns False when the command line is rejected, when the
    ''' reply's severity is Error or higher, or when an exception is caught.
    ''' </summary>
    Public Function AppInit() As Boolean
        Dim pushStatus As Integer

        Try
            ' RoutinePush is paired with RoutinePop in the Finally block, so every exit path,
            ' including Return and Exit Try, pops the same entry.
            pushStatus = cMELRADEX.MELRADEX_RoutinePush("AppInitializePreview.AppInit", -2)

            With g_CurrentStatus
                .Messages = MELRADEX_Msg(658)
                .ScanSubFolder = ""

                .JobStatus = New JobStatus()
                With g_CurrentStatus.JobStatus
                    ' All three job times get the same fixed tick value and the server name is
                    ' emptied, so the status starts from one known value before any job is
                    ' launched.
                    .JobCompletedTime = New DateTime(599266080000000000)
                    .JobStartTime = New DateTime(599266080000000000)
                    .RelationStartTime = New DateTime(599266080000000000)
                    .ServerName = ""
                End With

                .JobStatistics = New JobStatistics()
            End With

            'Verify and save the command line parameters
            'If there is any error in the command line than
            '  the user will be informed during the processing of the command line.
            If ProcessCommandLine() = False Then
                ' ProcessCommandLine has already reported its problem to the user, so no second
                ' message is shown here. On success it has created cSyncCommon, cAdoNet and
                ' StatusServer, which the calls below depend on, so it must run before them.
                Return False
            End If

            'Perform Init Stuff needed by the SyncManager and other
            '   components
            cSyncCommon.SetHelpNamespace()

            'Read Options info
            cSyncCommon.SyncOptionsGet()

            ' Subscribes to status for this job id only, asking for the job id and job name
            ' details; DBGuid is left empty in the request.
            Dim statusSubscribe As New SubscribeRequest
            'See if we launch from the scheduler or via Sync Files.exe
            With statusSubscribe
                .DBGuid = Guid.Empty
                .DetailsNeeded = SubscribeRequest.StatusDetailFlags.JobIdItem Or SubscribeRequest.StatusDetailFlags.JobName
                .JobId = g_JobIdForJob

            End With
            ' StatusServer is either the local service item or the one built from /5, /8 and /9,
            ' and it has already been connected inside ProcessCommandLine.
            StatusServer.StatusSubscribe(statusSubscribe)

            ' The scheduler path and the local path both use the same m_OutputCmd argument string
            ' built at the end of ProcessCommandLine.
            If m_ViaScheduler Then
                'Send a request to start the sync job process via the Connect Agent.
                Dim cmdRequest As New CommandRequest()
                With cmdRequest
                    .CommandText = m_OutputCmd.ToString
                    .CommandType = CommandRequest.CommandTypes.SyncWizard
                    ' GetDatabaseGUID returns a string that is parsed here; a malformed value
                    ' makes the Guid constructor throw, which lands in the Catch below and makes
                    ' the function return False.
                    .DBGuid = New Guid(cSyncCommon.GetDatabaseGUID(False))
                    .FolderId = 0
                    .JobId = g_JobIdForJob
                    .PermissionsGranted = 0
                    .RelationId = 0
                    .RequestorGroups = SecurityUserGroups
                End With
                StatusServer.StatusSendCommand(cmdRequest)
                ' A reply with no ExData is treated as accepted. A severity of Error or above
                ' shows message 5409 with the reply text, and Exit Try skips Return True, so after
                ' the Finally the function returns its default False.
                If cmdRequest.ExData IsNot Nothing Then
                    With cmdRequest.ExData
                        If .EventSeverity >= MELRADEXLogSeverity.Error Then
                            g_WPFThemes.DisplayAlert(MELRADEX_Msg(5409) & vbCrLf & .Message)
                            Exit Try
                        End If
                    End With
                End If
            Else

                'Determine the name of the correct SyncFiles to run
                Dim strProgram As String
                ' The 64-bit program is chosen only when all four tests pass and the schedule row
                ' also has the Run64Bit flag. A relation preview leaves ScheduleId at 0, so it
                ' always gets SyncFiles.exe; a schedule whose Flags value is 0 also gets
                ' SyncFiles.exe.
                If cAdoNet.IsSqlServer AndAlso cMELRADEX.MELRADEX_IsVista AndAlso ScheduleId <> 0 AndAlso cMELRADEX.Is_x64 Then
                    Dim Flags As Object = Nothing
                    ' ScheduleId is an integer set by ProcessCommandLine, so concatenating it
                    ' produces text such as "where ScheduleId=7". Flags comes back through the
                    ' last argument and stays Nothing when nothing is returned.
                    cAdoNet.ExecuteCmd("Select Flags from Schedules where ScheduleId=" & ScheduleId, CommandType.Text, 600, Nothing, Nothing, Flags)
                    ' The stored value is converted with CInt and masked, so other bits in Flags
                    ' do not affect the choice.
                    If Flags IsNot Nothing AndAlso (CInt(Flags) And ScheduleTypeFlags.Run64Bit) <> 0 Then
                        strProgram = AppPath & "SyncFiles64.exe"
                    Else
                        strProgram = AppPath & "SyncFiles.exe"
                    End If
                Else
                    strProgram = AppPath & "SyncFiles.exe"
                End If

                Dim pinfo As New ProcessStartInfo

                pinfo.Arguments = m_OutputCmd.ToString
                pinfo.FileName = strProgram
                pinfo.WindowStyle = ProcessWindowStyle.Normal
                ' The working directory is set to the program folder so the child starts in the
                ' same place as its executable.
                pinfo.WorkingDirectory = AppPath
                ' The logged arguments come only from m_OutputCmd, which never contains the /$ or
                ' /# values read from this program's command line.
                cMELRADEX.cMELRADEXLog.InsertMsg("Starting Process: " & strProgram & " " & m_OutputCmd.ToString, True, True)
                ' Process.Start does not wait for the child, so g_StartJobSent records the UTC
                ' time of the launch request, not the time the job finished.
                Process.Start(pinfo)
                g_StartJobSent = DateTime.UtcNow
            End If
            Return True

        Catch ex As Exception
            ' Unexpected errors are attached and shown as critical; the function then returns its
            ' default False.
            MELRADEX_AssertErrAttach(ex)
            cMELRADEX.MELRADEX_DebugNotify(, MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(pushStatus)
        End Try
    End Function

    ''' <summary>
    ''' Returns False for /?, for any accumulated validation error, when the schedule or relation
    ''' lookup fails, when the status connection cannot be set up, and when an exception is caught.
    ''' Returns True only after StatusServer connects. It also fills many shared globals as it runs.
    ''' </summary>
    Private Function ProcessCommandLine() As Boolean
        Try

            'Handle each parameter
            Dim strCmdOperands As String = Command()
            Dim strOperand As String
            Dim strCmndName As String
            Dim strCmndValue As String
            Dim strParamJetDBPath As String = ""
            Dim strParamLicense1 As String = ""
            Dim strParamServerName As String = ""
            Dim strParamSQLServer As String = ""
            Dim strParamSQLFailoverServer As String = ""
            Dim strParamScheduleName As String = ""
            Dim strParamRelationName As String = ""
            Dim strParamTraceFolder As String = ""
            Dim strParamRegister1 As String = ""
            Dim strParamRegister2 As String = ""
            Dim paramLanguage As String = ""
            Dim paramTraceAgent As Boolean

            ' strMsg gathers every validation error, so the user sees all of them in one alert
            ' after the loop. /? reuses it for the help text.
            Dim strMsg As New System.Text.StringBuilder(512)
            Dim paramStatusAccessName As String = ""

            ' Setting the default result to False makes each Exit Function below return False
            ' without setting it again.
            ProcessCommandLine = False

            ' The loop ends only once the parse call has consumed all of strCmdOperands; blank
            ' operands are skipped.
            Do While Len(strCmdOperands) <> 0
                strOperand = Trim(cMELRADEX.MELRADEX_ParseDelimitedString(strCmdOperands))
                If Len(strOperand) = 0 Then Continue Do

                ' The first two characters form the switch name and are upper-cased, so "/r" and
                ' "/R" match the same case. For example, "/Tw" gives the name "/T" with the value
                ' "w", and a bare "/T" gives an empty value.
                strCmndName = UCase(Left(strOperand, 2))
                If Len(strOperand) > 2 Then
                    strCmndValue = Trim(cMELRADEX.MELRADEX_ParseDelimitedString(Mid(strOperand, 3)))
                Else
                    strCmndValue = ""
                End If

                Select Case strCmndName

                    ' /? builds the help text, shows it, and leaves at once, so later switches are
                    ' ignored and no database is opened.
                    Case "/?"
                        With strMsg
                            .Append(String.Format(MELRADEX_Msg(2810), cMELRADEX.MELRADEX_ProgramName))
                            .Append(vbCrLf)
                            .Append(MELRADEX_Msg(2831)) 'Syntax is:
                            ' ?SyncFilesX.exe [ [parameters]]
                            .Append(MELRADEX_Msg(2811)) 'Syntax is:
                            .Append(MELRADEX_Msg(2812))
                            ' ?SyncFilesX.exe [ [parameters]]
                            .Append(MELRADEX_Msg(2813))
                            .Append(MELRADEX_Msg(2814))
                            .Append(vbCrLf)
                            .Append(vbCrLf)
                            .Append("/?")
                            .Append(ControlChars.Tab)
                            .Append(MELRADEX_Msg(2815)) 'Display command syntax and options
                            .Append(vbCrLf)
                            .Append(ControlChars.Tab)
                            .Append(MELRADEX_Msg(2816)) 'for this command
                            .Append(vbCrLf)
                            '====================================================================================================
                            .Append(vbCrLf)
                            .Append(MELRADEX_Msg(2829)) 'Parameters for restoring from an Access database:
                            .Append(vbCrLf)
                            .Append(ControlChars.Tab)
                            .Append(MELRADEX_Msg(3430)) 'Access Database syntax
                            .Append(vbCrLf)
                            .Append(ControlChars.Tab)
                            .Append(MELRADEX_Msg(3431)) 'Enclosed Parameter
                            '====================================================================================================
                            .Append(vbCrLf)
                            .Append(MELRADEX_Msg(2830)) 'Parameters for restoring from an SQL database
                            .Append(vbCrLf)
                            .Append(ControlChars.Tab)
                            '    If Access database is enclosed in quotation marks if spaces are present in the SQL Server name.
                            .Append(MELRADEX_Msg(3431))
                            '====================================================================================================
                            .Append(vbCrLf)
                            .Append(MELRADEX_Msg(4445))
                            '====================================================================================================
                            .Append(vbCrLf)
                            .Append(ControlChars.Tab)
                            ' /S SQL Server password
                            .Append(MELRADEX_Msg(2837))
                            .Append(vbCrLf)
                            '====================================================================================================
                            .Append(vbCrLf)
                            .Append(MELRADEX_Msg(4700))
                            .Append(vbCrLf)
                            '3,503  DB Operation Optional"
                            .Append(MELRADEX_Msg(3434))
                            '====================================================================================================
                            .Append(vbCrLf)
                            .Append(vbCrLf)
                            .Append("/L""Scheduler Service DNS Name or IP address"" to identify the Scheduler Service to use to launch the job. ")
                            .Append(vbCrLf)
                            .Append(ControlChars.Tab)
                            .Append(MELRADEX_Msg(5410))
                            .Append(vbCrLf)
                            .Append("/5port" & ControlChars.Tab & "to override the default listening port used by the communications")
                            .Append(vbCrLf)
                            .Append(ControlChars.Tab)
                            .Append(MELRADEX_Msg(5411))
                            .Append(vbCrLf)

                        End With
                        g_WPFThemes.DisplayAlert(strMsg.ToString)
                        'This function (Verifying parameters) returns False when /? is specified.
                        Exit Function

                    ' The /T value is compared case-insensitively. "W" turns on wrap tracing, "A"
                    ' turns on normal tracing plus agent tracing, and an empty value turns on
                    ' normal tracing. Any other value, such as "/TX", is reported as an error.
                    Case "/T"
                        If UCase(strCmndValue) = "W" Then
                            ' paramTraceWrap and paramTrace are shared flags rather than locals,
                            ' and the block after the loop reads them to start or stop the log.
                            paramTraceWrap = True
                        ElseIf UCase(strCmndValue) = "A" Then
                            paramTraceAgent = True
                            paramTrace = True
                        ElseIf Len(strCmndValue) = 0 Then
                            paramTrace = True
                        Else
                            strMsg.Append(String.Format(MELRADEX_Msg(2825), strCmndName, strCmndValue))
                            strMsg.Append(vbCrLf)
                        End If

                        'SyncFiles.exe /T ?


                    Case "/L"
                        'Name of Scheduler service used to launch job
                        If Len(paramStatusAccessName) > 0 Then
                            ' A second /L is reported with message 2838, the duplicate-switch
                            ' message used by the other switches; an empty /L value gets message
                            ' 5412 instead.
                            strMsg.Append(String.Format(MELRADEX_Msg(2838), strCmndName))
                            strMsg.Append(vbCrLf)
                        Else
                            If Len(strCmndValue) = 0 Then
                                'The /L parameter must be followed by the Scheduler service Access Name.
                                strMsg.Append(String.Format(MELRADEX_Msg(5412), strCmndName))
                                strMsg.Append(vbCrLf)
                            Else
                                ' A non-empty name here makes m_ViaScheduler True after the loop.
                                ' Later it also requires /5 and becomes the default for /9.
                                paramStatusAccessName = strCmndValue
                            End If
                        End If

                    ' /5 holds the connection text that is later split on "!" into binding,
                    ' encryption, port and computer. The duplicate test reads the shared global,
                    ' so any value it already holds counts as a previous /5.
                    Case "/5"
                        'Verify that that /5 parameter has not already been specified.
                        If Len(g_paramStatusConnection) > 0 Then
                            strMsg.Append(String.Format(MELRADEX_Msg(2838), strCmndName))
                            strMsg.Append(vbCrLf)
                        Else
                            'Verify that a connection is provided for the /5 parameter.
                            If Len(strCmndValue) = 0 Then
                                strMsg.Append(String.Format(MELRADEX_Msg(5413), strCmndName))
                                strMsg.Append(vbCrLf)
                            Else
                                g_paramStatusConnection = strCmndValue
                            End If
                        End If
                    ' /8 names the computer for the remote status service; /5, /8 and /9 must all
                    ' be present before a remote service is used instead of the local one.
                    Case "/8"
                        'Verify that that /8 parameter has not already been specified.
                        If Len(g_paramStatusComputer) > 0 Then
                            strMsg.Append(String.Format(MELRADEX_Msg(2838), strCmndName))
                            strMsg.Append(vbCrLf)
                        Else
                            'Verify that a computer name is provided for the /8 parameter.
                            If Len(strCmndValue) = 0 Then
                                'The /8 parameter must be followed by the computer name that holds the service you want this command to running on.
                                strMsg.Append(String.Format(MELRADEX_Msg(5413), strCmndName))
                                strMsg.Append(vbCrLf)
                            Else
                                g_paramStatusComputer = strCmndValue
                            End If
                        End If

                    ' /9 names the service access name. If /L is given without /9, the /L value is
                    ' copied here after the loop.
                    Case "/9"
                        'Verify that that /9 parameter has not already been specified.
                        If Len(g_paramStatusAccessName) > 0 Then
                            strMsg.Append(String.Format(MELRADEX_Msg(2838), strCmndName))
                            strMsg.Append(vbCrLf)
                        Else
                            'Verify that a service access name is provided for the /9 parameter.
                            If Len(strCmndValue) = 0 Then
                                'The /9 parameter must be followed by the SPI Connection Agent service Access Name.
                                strMsg.Append(String.Format(MELRADEX_Msg(5413), strCmndName))
                                strMsg.Append(vbCrLf)
                            Else
                                g_paramStatusAccessName = strCmndValue
                            End If
                        End If
                    ' /J names the Jet database path and may be empty. It is refused if /D was
                    ' already seen, so only one of /J and /D can be used, whichever comes first.
                    Case "/J"
                        'SyncFiles.exe /J"c:\myapp\syncsys.jet"

                        'Verify that that /J parameter has not already been specified.
                        If Len(strParamJetDBPath) > 0 Then
                            strMsg.Append(String.Format(MELRADEX_Msg(2838), strCmndName))
                            strMsg.Append(vbCrLf)
                        Else
                            'Verify that a database path is provided for the /J parameter.
                            If Len(strParamServerName) > 0 Then
                                strMsg.Append(MELRADEX_Msg(2839)) 'Only one of the /J or /S parameters can be specified.
                                strMsg.Append(vbCrLf)
                            Else
                                strParamJetDBPath = strCmndValue
                            End If
                        End If

                    ' /D must have a value and is passed to SaveConnectionInfo as the server name.
                    ' It is refused after /J, which is the other half of the /J and /D exclusion.
                    Case "/D"
                        If Len(strParamServerName) > 0 Then
                            strMsg.Append(String.Format(MELRADEX_Msg(2838), strCmndName))
                            strMsg.Append(vbCrLf)
                        Else
                            If Len(strParamJetDBPath) > 0 Then
                                strMsg.Append(MELRADEX_Msg(2839)) 'Only one of the /D or /I parameters can be specified.
                                strMsg.Append(vbCrLf)
                            Else
                                If Len(strCmndValue) = 0 Then
                                    'The /S parameter MUST be followed by the Sync Server name.
                                    'The /S parameter MUST be followed by the scan name. The name will be expanded with embedded parameters.
                                    strMsg.Append(MELRADEX_Msg(2840))
                                    strMsg.Append(vbCrLf)
                                Else
                                    strParamServerName = strCmndValue
                                End If
                            End If
                        End If


                    ' /I may be empty; when /D is given without /I, the local computer name is
                    ' filled in after the loop.
                    Case "/I"
                        'SyncFiles.exe /I SQL_Server_Name

                        'Verify that that /I parameter has not already been specified.
                        If Len(strParamSQLServer) > 0 Then
                            strMsg.Append(String.Format(MELRADEX_Msg(2838), strCmndName))
                            strMsg.Append(vbCrLf)
                        Else
                            strParamSQLServer = strCmndValue
                        End If
                    ' /H is passed unchanged to SaveConnectionInfo as the failover server.
                    Case "/H"
                        'Verify that that /H parameter has not already been specified.
                        If Len(strParamSQLFailoverServer) > 0 Then
                            strMsg.Append(String.Format(MELRADEX_Msg(2838), strCmndName))
                            strMsg.Append(vbCrLf)
                        Else
                            strParamSQLFailoverServer = strCmndValue
                        End If

                    ' /R and /S cannot be used together, whichever comes first, and the check
                    ' after the loop requires one of them.
                    Case "/R"
                        'Verify that that /R parameter has not already been specified.
                        If Len(strParamRelationName) > 0 Then
                            strMsg.Append(String.Format(MELRADEX_Msg(2838), strCmndName))
                            strMsg.Append(vbCrLf)
                        Else
                            If Len(strParamScheduleName) > 0 Then
                                strMsg.Append(MELRADEX_Msg(3595)) 'Only one of the relation name or the schedule name can be specified.
                                strMsg.Append(vbCrLf)
                            Else
                                strParamRelationName = strCmndValue
                            End If
                        End If

                    Case "/S"
                        'Verify that that /S parameter has not already been specified.
                        If Len(strParamScheduleName) > 0 Then
                            strMsg.Append(String.Format(MELRADEX_Msg(2838), strCmndName))
                            strMsg.Append(vbCrLf)
                        Else
                            If Len(strParamRelationName) > 0 Then
                                strMsg.Append(MELRADEX_Msg(3595)) 'Only one of the relation name or the schedule name can be specified.
                                strMsg.Append(vbCrLf)
                            Else
                                strParamScheduleName = strCmndValue
                            End If
                        End If

                    ' The /P folder is applied to the log after the loop, before logging is
                    ' started or stopped.
                    Case "/P"
                        'Verify that that /P parameter has not already been specified.
                        If strParamTraceFolder.Length > 0 Then
                            strMsg.Append(String.Format(MELRADEX_Msg(2838), strCmndName))
                            strMsg.Append(vbCrLf)
                        Else
                            strParamTraceFolder = strCmndValue
                        End If

                    Case "/U"
                        'Verify that that /U parameter has not already been specified.
                        If Len(strParamLicense1) > 0 Then
                            strMsg.Append(String.Format(MELRADEX_Msg(2838), strCmndName))
                            strMsg.Append(vbCrLf)
                        Else
                            strParamLicense1 = strCmndValue
                        End If

                    Case "/C"
                        'Verify that that /C parameter has not already been specified.
                        If Len(paramLanguage) > 0 Then
                            strMsg.Append(String.Format(MELRADEX_Msg(2838), strCmndName))
                            strMsg.Append(vbCrLf)
                        Else
                            paramLanguage = strCmndValue
                        End If

                    ' /7 sets the shared g_DBGuid. A string that Guid cannot parse is caught and
                    ' reported with the value, and g_DBGuid keeps its previous value.
                    Case "/7" 'This is the database GUID
                        'Verify that that /7 parameter has not already been specified.
                        If Not g_DBGuid = Guid.Empty Then
                            strMsg.Append(String.Format(MELRADEX_Msg(2838), strCmndName) & vbCrLf)
                        Else
                            Try
                                g_DBGuid = New Guid(strCmndValue)
                            Catch exg As Exception
                                strMsg.Append(String.Format(MELRADEX_Msg(5414), strCmndValue) & vbCrLf)
                            End Try
                        End If

                    Case "/Z"
                        Try
                            ' The CultureInfo constructor throws for an unknown culture name,
                            ' which is reported with message 2865; only the current thread's UI
                            ' culture changes.
                            Dim cultInfo As CultureInfo = New CultureInfo(strCmndValue)
                            Thread.CurrentThread.CurrentUICulture = cultInfo 'Set the translation language
                        Catch ex As Exception
                            ' Unlike the other errors, this one is not followed by a line break,
                            ' so the next message starts on the same line.
                            strMsg.Append(String.Format(MELRADEX_Msg(2865), strCmndValue))
                            strMsg.Append(MELRADEXException.MELRADEX_ExceptionMessage(ex))
                        End Try

                    ' A value that begins with "*" is stored unchanged, and any other value is
                    ' passed through TranslateTo with selector 1. /$ and /# have no duplicate
                    ' check, so the last occurrence wins.
                    Case "/$"
                        If strCmndValue.StartsWith("*") Then
                            strParamRegister1 = strCmndValue
                        Else
                            strParamRegister1 = MELRADEXCrypto.Symmetric.TranslateTo(strCmndValue, 1)
                        End If

                    Case "/#"
                        If strCmndValue.StartsWith("*") Then
                            strParamRegister2 = strCmndValue
                        Else
                            ' Same rule as /$, but with selector 2, and the result goes to
                            ' strParamRegister2.
                            strParamRegister2 = MELRADEXCrypto.Symmetric.TranslateTo(strCmndValue, 2)
                        End If
                    Case Else
                        ' An unknown switch is reported with the whole operand, so the user sees
                        ' the value as well as the name.
                        strMsg.Append(String.Format(MELRADEX_Msg(2841), strOperand))
                        strMsg.Append(vbCrLf)
                End Select
            Loop    'End Do While Len(strCmdOperands) <> 0

            If Len(paramStatusAccessName) > 0 Then m_ViaScheduler = True

            ' The log folder is set before the LogStart or LogStop call below, so the chosen trace
            ' mode sees the /P folder.
            If Len(strParamTraceFolder) > 0 Then cMELRADEX.cMELRADEXLog.LogFolder = cMELRADEX.MELRADEX_BackslashAtEnd(strParamTraceFolder, "\")

            If paramTrace Then
                cMELRADEX.cMELRADEXLog.LogStart(True, True)
                ' The logged command line has every /$ or /# value masked: group 1 keeps the
                ' switch and group 2 matches a quoted value or a run of non-space characters. For
                ' example, /$"a b" /Xq becomes /$***** /Xq.
                cMELRADEX.cMELRADEXLog.InsertMsg("CmdOperands=" & System.Text.RegularExpressions.Regex.Replace(Command(), "(/[$#])(""[^""]*""|\S*)", "$1*****"), True, True)
            ElseIf paramTraceWrap Then
                ' Wrap mode starts the log with an extra argument of 1000 and does not log the
                ' command line.
                cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
            Else
                cMELRADEX.cMELRADEXLog.LogStop()
            End If
            ' Messages 3354 and 3596 are added when neither /R nor /S was given, so a command line
            ' with no errors still fails without one of them.
            If Len(strParamRelationName) = 0 AndAlso Len(strParamScheduleName) = 0 Then
                strMsg.Append(MELRADEX_Msg(3354))   'The relation or scheduled has not been specified.
                strMsg.Append(MELRADEX_Msg(3596))    'The relation or scheduled has not been specified.
                strMsg.Append(vbCrLf)
            End If

            ' Any gathered message stops processing here, before any service or database object is
            ' created.
            If strMsg.Length > 0 Then
                g_WPFThemes.DisplayAlert(strMsg.ToString)
                Exit Function
            End If

            ValriRiaLib.ServiceConfig.InitServiceConfig1(cMELRADEX)

            ' Giving /D without /I targets the local computer, so an empty /I with /D ends up as
            ' this machine's name.
            If Len(strParamServerName) > 0 AndAlso Len(strParamSQLServer) = 0 Then
                strParamSQLServer = MachineName.LocalMachine.ComputerName
            End If

            ' cAdoNet is replaced here, and its register values are set before SaveConnectionInfo
            ' stores the Jet path or the SQL Server, failover and database names.
            cAdoNet = New MELRADEXAdoNet(cMELRADEX)

            With cAdoNet
                .Register1 = strParamRegister1
                .Register2 = strParamRegister2
                .SaveConnectionInfo("", strParamSQLFailoverServer, strParamJetDBPath, strParamSQLServer, strParamServerName)
            End With

            ' The objects are created in dependency order: cAdoNet feeds SyncDBAccess, and
            ' SyncDBAccess feeds SyncCommon, which AppInit uses after this method returns.
            cSyncDBAccess = New SyncDBAccess(cMELRADEX, cAdoNet)
            cSyncCommon = New SyncCommon(cMELRADEX, True, cSyncDBAccess)
            Try
                ' A failure to open is shown as a warning and is not rethrown. Execution
                ' continues, and any later database failure falls to the outer Catch.
                cAdoNet.OpenDatabase()
            Catch ex As Exception
                cMELRADEX.MELRADEX_DebugNotify(ex, String.Format(MELRADEX_Msg(2827), cMELRADEX.ProductName), MsgBoxStyle.Exclamation)
            End Try

            ' Constraints are turned off because the tables are only partly filled, with filtered
            ' schedules, relation roots and root paths, so rows can refer to parents that were not
            ' loaded.
            cSyncDBAccess.Tables.EnforceConstraints = False

            ' Servers is the only table loaded in full. The other adapters are only set up here,
            ' and their select text is changed below before they are filled.
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Servers, False)
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Servers)

            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.RelationRoots, False)
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Schedules, False)
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.RootPaths, False)
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Preview, True)

            ' RunningArchive is cleared first, so it ends up True only if a root path loaded below
            ' has the Archive flag.
            cSyncPreview.RunningArchive = False
            Dim parmOleName As OleDbParameter
            Dim parmSqlName As SqlClient.SqlParameter
            Dim strSql As String

            'Is we are running this as a schedule then retrieve the scope of the schedule.
            If strParamScheduleName.Length > 0 Then
                If cAdoNet.IsJet Then
                    ' Jet uses the OleDb adapter with a positional "?" marker, while SQL Server
                    ' uses a named @ScheduleName marker. In both cases the name is bound as a
                    ' parameter value, not joined into the text.
                    With cSyncDBAccess.daOleSchedules.SelectCommand
                        .CommandText &= " Where ScheduleName=? "
                    End With
                    parmOleName = New OleDbParameter()
                    'The parameter is actually a string because an FSO object is done
                    'before any processing happens.
                    parmOleName.DbType = DbType.String
                    parmOleName.Direction = ParameterDirection.Input
                    parmOleName.ParameterName = "@ScheduleName"
                    parmOleName.SourceColumn = "ScheduleName"
                    parmOleName.Size = 255
                    parmOleName.SourceVersion = DataRowVersion.Current
                    parmOleName.Value = strParamScheduleName
                    cSyncDBAccess.daOleSchedules.SelectCommand.Parameters.Add(parmOleName)
                Else
                    With cSyncDBAccess.daSQLSchedules.SelectCommand
                        .CommandText &= " Where ScheduleName=@ScheduleName "
                    End With
                    parmSqlName = New System.Data.SqlClient.SqlParameter()
                    'The parameter is actually a string because an FSO object is done
                    'before any processing happens.
                    parmSqlName.DbType = DbType.String
                    parmSqlName.Direction = ParameterDirection.Input
                    parmSqlName.ParameterName = "@ScheduleName"
                    parmSqlName.SourceColumn = "ScheduleName"
                    parmSqlName.Size = 255
                    parmSqlName.SourceVersion = DataRowVersion.Current
                    parmSqlName.Value = strParamScheduleName
                    cSyncDBAccess.daSQLSchedules.SelectCommand.Parameters.Add(parmSqlName)
                End If
                cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules)

                ' Exactly one matching schedule is required; zero or several rows show message
                ' 3497 with the name and return False.
                If cSyncDBAccess.Tables.Schedules.Rows.Count = 1 Then
                    With cSyncDBAccess.Tables.Schedules(0)
                        ' A row whose ScheduleType is anything other than Schedule is rejected
                        ' with its name.
                        If .ScheduleType <> DBTables.SchedulesRow.ScheduleTypeEnum.Schedule Then
                            g_WPFThemes.DisplayAlert(String.Format(MELRADEX_Msg(3597) & MELRADEX_Msg(5415), strParamScheduleName))
                            Exit Function
                        End If

                        ' These shared ids later become the /2, /3 and /4 arguments, and AppInit
                        ' uses ScheduleId for the 64-bit check; RelationId is 0 for a schedule.
                        FolderId = .DesktopFolderId
                        ScheduleId = .ScheduleId
                        RelationId = 0

                        'Save information that is needed to produce a log file.
                        Dim ScheduleFlags As ScheduleTypeFlags = .Flags
                    End With
                Else
                    g_WPFThemes.DisplayAlert(String.Format(MELRADEX_Msg(3497) & MELRADEX_Msg(3466), strParamScheduleName))
                    Exit Function
                End If

                ' ScheduleId is numeric, so concatenating it produces text such as "ScheduleId =
                ' 7".
                strSql = "Select * From JobDefinitions Where ScheduleId = " & ScheduleId
                cAdoNet.FillDataTable(strSql, Nothing, CommandType.Text, 600, Nothing, Nothing, False, cSyncDBAccess.Tables.JobDefinitions)

                ' The join loads every relation root that this schedule's job definitions refer
                ' to, so one schedule can bring in several relations.
                strSql = "Select R.* From RelationRoots As R INNER JOIN JobDefinitions as J ON J.RelationID = R.RelationID WHERE J.ScheduleID = " & ScheduleId
                cAdoNet.FillDataTable(strSql, Nothing, CommandType.Text, 600, Nothing, Nothing, False, cSyncDBAccess.Tables.RelationRoots)

            Else   'This is the preview of a Relation
                If cAdoNet.IsJet Then
                    ' This mirrors the schedule lookup: one parameter bound to RelationName, with
                    ' a positional marker for Jet and a named marker for SQL Server.
                    With cSyncDBAccess.daOleRelationRoots.SelectCommand
                        .CommandText &= " Where RelationName=? "
                    End With

                    parmOleName = New OleDbParameter()
                    'The parameter is actually a string because an FSO object is done
                    'before any processing happens.
                    parmOleName.DbType = DbType.String
                    parmOleName.Direction = ParameterDirection.Input
                    parmOleName.ParameterName = "@RelationName"
                    parmOleName.SourceColumn = "RelationName"
                    parmOleName.Size = 255
                    parmOleName.SourceVersion = DataRowVersion.Current
                    parmOleName.Value = strParamRelationName
                    cSyncDBAccess.daOleRelationRoots.SelectCommand.Parameters.Add(parmOleName)
                Else
                    With cSyncDBAccess.daSQLRelationRoots.SelectCommand
                        .CommandText &= " Where RelationName=@RelationName "
                    End With

                    parmSqlName = New System.Data.SqlClient.SqlParameter()
                    'The parameter is actually a string because an FSO object is done
                    'before any processing happens.
                    parmSqlName.DbType = DbType.String
                    parmSqlName.Direction = ParameterDirection.Input
                    parmSqlName.ParameterName = "@RelationName"
                    parmSqlName.SourceColumn = "RelationName"
                    parmSqlName.Size = 255
                    parmSqlName.SourceVersion = DataRowVersion.Current
                    parmSqlName.Value = strParamRelationName
                    cSyncDBAccess.daSQLRelationRoots.SelectCommand.Parameters.Add(parmSqlName)
                End If
                cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RelationRoots)

                ' Exactly one relation must match. ScheduleId is set to 0, which also keeps
                ' AppInit on SyncFiles.exe.
                If cSyncDBAccess.Tables.RelationRoots.Rows.Count = 1 Then
                    With cSyncDBAccess.Tables.RelationRoots(0)
                        FolderId = .DesktopFolderId
                        ScheduleId = 0
                        RelationId = .RelationId

                        'Save information that is needed to produce a log file.
                        Dim RelationFlags As RelationTypesFlags = .Flags
                    End With
                Else
                    g_WPFThemes.DisplayAlert(String.Format(MELRADEX_Msg(4704), strParamRelationName) & MELRADEX_Msg(3466))
                    Exit Function
                End If

            End If
            'RunningRestore is used to enable restore when viewing a restore sync set.
            For Each relationrow In cSyncDBAccess.Tables.RelationRoots
                ' A single relation root with the Restore flag is enough to set RunningRestore,
                ' and the scan stops at the first match.
                If (relationrow.Flags And RelationTypesFlags.Restore) <> 0 Then
                    cSyncPreview.RunningRestore = True
                    Exit For
                End If
            Next

            Dim strRelationId As New System.Text.StringBuilder(128)
            ' Builds a comma list of relation ids. For example, ids 4 and 9 give "4,9,", and the
            ' trailing comma is removed below to leave "4,9" for the IN clause.
            For Each row As DBTables.RelationRootsRow In cSyncDBAccess.Tables.RelationRoots.Rows()

                strRelationId.Append(row.RelationId)
                strRelationId.Append(",")
            Next
            strRelationId.Remove(strRelationId.Length - 1, 1)
            ' Rows are ordered by relation and then by root number, so the roots of each relation
            ' stay together in order.
            strSql = "Select * From RootPaths Where RelationId IN (" & strRelationId.ToString & ") Order By RelationId, RootNumber "

            ' The whole select text of the matching adapter is replaced, not appended to, before
            ' the fill.
            If cAdoNet.IsJet Then
                With cSyncDBAccess.daOleRootPaths.SelectCommand
                    .CommandText = strSql
                End With
            Else
                With cSyncDBAccess.daSQLRootPaths.SelectCommand
                    .CommandText = strSql
                End With
            End If
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RootPaths)

            'RunningArchive is used to enable Remove Data from viewing an Archive sync set.
            For Each rootrow As DBTables.RootPathsRow In cSyncDBAccess.Tables.RootPaths.Rows
                ' A single root path with the Archive flag sets RunningArchive, and the scan stops
                ' there.
                If (rootrow.Flags And RootPathTypesFlags.Archive) <> 0 Then
                    cSyncPreview.RunningArchive = True
                    Exit For
                End If
            Next

            ' The database is closed once the preview tables are loaded; the remaining steps read
            ' from cAdoNet's stored connection settings.
            cAdoNet.CloseDB()

            ServiceSet = New MELRADEXAppLib.ComServiceSet(cMELRADEX)
            With m_OutputCmd
                .Append(" /XP")
                ' The job id from the newly created ServiceSet follows /XP directly, with no space
                ' between them.
                .Append(ServiceSet.JobId.ToString)
                If cAdoNet.IsJet Then
                    .Append(" /J""")
                    ' If /J was not given, the path cAdoNet actually opened is used, so the child
                    ' always gets a /J value in Jet mode.
                    If Len(strParamJetDBPath) = 0 Then strParamJetDBPath = cAdoNet.DatabasePath
                    .Append(strParamJetDBPath)
                    .Append("""")
                Else
                    ' In SQL mode the server, failover partner and database names come from
                    ' cAdoNet, each in quotes, for example /I"srv" /H"" /D"db".
                    .AppendFormat(" /I""{0}"" /H""{1}"" /D""{2}"" ", cAdoNet.SQLServerName, cAdoNet.SQLFailoverPartner, cAdoNet.SQLDBName)
                End If

                If Len(strParamRelationName) > 0 Then
                    RelationName = strParamRelationName
                    ScheduleName = ""
                    .Append(" /R""")
                    ' Embedded quotes are doubled so the name stays a single quoted operand; for
                    ' example, the name ab"c becomes /R"ab""c".
                    .Append(strParamRelationName.Replace("""", """"""))
                    .Append("""")
                Else
                    ScheduleName = strParamScheduleName
                    RelationName = ""
                    .Append(" /S""")
                    .Append(strParamScheduleName.Replace("""", """"""))
                    .Append("""")
                End If
                'General parameters
                .Append(" /C""")
                .Append(MachineName.LocalMachine.ComputerName.Replace("""", """"""))
                .Append("""")
                .Append(" /U""")
                .Append((Environment.UserDomainName & "\" & Environment.UserName).Replace("""", """"""))
                .Append("""")
                .AppendFormat(" /6{0}", g_JobIdForJob.ToString)
                .AppendFormat(" /2{0}", FolderId)
                .AppendFormat(" /3{0}", ScheduleId)
                .AppendFormat(" /4{0}", RelationId)

            End With

            ' A /L request without /5 is refused with messages 5416 and 5417. When /9 is absent,
            ' the /L name becomes the status access name.
            If Len(paramStatusAccessName) > 0 Then
                If Len(g_paramStatusConnection) = 0 Then
                    cMELRADEX.MELRADEX_DebugNotify(String.Format(MELRADEX_Msg(5416), paramStatusAccessName) & MELRADEX_Msg(5417), MsgBoxStyle.Exclamation)
                    Return False
                End If
                If Len(g_paramStatusAccessName) = 0 Then
                    g_paramStatusAccessName = paramStatusAccessName
                End If
            End If

            'Now finish the JobId processing
            Using server As New MELRADEXServerSet(cMELRADEX, ServiceSet, cAdoNet)
                ' The Using block disposes the server set right after InitializeFromDatabase has
                ' run.
                server.InitializeFromDatabase()
            End Using

            ' All three of /5, /8 and /9 must be set to use a remote status service; if any one is
            ' missing, the local service item is used.
            If Len(g_paramStatusConnection) = 0 OrElse Len(g_paramStatusComputer) = 0 OrElse Len(g_paramStatusAccessName) = 0 Then
                'User did not specify a connection method or connection agent access name.
                StatusServer = ServiceSet.LocalServiceItem
            Else
                ' /5 is read as "binding!encryption!port!computer", so "2!1!4000!hostA" gives
                ' binding 2, encryption 1 and port 4000. Fewer than four parts, or a non-numeric
                ' field, throws and is caught below.
                Dim conparms() As String = g_paramStatusConnection.Split("!"c)
                Dim strError As String = ""
                Dim binding As MFTEnums.BindingTypes
                Dim encryption As MFTEnums.EncryptionTypes
                Dim iPortNum As Integer
                Dim strComputerName As String = ""

                Try
                    binding = CType(CInt(conparms(0)), MFTEnums.BindingTypes)
                    encryption = CType(CInt(conparms(1)), MFTEnums.EncryptionTypes)
                    iPortNum = CInt(conparms(2))
                    strComputerName = conparms(3)
                Catch ex As Exception
                    MELRADEX_AssertErrAttach(ex)
                    strError = MELRADEX_Msg(5418) & g_paramStatusConnection
                End Try

                ' A malformed /5 shows message 5418 with the raw text and returns False before any
                ' service configuration is created.
                If Len(strError) > 0 Then
                    cMELRADEX.MELRADEX_DebugNotify(strError & MELRADEX_Msg(5417), MsgBoxStyle.Exclamation)
                    Return False
                End If

                ' Registers or reuses a service configuration for the /8 computer and the /9
                ' access name with the parsed binding, encryption and port, before the matching
                ' service item is looked up.
                ServiceConfig.FindOrCreateServiceConfig(g_paramStatusComputer, g_paramStatusAccessName, _
                    , binding, encryption, iPortNum)

                ' The service item is found or created for the /8 computer with the
                ' ForceExtSecHint flag.
                StatusServer = ServiceSet.FindOrCreateServiceItem(g_paramStatusComputer, , MFTEnums.AgentConfig_Flags.ForceExtSecHint)
            End If

            Dim exStatus As MELRADEXException = Nothing
            ' On failure exStatus carries the error, its message is shown as a warning, and the
            ' function returns False.
            If Not StatusServer.StatusConnectToService(exStatus) Then
                Err.Clear()
                cMELRADEX.MELRADEX_DebugNotify(exStatus.Message, MsgBoxStyle.Exclamation, True)
                Return False
            End If
            ' Agent tracing is requested on the status connection only after /TA and only once the
            ' connection has succeeded.
            If paramTraceAgent Then
                StatusServer.StatusTracingJob = RequestTrace.RequestTypes.RequestTrace
            End If
            Return True

        Catch ex As Exception
            ' Unexpected errors are attached and shown as critical; the result stays at the False
            ' set before the loop.
            MELRADEX_AssertErrAttach(ex)
            cMELRADEX.MELRADEX_DebugNotify(, MsgBoxStyle.Critical)
        End Try

    End Function

End Class
