' Starts the sync command-line program. AppInit builds the shared database and sync objects, then
' parses the command line, then creates the service and server sets that depend on what was
' parsed. ProcessCommandLine reads switches made of a slash, a letter and a value written directly
' after it. It checks them for repeats and conflicts, gathers every problem into one message, sets
' up logging, waits if asked and opens the database. Parsed results go into shared fields such as
' m_StartJob, m_RelationName and m_ServiceServer, and into this class's three trace fields, which
' AppInit reads afterwards.
Imports ValriRiaLib
Imports MELRADEXComServiceSetLib
Imports DorleTra
Imports MELRADEXDBLib4
Imports MELRADEXEnumLib
Imports ZendaTec
Imports MELRADEXLicenseLib4
Imports QuaroTo
Imports MELRADEXWPFThemeLib
Imports System.Globalization
Imports System.Text
Imports System.Threading
Imports SyncCommonLib
Imports SyncDBLib

Friend Class AppInitialize
  Private Const ModuleName As String = "AppInitialize"
  ''' <summary>
  ''' Job trace level chosen by /T or /TW; ProcessCommandLine reads it to decide how logging starts.
  ''' </summary>
  Private m_TraceJob As RequestTrace.RequestTypes
  ''' <summary>
  ''' Status-service trace level chosen by /TSS or /TSSW, copied onto ServiceSet in AppInit.
  ''' </summary>
  Private m_TraceStatusServices As RequestTrace.RequestTypes
  ''' <summary>
  ''' Set by /TM; AppInit then raises ServiceSet's log detail to EveryMinute.
  ''' </summary>
  Private m_TraceMemory As Boolean

  ''' <summary>
  ''' Returns True only when every step completes. A False return from ProcessCommandLine, including
  ''' the /? help path, makes this return False too.
  ''' </summary>
  Public Function AppInit() As Boolean
    Dim Proc As Integer
    Dim Success As Boolean = False

    Try
      ' The matching RoutinePop is in the Finally block, so the push is undone on every exit path,
      ' including early returns and exceptions.
      Proc = cMELRADEX.MELRADEX_RoutinePush("AppInitialize.AppInit")

      Call ServiceConfig.InitServiceConfig1(cMELRADEX)

      ' The database and sync objects are created before the command line is parsed, because
      ' ProcessCommandLine sets registers on cAdoNet and opens the database through it.
      cAdoNet = New MELRADEXDBLib4.MELRADEXAdoNet(cMELRADEX)
      cSyncDBAccess = New SyncDBLib.SyncDBAccess(cMELRADEX, cAdoNet)
      cSyncCommon = New SyncCommonLib.SyncCommon(cMELRADEX, True, cSyncDBAccess)

      If Not ProcessCommandLine() Then Return False

      ' ServiceSet is created only after parsing, so the /TSS, /TSSW and /TM choices can be
      ' applied to it.
      ServiceSet = New MELRADEXComServiceSetLib.ComServiceSet(cMELRADEX)
      ServiceSet.TraceStatusServices = m_TraceStatusServices
      If m_TraceMemory Then ServiceSet.LogDetailLevel = MELRADEXEnums.LogDetailLevels.EveryMinute

      ServerSet = New QuaroTo.MELRADEXServerSet(cMELRADEX, ServiceSet, cAdoNet)
      ServerSet.InitializeFromDatabase()

      Success = True

    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex)
      cMELRADEX.MELRADEX_DebugNotify()
    Finally
      If Not Success Then
        If cAdoNet IsNot Nothing Then cAdoNet.CloseDB()
      End If
      cMELRADEX.MELRADEX_RoutinePop(Proc)
    End Try

    Return Success
  End Function

  ''' <summary>
  ''' Returns False for /?, for any accumulated parse error, and when the OpenDatabase result
  ''' signals failure; otherwise True.
  ''' </summary>
  Private Function ProcessCommandLine() As Boolean
    Dim Success As Boolean
    Dim Proc As Integer

    Dim sWorkCommand As String
    Dim sWorkParm As String
    Dim sParmType As String
    Dim sParmValue As String

    Dim sParmSQLServer As String = ""
    Dim sParmDBUsername As String = ""
    Dim sParmDBPassword As String = ""
    Dim sParmProgramPath As String = ""
    Dim sParmRegister1 As String = ""
    Dim sParmRegister2 As String = ""
    Dim sParmRelationName As String = ""
    Dim sParmScheduleName As String = ""
    Dim sParmMonitorName As String = ""
    Dim sParmLogFolder As String = ""

    Dim sbError As New StringBuilder(capacity:=512)

    Try
      Proc = cMELRADEX.MELRADEX_RoutinePush("AppInitialize.ProcessCommandLine")

      sWorkCommand = Command()
      ' A nonzero length counts as True. The loop ends only when ParseDelimitedString has consumed
      ' the whole command string.
      While Len(sWorkCommand)
        ' Takes the next space-separated token. Empty tokens, such as those from double spaces,
        ' are skipped.
        sWorkParm = Trim(cMELRADEX.MELRADEX_ParseDelimitedString(sWorkCommand, " "))
        If Len(sWorkParm) = 0 Then Continue While

        ' The switch is the first two characters, uppercased. For example, "/XStart" gives type
        ' "/X" and value "Start", and "/W30" gives "/W" and "30". A value separated by a space, as
        ' in "/J Server", becomes its own token "Server" with type "SE" and is reported as
        ' unknown.
        sParmType = UCase(Left(sWorkParm, 2))
        If Len(sWorkParm) > 2 Then
          sParmValue = Trim(cMELRADEX.MELRADEX_ParseDelimitedString(Mid(sWorkParm, 3), " "))
        Else
          sParmValue = ""
        End If

        Select Case sParmType
          Case "/?" 'Prompt user with list of commands
            ' Help must be visible, so the no-UI setting is cleared before the usage text is
            ' built.
            cMELRADEX.NoUserInterface = False

            With sbError
              .Append(String.Format(MELRADEX_Msg(2810), cMELRADEX.MELRADEX_ProgramName)) : .Append(vbCrLf)
              .Append(MELRADEX_Msg(2831))
              .Append(MELRADEX_Msg(2811)) 'Usage
              .Append(MELRADEX_Msg(2812))
              .Append(MELRADEX_Msg(2813))
              .Append(MELRADEX_Msg(2814))
              .Append(vbCrLf)
              .Append(vbCrLf)
              .Append("/?") : .Append(vbTab) : .Append(MELRADEX_Msg(2815)) : .Append(vbCrLf)
              .Append(vbTab) : .Append(MELRADEX_Msg(2816)) : .Append(vbCrLf)
              .Append("/T") : .Append(vbTab) : .Append(MELRADEX_Msg(2817)) : .Append(vbCrLf)
              .Append("/TW") : .Append(vbTab) : .Append(MELRADEX_Msg(2820)) : .Append(vbCrLf)
              .Append("/V") : .Append(vbTab) : .Append(MELRADEX_Msg(3344) & MELRADEX_Msg(3345)) : .Append(vbCrLf)
              .Append("/Wn") : .Append(vbTab) : .Append(MELRADEX_Msg(5017) & MELRADEX_Msg(5018)) : .Append(vbCrLf)
              .Append(vbCrLf)
              .Append(vbCrLf)
              .Append("/XStart") : .Append(vbTab) : .Append(MELRADEX_Msg(5019)) : .Append(vbCrLf)
              .Append(vbTab) : .Append(MELRADEX_Msg(5020)) : .Append(vbCrLf)
              .Append(vbCrLf)
              .Append("/XStop") : .Append(vbTab) : .Append(MELRADEX_Msg(5021)) : .Append(vbCrLf)
              .Append(vbTab) : .Append(MELRADEX_Msg(5022)) : .Append(vbCrLf)
              .Append(vbCrLf)
              .Append("/XStartAll") : .Append(vbTab) : .Append("To request that all monitors start on the specified database. ") : .Append(vbCrLf)
              .Append(vbCrLf)
              .Append("/XStopAll") : .Append(vbTab) : .Append(MELRADEX_Msg(5023)) : .Append(vbCrLf)
              .Append(vbTab) : .Append(MELRADEX_Msg(5024)) : .Append(vbCrLf)
              .Append(vbCrLf)
              .Append("/XRescan") : .Append(MELRADEX_Msg(5880)) : .Append(vbCrLf)
              .Append(vbCrLf)
              .Append("/R") : .Append(MELRADEX_Msg(3348)) : .Append(vbCrLf)
              .Append("/S") : .Append(MELRADEX_Msg(3349)) : .Append(vbCrLf)
              .Append("/M") : .Append(MELRADEX_Msg(5025)) : .Append(vbCrLf)
              .Append(vbCrLf)
              .Append(MELRADEX_Msg(3351)) : .Append(vbCrLf)
              .Append(vbTab) : .Append(MELRADEX_Msg(2822)) : .Append(vbCrLf)
              .Append(vbCrLf)
              .Append(MELRADEX_Msg(2829)) : .Append(vbCrLf)
              .Append(vbTab) : .Append(MELRADEX_Msg(2833)) : .Append(vbCrLf)
              .Append(vbTab) : .Append(MELRADEX_Msg(2834)) : .Append(vbCrLf)
              .Append(MELRADEX_Msg(2830)) : .Append(vbCrLf)
              .Append(vbTab) : .Append(MELRADEX_Msg(2835)) : .Append(vbCrLf)
              .Append(MELRADEX_Msg(4445)) : .Append(vbCrLf)
              .Append(vbTab) : .Append(MELRADEX_Msg(2837)) : .Append(vbCrLf)
              .Append(vbCrLf)
              .Append(MELRADEX_Msg(5026)) : .Append(vbCrLf)
              .Append(vbTab) : .Append(MELRADEX_Msg(5027) & MELRADEX_Msg(5028)) : .Append(vbCrLf)
              .Append(MELRADEX_Msg(5029)) : .Append(vbCrLf)
              .Append(vbTab) : .Append(MELRADEX_Msg(5027) & MELRADEX_Msg(5028)) : .Append(vbCrLf)
              .Append(vbCrLf)
              .Append("/Licenses") : .Append(vbTab) : .Append(MELRADEX_Msg(3374)) : .Append(vbCrLf)
              .Append(vbCrLf)
              .Append(vbCrLf)
            End With

            'Use the warning method to immediately display the dialog.
            Call cMELRADEX.MELRADEXMsgBox(sbError.ToString, MsgBoxStyle.OkOnly, "", MsgBoxResult.Cancel)
            ' Success is still False here. The help path stops parsing, and AppInit returns False
            ' without starting anything.
            Return Success

          Case "/C" 'set custom "culture"
            Try
              ' An unrecognised culture name throws. The error is collected and parsing continues.
              Thread.CurrentThread.CurrentUICulture = New CultureInfo(sParmValue)
            Catch ex As Exception
              sbError.Append(String.Format(MELRADEX_Msg(2865), sParmValue))
              sbError.Append(MELRADEXException.MELRADEX_ExceptionMessage(ex))
            End Try

          Case "/T" 'Set trace options
            ' Maps the suffix to a setting: "/T" gives basic job trace and "/TW" full job trace.
            ' "/TSS" and "/TSSW" set status-service tracing, and "/TM" starts memory statistics.
            Select Case UCase(sParmValue)
              Case ""
                m_TraceJob = RequestTrace.RequestTypes.TraceBasic

              Case "W"
                m_TraceJob = RequestTrace.RequestTypes.TraceFull

              Case "SS"
                m_TraceStatusServices = RequestTrace.RequestTypes.TraceBasic

              Case "SSW"
                m_TraceStatusServices = RequestTrace.RequestTypes.TraceFull

              Case "M"
                m_TraceMemory = True
                cMELRADEX.cMELRADEXLog.MemoryStatsStart()

              Case Else
                'unknown option specified - just form a useful error message
                sbError.Append(String.Format(MELRADEX_Msg(2825), sParmType, sParmValue) & vbCrLf)
            End Select

          Case "/V" 'Enable User Interface
            cMELRADEX.NoUserInterface = False

            If Len(sParmValue) > 0 Then sbError.Append(String.Format(MELRADEX_Msg(2825), sParmType, sParmValue)) : sbError.Append(vbCrLf)

          Case "/W" 'Wait for seconds
            If Len(sParmValue) = 0 Then
              sbError.Append(String.Format(MELRADEX_Msg(5030), sParmType)) : sbError.Append(vbCrLf)
            Else
              ' On a non-numeric value, TryParse leaves m_parmWaitSeconds at 0 and the error is
              ' recorded.
              If Int32.TryParse(sParmValue, m_parmWaitSeconds) Then
              Else
                sbError.Append(String.Format(MELRADEX_Msg(5030), sParmType)) : sbError.Append(vbCrLf)
              End If
            End If

          Case "/J" 'Job Server
            ' /J and /D exclude each other. Repeating either switch is reported as a duplicate.
            If Len(sParmSQLServer) > 0 Then
              sbError.Append(String.Format(MELRADEX_Msg(2838), sParmType)) : sbError.Append(vbCrLf)

            ElseIf Len(sParmProgramPath) > 0 Then
              sbError.Append(MELRADEX_Msg(2839)) : sbError.Append(vbCrLf)

            Else
              ' The server value is passed through MELRADEX_UNCPath before being stored.
              sParmSQLServer = cMELRADEX.MELRADEX_UNCPath(sParmValue)
            End If

          Case "/D" 'Directory name for programs
            If Len(sParmProgramPath) > 0 Then
              sbError.Append(String.Format(MELRADEX_Msg(2838), sParmType)) : sbError.Append(vbCrLf)

            ElseIf Len(sParmSQLServer) > 0 Then
              sbError.Append(MELRADEX_Msg(2839)) : sbError.Append(vbCrLf)

            ElseIf Len(sParmValue) = 0 Then
              sbError.Append(MELRADEX_Msg(2840)) : sbError.Append(vbCrLf)

            Else
              sParmProgramPath = sParmValue
            End If

          Case "/I" 'Database user name
            ' The duplicate check tests the stored value, so a repeat after an empty first value,
            ' as in "/I /Iuser", is accepted.
            If Len(sParmDBUsername) > 0 Then
              sbError.Append(String.Format(MELRADEX_Msg(2838), sParmType)) : sbError.Append(vbCrLf)

            Else
              sParmDBUsername = sParmValue
            End If

          Case "/H" 'Database password
            If Len(sParmDBPassword) > 0 Then
              sbError.Append(String.Format(MELRADEX_Msg(2838), sParmType)) : sbError.Append(vbCrLf)

            Else
              sParmDBPassword = sParmValue
            End If

          Case "/P" 'Log folder
            If Len(sParmLogFolder) > 0 Then
              sbError.Append(String.Format(MELRADEX_Msg(2838), sParmType)) : sbError.Append(vbCrLf)

            Else
              sParmLogFolder = sParmValue
            End If

          Case "/R" 'Relation Name
            ' Only one of /R, /S and /M may be given; each is also rejected when repeated.
            If Len(sParmRelationName) > 0 Then
              sbError.Append(String.Format(MELRADEX_Msg(2838), sParmType)) : sbError.Append(vbCrLf)

            ElseIf Len(sParmScheduleName) > 0 Or Len(sParmMonitorName) > 0 Then
              sbError.Append(MELRADEX_Msg(3352)) : sbError.Append(vbCrLf)

            Else
              sParmRelationName = sParmValue
            End If

          Case "/S" 'Schedule Name
            If Len(sParmScheduleName) > 0 Then
              sbError.Append(String.Format(MELRADEX_Msg(2838), sParmType)) : sbError.Append(vbCrLf)

            ElseIf Len(sParmRelationName) > 0 Or Len(sParmMonitorName) > 0 Then
              sbError.Append(MELRADEX_Msg(3352)) : sbError.Append(vbCrLf)

            Else
              sParmScheduleName = sParmValue
            End If

          Case "/M" 'Monitor Name
            If Len(sParmMonitorName) > 0 Then
              sbError.Append(String.Format(MELRADEX_Msg(2838), sParmType)) : sbError.Append(vbCrLf)

            ElseIf Len(sParmRelationName) > 0 Or Len(sParmScheduleName) > 0 Then
              sbError.Append(MELRADEX_Msg(3352)) : sbError.Append(vbCrLf)

            Else
              sParmMonitorName = sParmValue
            End If

          Case "/G" 'Clear Password Key
            ' This switch, like /K, turns the user interface back on.
            cMELRADEX.NoUserInterface = False

            If Len(m_ClearKey) > 0 Then
              sbError.Append(String.Format(MELRADEX_Msg(2838), sParmType)) : sbError.Append(vbCrLf)

            Else
              m_ClearKey = sParmValue
            End If

          Case "/Q" 'Reset QueueName
            ' No duplicate check here, so the last /Q given wins.
            m_QResetName = sParmValue

          Case "/K" 'Add security key
            cMELRADEX.NoUserInterface = False

            If Len(m_SecurityAddKey) > 0 Then
              sbError.Append(String.Format(MELRADEX_Msg(2838), sParmType)) : sbError.Append(vbCrLf)

            Else
              ' The Else branch runs only while the key is still empty, so after a defaulted "/K"
              ' any further /K counts as a duplicate.
              m_SecurityAddKey = sParmValue
              'Default to the BASE key when none is given.
              If Len(m_SecurityAddKey) = 0 Then
                m_SecurityAddKey = "SPI"
              End If
            End If

          Case "/X"
            ' START and STARTALL conflict with STOP and STOPALL in either order of appearance.
            ' Repeating the same word is not rejected.
            Select Case UCase(sParmValue)
              Case "START"
                'Inconsistent to process a START if the STOP is ON the command-line.
                If m_StopJob OrElse m_StopAll Then
                  sbError.Append(MELRADEX_Msg(3353)) : sbError.Append(vbCrLf)
                Else
                  m_StartJob = True
                End If

              Case "STARTALL"
                'Inconsistent to process a START if the STOP is ON the command-line.
                If m_StopJob OrElse m_StopAll Then
                  sbError.Append(MELRADEX_Msg(3353)) : sbError.Append(vbCrLf)
                Else
                  m_StartAll = True
                End If

              Case "STOPALL"
                'Inconsistent to process a STOP if the START is ON the command-line.
                If m_StartJob OrElse m_StartAll Then
                  sbError.Append(MELRADEX_Msg(3353)) : sbError.Append(vbCrLf)
                Else
                  m_StopAll = True
                End If

              Case "STOP"
                'Inconsistent to process a STOP if the START is ON the command-line.
                If m_StartJob OrElse m_StartAll Then
                  sbError.Append(MELRADEX_Msg(3353)) : sbError.Append(vbCrLf)
                Else
                  m_StopJob = True
                End If

              Case "RESCAN"
                m_Rescan = True

              Case Else
                sbError.Append(String.Format(MELRADEX_Msg(2825), sParmType, sParmValue)) : sbError.Append(vbCrLf)
            End Select

          Case "/A" 'Start Services
            ' /A and /B share m_ServiceServer, so only one of them may appear, and only once.
            ' Without a value, the local computer name is used.
            If m_ServicesStart OrElse m_ServicesStop Then
              sbError.Append(MELRADEX_Msg(5031)) : sbError.Append(vbCrLf)
            Else
              m_ServicesStart = True
              If Len(sParmValue) = 0 Then
                m_ServiceServer = MachineName.LocalMachine.ComputerName
              Else
                m_ServiceServer = sParmValue
              End If
            End If

          Case "/B" 'Stop Services
            If m_ServicesStart OrElse m_ServicesStop Then
              sbError.Append(MELRADEX_Msg(5032)) : sbError.Append(vbCrLf)
            Else
              m_ServicesStop = True
              If Len(sParmValue) = 0 Then
                m_ServiceServer = MachineName.LocalMachine.ComputerName
              Else
                m_ServiceServer = sParmValue
              End If
            End If

          Case "/$"
            If sParmValue.StartsWith("*") Then
              sParmRegister1 = sParmValue
            Else
              sParmRegister1 = MELRADEXCrypto.Symmetric.TranslateTo(sParmValue)
            End If

          Case "/#"
            If sParmValue.StartsWith("*") Then
              sParmRegister2 = sParmValue
            Else
              ' Same as /$, but translated with the Custom mid key, for Register2.
              sParmRegister2 = MELRADEXCrypto.Symmetric.TranslateTo(sParmValue, MELRADEXCrypto.Symmetric.MidKey.Custom)
            End If

          Case Else
            sbError.Append(String.Format(MELRADEX_Msg(2841), sWorkParm)) : sbError.Append(vbCrLf)
        End Select
      End While

      ' Requires at least one action: start or stop all, a service server, a relation, schedule or
      ' monitor name, the update-agent flag, a clear key, a security key, a queue reset name, or a
      ' wait. START or STOP alone does not satisfy this check.
      If Not m_StartAll _
      AndAlso Not m_StopAll _
      AndAlso Len(m_ServiceServer) = 0 _
      AndAlso Len(sParmRelationName) = 0 AndAlso Len(sParmScheduleName) = 0 AndAlso Len(sParmMonitorName) = 0 _
      AndAlso Not m_UpdateAgent _
      AndAlso Len(m_ClearKey) = 0 AndAlso Len(m_SecurityAddKey) = 0 AndAlso Len(m_QResetName) = 0 _
      AndAlso m_parmWaitSeconds = 0 _
      Then
        sbError.Append(MELRADEX_Msg(3354) & MELRADEX_Msg(3355)) : sbError.Append(vbCrLf)
      End If

      ' Assigned only when given, so an existing value in these fields is kept when the switch is
      ' absent.
      If Len(sParmRelationName) > 0 Then m_RelationName = sParmRelationName
      If Len(sParmScheduleName) > 0 Then m_ScheduleName = sParmScheduleName
      If Len(sParmMonitorName) > 0 Then m_MonitorName = sParmMonitorName

      ' Assigned even when /P was not given, in which case the folder is set to an empty string.
      cMELRADEX.cMELRADEXLog.LogFolder = sParmLogFolder

      ' Full tracing passes 1000 as the third LogStart argument, basic tracing passes 0. With no
      ' /T, logging is not started here.
      If m_TraceJob = RequestTrace.RequestTypes.TraceFull Then
        cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
      ElseIf m_TraceJob = RequestTrace.RequestTypes.TraceBasic Then
        cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
      End If

      ' The command line is logged before the error check, so rejected command lines are also
      ' passed to the log.
      cMELRADEX.cMELRADEXLog.InsertMsg("Command Line: " & Command(), True, True)

      'If there were errors ...
      If sbError.Length Then
        MsgBox(sbError.ToString, MsgBoxStyle.Exclamation, "SyncCmd")
        Err.Clear()
        cMELRADEX.MELRADEX_DebugNotify(sbError.ToString, MsgBoxStyle.Exclamation, True)
        Return Success
      End If

      ' Seconds are converted to milliseconds, so /W30 sleeps for 30000.
      If m_parmWaitSeconds > 0 Then Call cMELRADEX.MELRADEX_Sleep(m_parmWaitSeconds * 1000)

      ' When /D is given without /I, the computer name is used as the database user name.
      If Len(sParmProgramPath) > 0 AndAlso Len(sParmDBUsername) = 0 Then sParmDBUsername = MachineName.LocalMachine.ComputerName
      cAdoNet.Register1 = sParmRegister1
      cAdoNet.Register2 = sParmRegister2
      cAdoNet.SaveConnectionInfo("", sParmDBPassword, sParmSQLServer, sParmDBUsername, sParmProgramPath)
      ' A True result from OpenDatabase is handled as the failure case. The code clears the error,
      ' reports the message and returns False, and only a False result lets the routine go on to
      ' succeed.
      If cAdoNet.OpenDatabase() Then
        cMELRADEX.MELRADEX_ErrClear()
        cMELRADEX.MELRADEX_DebugNotify(String.Format(MELRADEX_Msg(2827), cMELRADEX.ProductName), MsgBoxStyle.Exclamation, True)
        Return Success
      End If

      Success = True

    Catch ex As Exception
      MELRADEX_AssertErrAttach(ex)
      cMELRADEX.MELRADEX_DebugNotify()
    Finally
      cMELRADEX.MELRADEX_RoutinePop(Proc)
    End Try

    Return Success
  End Function

End Class
