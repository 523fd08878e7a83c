Imports SyncDBLib
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports SyncUtilLib
Imports System.Text
Imports ValriRiaLib

''' <summary>
''' Builds the shared database and common objects, applies the command-line options, then validates
''' and saves the database connection.
''' </summary>
Friend Class AppInitializeSchedMgr
    '
    '   AppInitialize- Class to initialize the Scheduler Manager application by establishing database connection
    '
    '
    Private Const ModuleName As String = "AppInitializeSchedMgr"
    Private m_OutputCmd As New StringBuilder(512)

    '
    '	Methods
    '
    Public Function AppInit() As Boolean
        Dim Failure As Boolean
        Dim StackLevel As Integer



        AppInit = False
        Try
            StackLevel = cMELRADEX.MELRADEX_RoutinePush("AppInitializeSchedMgr.AppInit", -2)

            ' The order follows the constructor arguments: cAdoNet feeds SyncDBAccess, which in
            ' turn feeds SyncCommon.
            ServiceConfig.InitServiceConfig1(cMELRADEX)

            cAdoNet = New MELRADEXDBLib4.MELRADEXAdoNet(cMELRADEX)

            cSyncDBAccess = New SyncDBLib.SyncDBAccess(cMELRADEX, cAdoNet)
            cSyncCommon = New SyncCommonLib.SyncCommon(cMELRADEX, True, cSyncDBAccess)
            ' Resources are looked up under "<assembly name>.SchedMgrResources", so renaming the
            ' assembly or the resource file breaks the lookup.
            ResourceMgr = New Resources.ResourceManager(Reflection.Assembly.GetExecutingAssembly.GetName.Name + ".SchedMgrResources", Reflection.Assembly.GetExecutingAssembly)
            cSyncCommon.SetHelpNamespace()

            ' False comes back both for invalid options and for /?, so showing the usage text also
            ' ends initialization here with AppInit False.
            If Not ProcessCommandLine() Then
                '   Report this message (always, even if tracing is turned off)
                cMELRADEX.cMELRADEXLog.InsertMsg("Command line not valid", True)
                Exit Function
            End If

            Dim General As New MELRADEXSyncUtil(cMELRADEX, g_WPFThemes)
            Dim PromptOption As MELRADEXSyncUtil.PromptOptions = MELRADEXSyncUtil.PromptOptions.PromptOnError
            Dim ErrDescription As String = ""

            ' The literal argument 4 is passed through as given. The return code lands in
            ' SPIErr_Number.
            cMELRADEX.MELRADEXErr_Number = General.ValidateDB(ErrDescription, JetDBName, SQLDBServer, SQLFailServer, SQLDBName, Register1, Register2, "", 4, PromptOption)
            If cMELRADEX.MELRADEXErr_Number <> 0 Then
                cMELRADEX.MELRADEXErr_Description = ErrDescription
                ' Codes 1001 and -2147217842 fail without an alert. Any other nonzero code shows
                ' the code and its description.
                If Not (cMELRADEX.MELRADEXErr_Number = 1001) And Not (cMELRADEX.MELRADEXErr_Number = -2147217842) Then
                    g_WPFThemes.DisplayAlert(MELRADEX_Msg(4692) & vbNewLine & MELRADEX_Msg(1871) & cMELRADEX.MELRADEXErr_Number & vbNewLine & cMELRADEX.MELRADEXErr_Description)
                End If
                Failure = True
            End If

            ' Register values and connection details are saved only when validation succeeded.
            If Not Failure Then
                cAdoNet.Register1 = Register1
                cAdoNet.Register2 = Register2
                Call cAdoNet.SaveConnectionInfo("", SQLFailServer, JetDBName, SQLDBServer, SQLDBName)
            End If

            '   Report whether it worked
            AppInit = Not Failure
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            cMELRADEX.MELRADEX_DebugNotify(, MsgBoxStyle.Critical)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(StackLevel)
        End Try


    End Function

    ''' <summary>
    ''' Example: "/Dsales /$abc /#xyz" becomes "/Dsales /$*** /#***". Anything after /$ or /# up to
    ''' whitespace is hidden, wherever it appears.
    ''' </summary>
    Private Function MaskRegisterValues(CmdLine As String) As String
        '   Hide the values of the register options before the command line is written to the log
        Return System.Text.RegularExpressions.Regex.Replace(CmdLine, "(/[\$#])\S*", "$1***")
    End Function

    Private Function ProcessCommandLine() As Boolean
        Const ModuleName As String = "ProcessCommandLine"
        Dim StackLevel As Integer
        Dim CmdOperands As String
        Dim CurOperand, OperandType, OperandValue As String

        ' These locals shadow the module globals of the same names. They track what this parse has
        ' seen; the globals are written through the SchedMgrGlobals prefix.
        Dim JetDBName As String = ""
        Dim SQLDBName As String = ""
        Dim SQLDBServer As String = ""
        Dim SQLFailServer As String = ""
        Dim LogFolder As String = ""
        Dim WrapTrace As Boolean
        Dim ErrorMessage As New StringBuilder(512)

        ProcessCommandLine = False
        Try
            StackLevel = cMELRADEX.MELRADEX_RoutinePush("AppInitializeSchedMgr.ProcessCommandLine", -2)
            CmdOperands = Command()

            Dim OriginalCmdOperands As String = CmdOperands

            ' Both log writes of the command line in this routine go through the mask.
            cMELRADEX.cMELRADEXLog.InsertMsg("CmdOperands = " + MaskRegisterValues(CmdOperands), True)
            ' An empty or blank command line is valid and leaves the database globals untouched.
            If Len(Trim(CmdOperands)) = 0 Then
                ProcessCommandLine = True
                Exit Try
            End If

            '
            '   Process the command line
            '
            '   Parse the line into individual command line options. This involves looking for individual 
            '   specifiers, starting with a slash and ending with a space. If there's no closing space, use
            '   the entire end of the command line as the last specifier
            '
            Do While Len(CmdOperands) <> 0
                CurOperand = Trim(cMELRADEX.MELRADEX_ParseDelimitedString(CmdOperands, " "))
                ' Empty operands are skipped rather than reported as invalid.
                If Len(CurOperand) = 0 Then
                    Continue Do
                End If

                ' Example: "/jC:\Data\x.mdb" gives type "/J" and value "C:\Data\x.mdb".
                OperandType = UCase(Left(CurOperand, 2))
                If Len(CurOperand) > 2 Then
                    OperandValue = Trim(cMELRADEX.MELRADEX_ParseDelimitedString(Mid(CurOperand, 3), " "))
                Else
                    OperandValue = ""
                End If

                Select Case OperandType
                    ' /? ignores any later options and returns False. Errors already collected for
                    ' earlier options appear above the usage text.
                    Case "/?"

                        With ErrorMessage
                            .Append(String.Format(MELRADEX_Msg(2810), cMELRADEX.MELRADEX_ProgramName))
                            .Append(vbNewLine)
                            .Append(MELRADEX_Msg(2831))    'Usage:
                            .Append(MELRADEX_Msg(2811))    '   Operating with no options specified will use the JetDB located in ...
                            .Append(MELRADEX_Msg(2812))    '   To specify a Jet database:
                            .Append(MELRADEX_Msg(2813))    '   To specify a SQL Server database:
                            .Append(MELRADEX_Msg(2814))    '   Valid options are:
                            .Append(vbNewLine)
                            .Append(vbNewLine)

                            .Append("/?")
                            .Append(vbTab)
                            .Append(MELRADEX_Msg(2815))    '   Describe this syntax
                            .Append(vbNewLine)
                            .Append(vbTab)
                            .Append(MELRADEX_Msg(2816))    '   When specified, other options are ignored
                            .Append(vbNewLine)

                            '   DB selection
                            .Append(MELRADEX_Msg(2829))    '   Database selection
                            .Append(vbNewLine)
                            .Append(vbTab)
                            .Append(MELRADEX_Msg(3430))    '   Path for database ....
                            .Append(vbNewLine)
                            .Append(vbTab)
                            .Append(MELRADEX_Msg(3431))    '   Name of SQL database
                            .Append(vbNewLine)
                            .Append(MELRADEX_Msg(2830))    '   Database selection
                            .Append(vbNewLine)
                            .Append(vbTab)
                            .Append(MELRADEX_Msg(3431))    '   Name of SQL database
                            .Append(vbNewLine)
                            .Append(MELRADEX_Msg(4445))    '   Database failover
                            .Append(vbNewLine)
                            .Append(vbTab)
                            .Append(MELRADEX_Msg(2837))    '   SQL failover server
                            .Append(vbNewLine)
                            .Append(vbNewLine)
                            '
                        End With
                        '   Display the error message and cancel loading the application
                        g_WPFThemes.DisplayAlert(ErrorMessage.ToString)
                        Exit Function
                    Case "/T"
                        ' /TW sets the global WrapTracingOn, while a bare /T sets the local
                        ' WrapTrace. Any other value is an error.
                        If UCase(OperandValue) = "W" Then
                            WrapTracingOn = True
                        ElseIf Len(OperandValue) = 0 Then
                            WrapTrace = True
                        Else
                            ErrorMessage.Append(String.Format(MELRADEX_Msg(2825), OperandType, OperandValue))    '   Command option /Txxx not valid
                            ErrorMessage.Append(vbNewLine)
                        End If
                    Case "/P"
                        If Len(LogFolder) > 0 Then
                            ErrorMessage.Append(String.Format(MELRADEX_Msg(2838), OperandType))    '    Duplicate command line option
                            ErrorMessage.Append(vbNewLine)
                        Else
                            LogFolder = OperandValue
                        End If
                    Case "/J"
                        ' An empty /J value leaves JetDBName empty, so that /J counts neither as a
                        ' duplicate nor as a conflict with a later /D.
                        If Len(JetDBName) > 0 Then
                            ErrorMessage.Append(String.Format(MELRADEX_Msg(2838), OperandType))    '    Duplicate command line option
                            ErrorMessage.Append(vbNewLine)
                        ElseIf Len(SQLDBName) > 0 Then
                            ErrorMessage.Append(MELRADEX_Msg(2839))    '    Both Jet Database and SQL Database specified
                            ErrorMessage.Append(vbNewLine)
                        Else
                            JetDBName = OperandValue
                            SchedMgrGlobals.JetDBName = JetDBName
                        End If
                    Case "/D"
                        ' /J and /D exclude each other whichever comes first, and /D must also
                        ' have a value.
                        If Len(SQLDBName) > 0 Then
                            ErrorMessage.Append(String.Format(MELRADEX_Msg(2838), OperandType))    '    Duplicate command line option
                            ErrorMessage.Append(vbNewLine)
                        ElseIf Len(JetDBName) > 0 Then
                            ErrorMessage.Append(MELRADEX_Msg(2839))    '    Both Jet Database and SQL Database specified
                            ErrorMessage.Append(vbNewLine)
                        ElseIf Len(OperandValue) = 0 Then
                            ErrorMessage.Append(MELRADEX_Msg(2840))    '    SQL database name may not be null
                            ErrorMessage.Append(vbNewLine)
                        Else
                            SQLDBName = OperandValue
                            SchedMgrGlobals.SQLDBName = SQLDBName
                        End If

                    Case "/I"
                        If Len(SQLDBServer) > 0 Then
                            ErrorMessage.Append(String.Format(MELRADEX_Msg(2838), OperandType))    '    Duplicate command line option
                            ErrorMessage.Append(vbNewLine)
                        Else
                            SQLDBServer = OperandValue
                            SchedMgrGlobals.SQLDBServer = SQLDBServer
                        End If
                    Case "/H"
                        If Len(SQLFailServer) > 0 Then
                            ErrorMessage.Append(String.Format(MELRADEX_Msg(2838), OperandType))    '    Duplicate command line option
                            ErrorMessage.Append(vbNewLine)
                        Else
                            SQLFailServer = OperandValue
                            SchedMgrGlobals.SQLFailServer = SQLFailServer
                        End If

                    Case "/$"
                        '   Register 1
                        If OperandValue.StartsWith("*") Then
                            SchedMgrGlobals.Register1 = OperandValue
                        Else
                            SchedMgrGlobals.Register1 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(OperandValue, 1)
                        End If
                    Case "/#"
                        '   Register 2
                        If OperandValue.StartsWith("*") Then
                            SchedMgrGlobals.Register2 = OperandValue
                        Else
                            SchedMgrGlobals.Register2 = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(OperandValue, 2)
                        End If
                    Case Else
                        ' Errors are collected rather than stopping the parse, so one message
                        ' lists every bad option.
                        ErrorMessage.Append(String.Format(MELRADEX_Msg(2841), CurOperand))    'Command option %1 not valid
                        ErrorMessage.Append(vbNewLine)

                End Select
            Loop
            '
            '   Make any adjustments to the command line parameters
            '
            If ErrorMessage.Length > 0 Then
                '
                '   Report and error condition in the command line
                '
                Call Err.Clear()
                ' With any error, the log folder and tracing settings below are not applied.
                ' Globals already assigned during the loop keep those values.
                cMELRADEX.MELRADEX_DebugNotify(ErrorMessage.ToString, MsgBoxStyle.Exclamation, True)
                ProcessCommandLine = False
                Exit Function
            End If

            '
            '   Now that the command line is parsed, build the output command from the values set on the command line.
            '
            If Len(JetDBName) > 0 Then
                ' Rebuilds the database options in quoted form, with /J taking precedence. For
                ' example, /DSales /ISRV1 gives  /D"Sales" /I"SRV1" /H"" , where the empty
                ' failover value is still written.
                m_OutputCmd.Append(" /J""")
                m_OutputCmd.Append(JetDBName)
                m_OutputCmd.Append("""")
            Else
                If Len(SQLDBName) > 0 Then
                    m_OutputCmd.Append(" /D""")
                    m_OutputCmd.Append(SQLDBName)
                    m_OutputCmd.Append("""")
                    m_OutputCmd.Append(" /I""")
                    m_OutputCmd.Append(SQLDBServer)
                    m_OutputCmd.Append("""")
                    m_OutputCmd.AppendFormat(" /H""{0}"" ", SQLFailServer)
                End If
            End If
            If Len(LogFolder) > 0 Then
                cMELRADEX.cMELRADEXLog.LogFolder = cMELRADEX.MELRADEX_BackslashAtEnd(LogFolder)
            End If
            '
            '   If the /T option was set on the command line, reset and enable logging.
            '   If the /TW option was set on the command line, set tracing to high volume and initialize it for wraparound.
            '   Tracing would have already been initialized early in this initialization sequence, but we wanted wrap
            '   tracing to use least resources until the command line was processed.
            '
            If WrapTrace Then
                ' The trace file starts here, so the masked command line is written again to keep
                ' it in the file.
                cMELRADEX.cMELRADEXLog.LogStart(True, True, 0)  'file tracing
                cMELRADEX.cMELRADEXLog.InsertMsg("CmdOperands = " + MaskRegisterValues(OriginalCmdOperands), True)
            ElseIf WrapTracingOn Then
                ' /TW keeps a wrap trace of the last 1000 lines, while the bare /T call traces to a
                ' file. If both are given, the bare /T branch runs.
                cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)  'wrap tracing
            End If

            '   The following logic will set the global database configuration variables.
            '
            If Len(SQLDBName) > 0 Then
                SchedMgrGlobals.SQLDBName = SQLDBName
                SchedMgrGlobals.SQLDBServer = SQLDBServer
                SchedMgrGlobals.SQLFailServer = SQLFailServer
            Else
                SchedMgrGlobals.JetDBName = JetDBName
            End If
            ProcessCommandLine = True

        Catch ex As Exception
            ' Any exception leaves the result False, so AppInit stops just as it does for an
            ' invalid line.
            MELRADEX_AssertErrAttach(ex)
            cMELRADEX.MELRADEX_DebugNotify(, MsgBoxStyle.Critical)
        Finally
            ' Finally also runs on the Exit Function paths above, which keeps the routine stack
            ' balanced.
            cMELRADEX.MELRADEX_RoutinePop(StackLevel)
        End Try

    End Function
End Class
