Imports System.Runtime.InteropServices
Imports MELRADEXEnumLib
Imports DorleTra
Imports MELRADEXLicenseLib4
Imports System.IO
Imports System.Security.Principal

''' <summary>
''' Starts a command line under the Windows account whose login and password are read from Register1
''' and Register2, and can wait for the new process to finish.
''' </summary>
Public Class LaunchProcess
    Private Const ModuleName As String = "LaunchProcess"

    'Typical STARTF values:
    '   0x00000001 STARTF_USESHOWWINDOW
    '   0x00000101 STARTF_USESHOWWINDOW | STARTF_USESTDHANDLES
    <Flags()> _
    Public Enum STARTF As UInteger
        STARTF_USESHOWWINDOW = &H1
        STARTF_USESIZE = &H2
        STARTF_USEPOSITION = &H4
        STARTF_USECOUNTCHARS = &H8
        STARTF_USEFILLATTRIBUTE = &H10
        STARTF_RUNFULLSCREEN = &H20  ' ignored for non-x86 platforms
        STARTF_FORCEONFEEDBACK = &H40
        STARTF_FORCEOFFFEEDBACK = &H80
        STARTF_USESTDHANDLES = &H100
    End Enum

    '  WindowStyle values:
    '  0 (SW_HIDE)            - Run process hidden.
    '  1 (SW_SHOWNORMAL)      - Run process with normal window
    '  2 (SW_SHOWMINIMIZED)   - Run process minimized.
    '  3 (SW_SHOWMAXIMIZED)   - Run process maximized.

    Public Enum ShowWindow As Short             'SW_ constants
        'Hides the window and activates another window
        SW_HIDE = 0
        'Activates and displays a window.
        'If the window is minimized or maximized, the system restores it to
        'its original size and position. An application should specify this
        'flag when displaying the window for the first time
        SW_SHOWNORMAL = 1
        SW_NORMAL = 1       ' synonym of SW_SHOWNORMAL

        'Activates the window and displays it as a minimized window.
        SW_SHOWMINIMIZED = 2

        'Activates the window and displays it as a maximized window.
        SW_SHOWMAXIMIZED = 3
        SW_MAXIMIZE = 3     ' synonym of SW_SHOWMAXIMIZED

        'Displays a window in its most recent size and position.
        'The window is not activated.
        SW_SHOWNOACTIVATE = 4

        'Activates the window and displays it in its current
        'size and position
        SW_SHOW = 5

        'Minimizes the specified window and activates the next top-level
        'window in the Z order.
        SW_MINIMIZE = 6

        'Displays the window as a minimized window. The window is not
        'activated.
        SW_SHOWMINNOACTIVE = 7

        'Displays the window in its current state. The window is not
        'activated.
        SW_SHOWNA = 8

        'Activates and displays the window. If the window is minimized or
        'maximized, the system restores it to its original size and
        'position. An application should specify this flag when restoring
        'a minimized window.
        SW_RESTORE = 9

        'Sets the show state based on the SW_ flag specified in the
        'STARTUPINFO structure passed to the CreateProcess function by the
        'program that started the application.
        SW_SHOWDEFAULT = 10

        'Windows 2000/XP: Minimizes a window, even if the thread
        'that owns the window is not responding. This flag should only be
        'used when minimizing windows from a different thread.
        SW_FORCEMINIMIZE = 11       'use before calling close
        SW_MAX = 11
    End Enum


    ' The CreationFlags enumeration controls how processes are created.
    <Flags()> _
    Private Enum CreationFlags As Integer
        NONE = 0
        DEBUG_PROCESS = &H1
        DEBUG_ONLY_THIS_PROCESS = &H2
        CREATE_SUSPENDED = &H4
        DETACHED_PROCESS = &H8
        CREATE_NEW_CONSOLE = &H10
        CREATE_NEW_PROCESS_GROUP = &H200
        CREATE_UNICODE_ENVIRONMENT = &H400
        CREATE_SEPARATE_WOW_VDM = &H800
        CREATE_SHARED_WOW_VDM = &H1000
        CREATE_PROTECTED_PROCESS = &H40000
        EXTENDED_STARTUPINFO_PRESENT = &H80000
        CREATE_BREAKAWAY_FROM_JOB = &H1000000
        CREATE_PRESERVE_CODE_AUTHZ_LEVEL = &H2000000
        CREATE_DEFAULT_ERROR_MODE = &H4000000
        CREATE_NO_WINDOW = &H8000000
    End Enum

    <StructLayout(LayoutKind.Sequential, _
        CharSet:=CharSet.Unicode)> _
    Private Structure StartupInfo
        Public cb As Integer
        Public lpReserved As String
        Public lpDesktop As String
        Public lpTitle As String
        Public dwX As Integer
        Public dwY As Integer
        Public dwXSize As Integer
        Public dwYSize As Integer
        Public dwXCountChars As Integer
        Public dwYCountChars As Integer
        Public dwFillAttribute As Integer
        Public dwFlags As STARTF
        Public wShowWindow As ShowWindow
        Public cbReserved2 As Short
        Public lpReserved2 As IntPtr
        Public hStdInput As IntPtr
        Public hStdOutput As IntPtr
        Public hStdError As IntPtr
    End Structure

    Friend Structure ProcessInformation
        Public hProcess As IntPtr
        Public hThread As IntPtr
        Public dwProcessId As Integer
        Public dwThreadId As Integer
    End Structure

    <DllImport("advapi32.dll", EntryPoint:="CreateProcessAsUser", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Auto)>
    Private Shared Function CreateProcessAsUser(ByVal hToken As IntPtr, _
            ByVal lpApplicationName As String, _
            <[In]()> ByVal lpCommandLine As Text.StringBuilder, _
            ByVal lpProcessAttributes As IntPtr, _
            ByVal lpThreadAttributes As IntPtr, _
            ByVal bInheritHandles As Boolean, _
            ByVal creationFlags As CreationFlags, _
            ByVal lpEnvironment As IntPtr, _
            ByVal lpCurrentDirectory As String, _
            ByRef lpStartupInfo As StartupInfo, _
            ByRef lpProcessInformation As ProcessInformation) As Boolean

    End Function

    <DllImport("userenv.dll", SetLastError:=True)> _
    Private Shared Function CreateEnvironmentBlock(ByRef lpEnvironment As IntPtr, _
                                ByVal hToken As IntPtr, _
                                ByVal bInherit As Boolean) As Boolean

    End Function

    <DllImport("userenv.dll", SetLastError:=True)> _
    Private Shared Function DestroyEnvironmentBlock(ByVal lpEnvironment As IntPtr) As Boolean

    End Function

    <DllImport("Kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
    Private Shared Function GetExitCodeProcess( _
        ByVal hProcess As IntPtr, _
        ByRef ExitCode As Integer) As Boolean

    End Function

    ''' <summary>
    ''' The first space-delimited token of CommandLine is the program and the rest are its
    ''' arguments. WaitTimeout is in milliseconds; zero or less returns right after the process
    ''' starts. A missing program file throws FileNotFoundException.
    ''' </summary>
    Friend Sub StartNewProcess(ByVal CommandLine As String, _
                               ByVal Register1 As String, ByVal Register2 As String, _
                               ByVal DelayMS As Integer, ByVal JobDisplayId As String, _
                               ByVal WaitTimeout As Integer)
        Dim savedRoutineNum As Integer
        Dim hUserTokenDup As IntPtr = IntPtr.Zero
        Dim impersonationContext As WindowsImpersonationContext = Nothing
        Dim winid As WindowsIdentity = Nothing
        Dim strArguments As String
        Dim strFilename As String
        Dim lpEnv As IntPtr

        Try
            ' Set before the routine push so every message from this launch is tagged with the
            ' job.
            cMELRADEX.LogTaskId = JobDisplayId
            savedRoutineNum = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".StartNewProcess", MELRADEXLogClass.TracingDetailLevels.lvlCriticalErrorTracing)

            If DelayMS > 0 Then
                cMELRADEX.MELRADEX_Sleep(DelayMS)
            End If

            strArguments = CommandLine
            strFilename = cMELRADEX.MELRADEX_ParseDelimitedString(strArguments, " ")
            ' Only the program path is expanded, so %VAR% references in the arguments reach the
            ' new process unchanged.
            strFilename = System.Environment.ExpandEnvironmentVariables(strFilename)
            If Not File.Exists(strFilename) Then
                Throw New System.IO.FileNotFoundException("Script file was not found. ", strFilename)
            End If

            ' Any program ending in SETUP.EXE gets "/S" in front of its arguments. The check is a
            ' case-insensitive substring search, so "/SILENT" or "/s" already present also
            ' suppresses it. For example, "C:\x\setup.exe -q" becomes "C:\x\setup.exe /S -q".
            If strFilename.ToUpperInvariant.EndsWith("SETUP.EXE") Then
                If Not strArguments.ToUpperInvariant.Contains("/S") Then
                    strArguments = "/S " & strArguments
                End If
            End If

            ' CreateProcessAsUser runs only executables, so a .vbs file is run through
            ' WScript.exe. The quotes keep a script path containing spaces as one argument.
            If UCase(Right(strFilename, 4)) = ".VBS" AndAlso Not UCase(strFilename).Contains("WSCRIPT.EXE") Then
                strFilename = "WScript.exe """ & strFilename & """"
            End If

            ' strFilename may now hold "WScript.exe" plus the quoted script path. With no
            ' arguments the command line ends in a single space.
            CommandLine = strFilename & " " & strArguments

            Dim Login As String = MELRADEXCrypto.Symmetric.TranslateFrom(FileIOService.cFileIOService.ProcessValue(Register1), 1)
            Dim Domain As String = ""
            Dim i As Integer = Login.IndexOf("\")
            If i = 0 Then
                Domain = MachineName.LocalMachine.ComputerName
                Login = Login.Substring(1)
            ElseIf i > 0 Then
                Domain = Login.Substring(0, i)
                Login = Login.Substring(i + 1)
                If Domain = "." Then Domain = MachineName.LocalMachine.ComputerName
            End If
            Dim Password As String = MELRADEXCrypto.Symmetric.TranslateFrom(FileIOService.cFileIOService.ProcessValue(Register2), 2)

            ' Logon leaves this thread impersonating the user. The Finally block undoes that and
            ' closes the token, but only when a token was returned.
            hUserTokenDup = Logon(Login, Domain, Password, winid, impersonationContext)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg("Starting process for: " & CommandLine, True)

            ' The environment is built from the target user's profile, and bInherit is False so
            ' none of this service's variables are passed on. The block is Unicode, which is why
            ' CREATE_UNICODE_ENVIRONMENT is passed below.
            If CreateEnvironmentBlock(lpEnv, hUserTokenDup, False) Then
                Dim si As New StartupInfo
                ' cb must hold the marshaled size of the structure, or the call fails.
                si.cb = Marshal.SizeOf(si)
                si.lpDesktop = Nothing
                si.dwFlags = 0
                Dim IsStarted As Boolean
                Dim pi As ProcessInformation

                'If having trouble, consider CREATE_NEW_CONSOLE instead of DETACHED_PROCESS
                IsStarted = CreateProcessAsUser(hUserTokenDup, Nothing, _
                          New Text.StringBuilder(CommandLine), _
                          System.IntPtr.Zero, System.IntPtr.Zero, False, _
                          CreationFlags.CREATE_UNICODE_ENVIRONMENT, _
                          lpEnv, Nothing, si, pi)

                If IsStarted Then
                    If WaitTimeout > 0 Then
                        ' The deadline is WaitTimeout added to the current timer value. The
                        ' process is polled every 250 ms, so an exit is seen up to about 250 ms
                        ' late.
                        Dim TimeoutMs As Double = cMELRADEX.MELRADEX_TimerValue + WaitTimeout
                        Dim ExitCode As Integer
                        Do
                            GetExitCodeProcess(pi.hProcess, ExitCode)
                            If ExitCode <> 259 Then Exit Do     '259 = STILL_ACTIVE

                            cMELRADEX.MELRADEX_Sleep(250)
                        Loop While cMELRADEX.MELRADEX_TimerValue < TimeoutMs
                        ' Running past the deadline is only logged. The process is not stopped and
                        ' no exception is raised.
                        If cMELRADEX.MELRADEX_TimerValue >= TimeoutMs Then
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("New process failed to finish within the timeout value of {0:n0}ms", WaitTimeout), True)
                        End If
                    End If

                    ' Both handles are closed whether or not the wait happened. Closing them does
                    ' not end the process.
                    WinAPIs.CloseHandle(pi.hThread)
                    WinAPIs.CloseHandle(pi.hProcess)

                Else
                    ' The Win32 error is negated before it is passed as the error code.
                    Throw New MELRADEXException(cMELRADEX, "CreateProcessAsUser failed. ", -Marshal.GetLastWin32Error)
                End If
            Else
                Throw New MELRADEXException(cMELRADEX, "CreateEnvironmentBlock failed. ", -Marshal.GetLastWin32Error)
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            If lpEnv <> IntPtr.Zero Then
                DestroyEnvironmentBlock(lpEnv)
                lpEnv = IntPtr.Zero
            End If
            ' The order matters: impersonation is undone before the identity is disposed and the
            ' token is closed.
            If hUserTokenDup <> IntPtr.Zero Then
                If Not impersonationContext Is Nothing Then
                    impersonationContext.Undo()
                    impersonationContext.Dispose()
                    impersonationContext = Nothing
                End If
                If Not winid Is Nothing Then
                    winid.Dispose()
                    winid = Nothing
                End If
                WinAPIs.CloseHandle(hUserTokenDup)
                hUserTokenDup = IntPtr.Zero
            End If
            cMELRADEX.MELRADEX_RoutinePop(savedRoutineNum)
            ' Paired with the delay at the start. ThreadRelease runs only when a delay was
            ' requested.
            If DelayMS > 0 Then
                cMELRADEX.ThreadRelease()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Tries the logon types in the order Batch, Service, Interactive, Network. It moves to the
    ''' next type only on error 1385 or 1787. Any other error, or either of these on Network,
    ''' throws. On success the thread is impersonating the user, and the caller must undo the
    ''' context, dispose the identity and close the returned token.
    ''' </summary>
    Private Function Logon(ByVal UserName As String, ByVal DomainName As String, ByVal DecryptPass As String, ByRef WinIdToUse As WindowsIdentity, ByRef ImpersonationContext As WindowsImpersonationContext) As IntPtr
        Dim hUserToken As IntPtr = IntPtr.Zero
        Dim LogonType As WinAPIs.LogonType = WinAPIs.LogonType.Batch
        Dim LoggedOn As Boolean = False
        Do
            ' A failed attempt leaves hUserToken at zero, so no handle leaks between retries.
            If Not WinAPIs.LogonUser(UserName, DomainName, DecryptPass, LogonType, WinAPIs.LogonProvider.StandardProvider, hUserToken) Then
                hUserToken = IntPtr.Zero
                Dim Err As Integer = Marshal.GetLastWin32Error
                cMELRADEX.MELRADEX_ErrAttach(0, String.Format("Login of user {0}\{1} failed. ", DomainName, UserName), True, False, Err)
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Attempted LogonType={0}", LogonType), True)

                If Err = 1385 OrElse Err = 1787 Then    'ERROR_LOGON_TYPE_NOT_GRANTED, ERROR_NO_TRUST_SAM_ACCOUNT
                    If LogonType = WinAPIs.LogonType.Network Then
                        'the user or group is just not granted this logon right
                        Throw New MELRADEXException(cMELRADEX, cMELRADEX.MELRADEXErr_LastException, 0, "", MELRADEXCommon.EventSeverity.sevCritical, MELRADEXCommon.EventCategory.catLogon, "")
                    ElseIf LogonType = WinAPIs.LogonType.Batch Then
                        LogonType = WinAPIs.LogonType.Service
                    ElseIf LogonType = WinAPIs.LogonType.Service Then
                        LogonType = WinAPIs.LogonType.Interactive
                    Else
                        LogonType = WinAPIs.LogonType.Network
                    End If
                Else
                    Throw New MELRADEXException(cMELRADEX, cMELRADEX.MELRADEXErr_LastException, 0, "", MELRADEXCommon.EventSeverity.sevCritical, MELRADEXCommon.EventCategory.catLogon, "")
                End If
            Else
                LoggedOn = True
                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Logon success for {0}\{1} using type {2}.", DomainName, UserName, LogonType), True)
            End If
        Loop While Not LoggedOn

        ' WindowsIdentity keeps its own duplicate of the token, so the returned handle still has
        ' to be closed separately.
        WinIdToUse = New WindowsIdentity(hUserToken)
        ImpersonationContext = WinIdToUse.Impersonate
        If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Now running UserDomainName={0}, UserName={1}, UserInteractive={2}, Is64BitProcess={3}", System.Environment.UserDomainName, System.Environment.UserName, System.Environment.UserInteractive, System.Environment.Is64BitProcess), True)
        Return hUserToken
    End Function
End Class
