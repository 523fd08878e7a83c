' Migrates and compares Windows network shares and local accounts between a source and a
' destination server, using the NetAPI share, user and local-group calls and the AccountManagement
' principal classes. CompareShare and MigrateShare are the entry points for shares. Each one maps
' a path to the shares that expose it through the per-server ShareSet cache, reads every such
' share at level 502 and passes its security descriptor through TranslateSecurity. CompareShare
' then checks the result against the destination share, while MigrateShare adds the destination
' share or updates it. MigrateShare marks each share it finishes with the destination server id,
' and both methods skip shares already marked. One Shared PrincipalContext in g_ServerContext
' serves the account helpers and is swapped whenever a different server is requested, and nearly
' every routine brackets its work with MELRADEX_RoutinePush and MELRADEX_RoutinePop.
Option Explicit On

Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Security.AccessControl
Imports System.Text
Imports System.DirectoryServices.AccountManagement
Imports MELRADEXEnumLib
Imports System.Threading

Imports Microsoft.Win32
Imports MELRADEXEnumLib.WinAPIs
Imports MELRADEXEnumLib.MFTEnums
Imports DorleTra

Friend Class MigratePro
    Implements IDisposable

    '********* Migrate Pro constants and classes *************
    Private Const ModuleName As String = "MigratePro"
    ''' <summary>
    ''' Written as a hex literal with no type suffix, &amp;HFFFFFFFF is the Integer -1, whose bits
    ''' read as an unsigned DWORD are all set. The NetAPI enumeration calls below pass it as the
    ''' preferred maximum length, so the API allocates one buffer large enough for every entry, and
    ''' the caller frees that buffer with NetApiBufferFree.
    ''' </summary>
    Private Const MAX_PREFERRED_LENGTH As Integer = &HFFFFFFFF

    ''' <summary>
    ''' Win32 and NetAPI status codes are compared against return values and turned into names by
    ''' NetAPIErrorToString. Only some of them appear in its Select Case; any other code falls to
    ''' the Case Else lookup.
    ''' </summary>
    Public Const ERROR_SUCCESS As Long = 0
    Public Const NERR_Success As Long = 0
    Public Const ERROR_ACCESS_DENIED As Long = 5
    Public Const ERROR_NOT_ENOUGH_MEMORY As Long = 8
    Public Const ERROR_NETWORK_ACCESS_DENIED As Long = 65
    Public Const ERROR_INVALID_PARAMETER As Long = 87
    Public Const ERROR_BAD_NETPATH As Long = 53
    Public Const ERROR_INVALID_NAME As Long = 123
    Public Const ERROR_INVALID_LEVEL As Long = 124
    Public Const ERROR_MORE_DATA As Long = 234
    ''' <summary>
    ''' NetAPI-specific codes sit above NERR_BASE, so each is the base plus an offset. For example,
    ''' NERR_UserNotFound is 2100 + 121 = 2221.
    ''' </summary>
    Private Const NERR_BASE As Long = 2100
    Private Const NERR_NetNotStarted As Long = 2102
    Private Const NERR_RemoteOnly As Long = 2106
    Private Const NERR_ServerNotStarted As Long = 2114
    Private Const NERR_DuplicateShare As Long = 2118
    Private Const NERR_BufTooSmall As Long = 2123
    Private Const NERR_RemoteErr As Long = 2127
    Private Const NERR_WkstaNotStarted As Long = 2138
    Private Const NERR_BadTransactConfig As Long = 2141
    Private Const NERR_UserNotFound As Long = 2221
    Private Const NERR_UserExists As Long = 2224
    Private Const NERR_PasswordTooShort As Long = 2245
    Private Const NERR_DeviceNotShared As Long = 2311
    Private Const NERR_NetNameNotFound As Long = 2310
    Private Const NERR_InvalidComputer As Long = 2351
    ''' <summary>
    ''' These are parm_err indexes. When NetShareAdd or NetShareSetInfo rejects a structure with
    ''' ERROR_INVALID_PARAMETER, it reports the bad field by one of these numbers, and
    ''' AddShareParmNumToString turns that number back into the constant's name for the log.
    ''' </summary>
    Private Const SHARE_NETNAME_PARMNUM As Long = 1
    Private Const SHARE_TYPE_PARMNUM As Long = 3
    Private Const SHARE_REMARK_PARMNUM As Long = 4
    Private Const SHARE_PERMISSIONS_PARMNUM As Long = 5
    Private Const SHARE_MAX_USES_PARMNUM As Long = 6
    Private Const SHARE_CURRENT_USES_PARMNUM As Long = 7
    Private Const SHARE_PATH_PARMNUM As Long = 8
    Private Const SHARE_PASSWD_PARMNUM As Long = 9
    Private Const SHARE_FILE_SD_PARMNUM As Long = 501
    ''' <summary>
    ''' Local-group parm_err indexes, decoded by AddLocalGroupParmNumToString the same way as the
    ''' share indexes above.
    ''' </summary>
    Private Const LOCALGROUP_NAME_PARMNUM As Long = 1
    Private Const LOCALGROUP_COMMENT_PARMNUM As Long = 2
    Private Const USER_NAME_PARMNUM As Long = 1
    Private Const USER_PASSWORD_PARMNUM As Long = 3
    Private Const USER_PASSWORD_AGE_PARMNUM As Long = 4
    Private Const USER_PRIV_PARMNUM As Long = 5
    Private Const USER_HOME_DIR_PARMNUM As Long = 6
    Private Const USER_COMMENT_PARMNUM As Long = 7
    Private Const USER_FLAGS_PARMNUM As Long = 8
    Private Const USER_SCRIPT_PATH_PARMNUM As Long = 9
    Private Const USER_AUTH_FLAGS_PARMNUM As Long = 10
    Private Const USER_FULL_NAME_PARMNUM As Long = 11
    Private Const USER_USR_COMMENT_PARMNUM As Long = 12
    Private Const USER_PARMS_PARMNUM As Long = 13
    Private Const USER_WORKSTATIONS_PARMNUM As Long = 14
    Private Const USER_LAST_LOGON_PARMNUM As Long = 15
    Private Const USER_LAST_LOGOFF_PARMNUM As Long = 16
    Private Const USER_ACCT_EXPIRES_PARMNUM As Long = 17
    Private Const USER_MAX_STORAGE_PARMNUM As Long = 18
    Private Const USER_UNITS_PER_WEEK_PARMNUM As Long = 19
    Private Const USER_LOGON_HOURS_PARMNUM As Long = 20
    Private Const USER_PAD_PW_COUNT_PARMNUM As Long = 21
    Private Const USER_NUM_LOGONS_PARMNUM As Long = 22
    Private Const USER_LOGON_SERVER_PARMNUM As Long = 23
    Private Const USER_COUNTRY_CODE_PARMNUM As Long = 24
    Private Const USER_CODE_PAGE_PARMNUM As Long = 25
    Private Const USER_PRIMARY_GROUP_PARMNUM As Long = 51
    Private Const USER_PROFILE As Long = 52
    Private Const USER_PROFILE_PARMNUM As Long = 52
    Private Const USER_HOME_DIR_DRIVE_PARMNUM As Long = 53
    Private Const STYPE_DISKTREE As Long = 0
    Private Const STYPE_PRINTQ As Long = 1
    Private Const STYPE_DEVICE As Long = 2
    Private Const STYPE_IPC As Long = 3
    Private Const STYPE_TEMPORARY As Long = 1073741824
    Private Const STYPE_SPECIAL As Long = -2147483648L
    ''' <summary>
    ''' SID_NAME_USE values. SidTypeInvalid seeds peUse in CheckUserLocalGroups before
    ''' LookupAccountName overwrites it with the real account type.
    ''' </summary>
    Private Const SidTypeUser As Long = 1
    Private Const SidTypeGroup As Long = 2
    Private Const SidTypeDomain As Long = 3
    Private Const SidTypeAlias As Long = 4
    Private Const SidTypeWellKnownGroup As Long = 5
    Private Const SidTypeDeletedAccount As Long = 6
    Private Const SidTypeInvalid As Long = 7
    Private Const SidTypeUnknown As Long = 8
    Private Const SidTypeComputer As Long = 9
    Private Const USER_PRIV_MASK As Long = 3
    Private Const USER_PRIV_GUEST As Long = 0
    Private Const USER_PRIV_USER As Long = 1
    Private Const USER_PRIV_ADMIN As Long = 2
    Private Const UF_SCRIPT As Long = 1
    Private Const UF_ACCOUNTDISABLE As Long = 2
    Private Const UF_HOMEDIR_REQUIRED As Long = 8
    Private Const UF_LOCKOUT As Long = 16
    Private Const UF_PASSWD_NOTREQD As Long = 32
    Private Const UF_PASSWD_CANT_CHANGE As Long = 64
    Private Const UF_ENCRYPTED_TEXT_PASSWORD_ALLOWED As Long = 128
    Private Const UF_TEMP_DUPLICATE_ACCOUNT As Long = 256
    Private Const UF_NORMAL_ACCOUNT As Long = 512
    Private Const UF_INTERDOMAIN_TRUST_ACCOUNT As Long = 2048
    Private Const UF_WORKSTATION_TRUST_ACCOUNT As Long = 4096
    Private Const UF_SERVER_TRUST_ACCOUNT As Long = 8192
    Private Const UF_DONT_EXPIRE_PASSWD As Long = 65536
    Private Const UF_MNS_LOGON_ACCOUNT As Long = 131072
    Private Const UF_SMARTCARD_REQUIRED As Long = 262144
    Private Const UF_TRUSTED_FOR_DELEGATION As Long = 524288
    Private Const UF_NOT_DELEGATED As Long = 1048576
    Private Const UF_USE_DES_KEY_ONLY As Long = 2097152
    Private Const UF_DONT_REQUIRE_PREAUTH As Long = 4194304
    Private Const UF_PASSWORD_EXPIRED As Long = 8388608
    Private Const UF_TRUSTED_TO_AUTHENTICATE_FOR_DELEGATION As Long = 16777216
    Private Const UF_NO_AUTH_DATA_REQUIRED As Long = 33554432
    Private Const AF_OP_PRINT As Long = 1
    Private Const AF_OP_COMM As Long = 2
    Private Const AF_OP_SERVER As Long = 4
    Private Const AF_OP_ACCOUNTS As Long = 8

    ''' <summary>
    ''' Bit flags that are combined with Or and tested with And. CompareShare tests
    ''' SIDTransFlag_CompareFails in the Flags value passed ByRef to TranslateSecurity. That test
    ''' decides whether a failed translation just means the descriptors differ, giving False, or is
    ''' an error that throws.
    ''' </summary>
    <Flags()> Enum MELRADEXAgentSIDTransform_Flags
        SIDTransFlag_TransLocalUsers = &H1
        SIDTransFlag_TransLocalGroups = &H2
        SIDTransFlag_KeepBUILTINGroups = &H8
        SIDTransFlag_KeepDomainUsers = &H10
        SIDTransFlag_KeepDomainGroups = &H20
        SIDTransFlag_NeedAccounts = &H40
        SIDTransFlag_CompareOnly = &H80
        SIDTransFlag_CompareFails = &H100
    End Enum


    ''' <summary>
    ''' Fields are laid out in order with Unicode strings so the structure can be copied to or from
    ''' an unmanaged buffer. The nine fixed fields take 32 bytes: two Int16, then seven Int32-sized
    ''' values, since the Flags enum is Integer-based. ServerName follows inline as 32 UTF-16
    ''' characters, or 64 bytes, for 96 bytes in all. ByValTStr keeps a terminating null inside that
    ''' space, so at most 31 characters of a server name survive marshaling.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Structure MELRADEX_ENUM_USER_SIDS
        Dim StructVersion As Int16
        Dim Reserved1 As Int16
        Dim ErrorCode As Int32
        Dim BufSize As Int32
        Dim SendSize As Int32
        Dim Flags As MELRADEX_ENUM_USER_SIDS_Flags
        Dim NumEntries As Int32
        Dim Reserved2 As Int32
        Dim NextIndex As Int32
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Dim ServerName As String
    End Structure
    ''' <summary>
    ''' Each member is a distinct power of two, so any combination can be held in
    ''' MELRADEX_ENUM_USER_SIDS.Flags at once and tested with And.
    ''' </summary>
    <Flags()> Enum MELRADEX_ENUM_USER_SIDS_Flags
        EnumUsersFlag_LocalsOnly = &H1
        EnumUsersFlag_StartNewList = &H2
        EnumUsersFlag_ListComplete = &H4
        EnumUsersFlag_UsersComplete = &H8
        EnumUsersFlag_GroupsComplete = &H10
        EnumUsersFlag_DomainController = &H20
    End Enum

    ''' <summary>
    ''' A fixed header of seven 32-bit values with no inline strings or SID bytes. The length fields
    ''' carry sizes only; the structure itself holds no SID or name data.
    ''' </summary>
    <StructLayoutAttribute(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Structure MELRADEX_SIDName
        Dim StructSize As Int32
        Dim SIDType As SID_NAME_USE
        Dim Flags As MELRADEX_SIDName_Flags
        Dim SIDLength As Int32
        Dim NameLength As Int32
        Dim DestSIDLength As Int32
        Dim DestNameLength As Int32
    End Structure

    <Flags()>
    Enum MELRADEX_SIDName_Flags
        SIDNameFlag_NeedCreate = &H1
        SIDNameFlag_NewSID = &H2
        SIDNameFlag_NamePresent = &H4
        SIDNameFlag_DropName = &H8
        SIDNameFlag_Domain = &H10
        SIDNameFlag_Local = &H20
        SIDNameFlag_Builtin = &H40
        SIDNameFlag_MPROBuilt = &H80
        SIDNameFlag_CheckGroupMembers = &H100
        SIDNameFlag_GroupProcessed = &H200
    End Enum
    '--- End Migrate Pro -----
    Private Shared g_ServerContext As PrincipalContext = Nothing

    ''' <summary>
    ''' Only records the constructor in the routine trace. The class keeps no instance fields, and
    ''' all share and account work is in Shared methods. The pop sits after the Catch, so it runs
    ''' even when the push throws.
    ''' </summary>
    Public Sub New()
        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.New", -2)

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
        End Try
        cMELRADEX.MELRADEX_RoutinePop(RoutineId)

        Exit Sub

    End Sub

    ''' <summary>
    ''' Disposes the single PrincipalContext cached in g_ServerContext. Because the field is Shared,
    ''' this affects every caller of GetServerContext, not just this instance, and the next
    ''' GetServerContext call finds Nothing and opens a fresh context. Errors are logged by
    ''' MELRADEX_AssertErrAttach and not rethrown.
    ''' </summary>
    Public Sub Destructor()
        Dim RoutineId As Integer
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.Destructor", -2)
            g_ServerContext.Dispose()
            g_ServerContext = Nothing
            GC.SuppressFinalize(Me)

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
        End Try
        cMELRADEX.MELRADEX_RoutinePop(RoutineId)

    End Sub

    ' Implement IDisposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Routes through Dispose(False), whose False branch runs Destructor. Here False means the
        ' call comes from code rather than from finalization.
        Dispose(False)
        ' Take this object off the finalization queue.
        GC.SuppressFinalize(Me)
    End Sub

    ' Classes that derive from this class may override this method.
    Protected Overridable Sub Dispose(FromFinalize As Boolean)
        ' True is the finalization path. It only writes a log line, checking
        ' IsMELRADEXCommonInitialized before using the log, and leaves the shared context
        ' untouched.
        If FromFinalize Then
            If IsMELRADEXCommonInitialized AndAlso cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg("MigratePro.Finalize called", True, True)
            End If
        Else
            Destructor()
        End If
    End Sub


    ''' <summary>
    ''' Creates a share on ServerName from a filled SHARE_INFO_502 and returns True only when
    ''' NetShareAdd returns 0. An empty or Nothing ServerName leaves UNCServerName as Nothing, which
    ''' the NetAPI treats as the local computer; any other name gets the \\ prefix. A NetAPI failure
    ''' is logged and returns False, while an exception is logged and rethrown after the Finally
    ''' pops the routine.
    ''' </summary>
    Private Shared Function AddShare(ServerName As String, ByRef SH502 As WinAPIs.SHARE_INFO_502) As Boolean
        Dim RoutineId As Integer
        Dim Result As Boolean
        Dim UNCServerName As String = Nothing
        Dim Retval As Integer = 0
        Dim ParmNum As Int32 = 0
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.AddShare", -2)
            Result = False   ' assume failure
            If ((ServerName IsNot Nothing) AndAlso (ServerName.Length > 0)) Then
                UNCServerName = "\\" & ServerName
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Adding share to server {0}", UNCServerName) & vbCrLf & SH502.ToString(), True, True)
            End If

            ' NetShareAdd needs the shared directory to exist, so a missing shi502_path is created
            ' first. Directory.CreateDirectory also creates any missing parent folders.
            If Directory.Exists(SH502.shi502_path) = False Then
                Directory.CreateDirectory(SH502.shi502_path)
            End If

            ' Level 502 passes the share's full description, including its security descriptor, in
            ' one call. The API fills ParmNum only when it rejects a field.
            Retval = NetShareAdd(UNCServerName, 502, SH502, ParmNum)
            If Retval <> 0 Then
                Dim ErrText As String = "NetShareAdd failure, error=" & NetAPIErrorToString(Retval) & " (" & Retval.ToString & ")"
                ' Only ERROR_INVALID_PARAMETER (87) comes with a meaningful ParmNum. For example,
                ' a bad path gives 8, which is logged as "SHARE_PATH_PARMNUM (8)".
                If Retval = ERROR_INVALID_PARAMETER Then
                    ErrText = ErrText & ", parameter index=" & AddShareParmNumToString(ParmNum) & " (" & ParmNum.ToString & ")"
                End If
                cMELRADEX.MELRADEX_LogEvent(ErrText, EventLogEntryType.Error, 0)
                Call cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.Imports, String.Format(ErrText), #1/1/1900#, "",, "",, 0, 0, g_CurRelationId, , , , , 0, ServerName, AlertFilter_FilterTypes.Server)
            Else
                Call cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Message, MELRADEXCommon.EventCategory.File, String.Format(MELRADEX_Msg(4335), SH502.shi502_netname, ServerName), #1/1/1900#)
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Network share " & SH502.shi502_netname & " added to " & ServerName, True, True)
                End If
                Result = True
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Removes every share on ServerItem's server whose local path equals the directory that
    ''' LocalPathName resolves to. A UNC path is first mapped through the named share to a local
    ''' path, while a local path is used as given. Each deletion is attempted even after an earlier
    ''' one fails, and Result turns False on any NetShareDel failure or exception.
    ''' </summary>
    Friend Shared Function DeleteShares(ServerItem As QuaroTo.MELRADEXServerItem, SourceAgent As MELRADEXComServiceSetLib.ComServiceItem, LocalPathName As String) As Boolean
        Dim RoutineId As Integer
        Dim Result As Boolean
        Dim UNCServerName As String = Nothing
        Dim Retval As Integer = 0
        Dim ParmNum As Int32 = 0

        Result = True
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.DeleteShare", -2)
            If ((ServerItem.ServerName IsNot Nothing) AndAlso (ServerItem.ServerName.Length > 0)) Then
                UNCServerName = "\\" & ServerItem.ServerName
            End If

            Dim PathParts As MELRADEXCommon.MELRADEXPathParts = Nothing
            ' ParsePath expands %VAR% references, fills PathParts, and supplies the local computer
            ' name when the path names no server. Its Boolean result is not checked here.
            Call ParsePath(LocalPathName, PathParts)
            ' The ShareSet is built lazily and cached on the server item. MigrateShare resets it
            ' to Nothing after adding a share, so the next lookup here reloads it.
            Dim ServerShareSet As ShareSet = ServerItem.ShareSet
            If ServerShareSet Is Nothing Then
                ServerShareSet = New ShareSet(ServerItem.ServerName)
                ServerItem.ShareSet = ServerShareSet
            End If

            'Locate the Local Share 
            Dim SourceShare As ShareItem = Nothing
            Dim Path As String
            ' For a UNC path, the share part is looked up by name with any leading backslashes
            ' trimmed, and that share's local path becomes the base of the resolved path. A share
            ' name the set does not know is logged as critical and nothing is deleted.
            If PathParts.IsUNC = True Then
                SourceShare = ServerShareSet(PathParts.ShareName.TrimStart("\".ToCharArray))
                If SourceShare Is Nothing Then
                    Dim ErrText As String = String.Format(MELRADEX_Msg(4336), LocalPathName)
                    Call cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Critical, MELRADEXCommon.EventCategory.File, ErrText, #1/1/1900#, "",, DorleTra.MachineName.LocalMachine.ComputerName,, 0, 0, g_CurRelationId, , , , , 0, LocalPathName, AlertFilter_FilterTypes.Path)
                    Exit Try
                Else
                    Path = SourceShare.Path
                    ' With no file part, only the directory is appended; otherwise the file name
                    ' is appended too. For example, share path "D:\Shares" with directory "\Proj\"
                    ' gives "D:\Shares\Proj\", which is trimmed below to "D:\Shares\Proj".
                    If String.IsNullOrEmpty(PathParts.RawFile) = True Then
                        Path = Path & PathParts.Directory
                    Else
                        Dim Drive As String = PathParts.Path.Substring(PathParts.Drive.Length)
                        Path = Path & PathParts.Directory & PathParts.File
                    End If
                End If
            Else
                Path = LocalPathName.TrimEnd("\".ToCharArray)
            End If
            ' Joining a drive-root share path such as "D:\" to a directory starting with "\"
            ' yields "D:\\Proj". The Replace folds that to "D:\Proj", and TrimEnd removes trailing
            ' backslashes before the lookup. A bare "D:\" becomes "D:".
            Path = Path.Replace(":\\", ":\").TrimEnd("\".ToCharArray)

            ' Several shares can expose the same directory, so all of them are returned and each
            ' one is deleted.
            Dim SharesToDelete As List(Of ShareItem) = ServerShareSet.GetSharesByPath(Path)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Number of shares to delete: {0}", SharesToDelete.Count), True, True)
            End If
            For Each SourceShare In SharesToDelete
                ' NetShareDel takes the share's net name, not its path. Its last argument is the
                ' API's reserved value, passed here as 0.
                Retval = NetShareDel(UNCServerName, SourceShare.Netname, ParmNum)
                If Retval <> 0 Then
                    Dim ErrText As String = "********** NetShareDel failure, error=" & NetAPIErrorToString(Retval) & " (" & Retval.ToString & ")"
                    cMELRADEX.MELRADEX_LogEvent(ErrText, EventLogEntryType.Error, 0)
                    Call cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.Delete,
                                              String.Format(MELRADEX_Msg(4337) & MELRADEX_Msg(4338), SourceShare.Netname, UNCServerName),
                                              #1/1/1900#, "",, "",, 0, 0, g_CurRelationId, , , , , 0, SourceShare.Netname, AlertFilter_FilterTypes.Server)
                    Result = False
                Else
                    Call cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Message, MELRADEXCommon.EventCategory.File, String.Format(MELRADEX_Msg(4339), SourceShare.Netname, UNCServerName), #1/1/1900#)
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Network share {0} has been deleted from {1}", SourceShare.Netname, UNCServerName), True, True)
                    End If
                End If
            Next

        Catch ex As Exception
            Result = False
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Reads one share at the given level into an API-allocated buffer returned in BufPtr, and
    ''' returns True on success. The caller owns that buffer and must release it with
    ''' NetApiBufferFree, as CompareShare and MigrateShare do. An empty ServerName queries the local
    ''' computer, and a failure is logged with the server and share name.
    ''' </summary>
    Private Shared Function GetShareInfo(ServerName As String, Sharename As String, level As Integer, ByRef BufPtr As IntPtr) As Boolean
        Dim RoutineId As Integer
        Dim Result As Boolean = False
        Dim Retval As Integer
        Dim UNCName As String = Nothing
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.GetShareInfo", -2)

            If String.IsNullOrEmpty(ServerName) = False Then
                UNCName = "\\" & ServerName
            End If
            Retval = NetShareGetInfo(UNCName, Sharename, level, BufPtr)
            If Retval <> 0 Then
                Dim ErrText As String = String.Format("NetShareGetInfo failure, Server={0}, ShareName={1}, error={2} ({3})",
                    UNCName, Sharename, NetAPIErrorToString(Retval), Retval.ToString)
                Call cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.File, String.Format(ErrText), #1/1/1900#, "",, "",, 0, 0, g_CurRelationId, , , , , 0, "", AlertFilter_FilterTypes.Server)
            Else
                Result = True
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Writes a share's settings at the given level from a buffer the caller keeps and frees.
    ''' MigrateShare uses level 1501, whose structure carries the security descriptor, so only the
    ''' share's permissions change. ParmNum is decoded the same way as in AddShare when the call
    ''' returns ERROR_INVALID_PARAMETER.
    ''' </summary>
    Private Shared Function SetShareInfo(ServerName As String, Sharename As String, level As Integer, BufPtr As IntPtr) As Boolean
        Dim RoutineId As Integer
        Dim Result As Boolean = False
        Dim Retval As Integer
        Dim UNCName As String = Nothing
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.SetShareInfo", -2)

            If String.IsNullOrEmpty(ServerName) = False Then
                UNCName = "\\" & ServerName
            End If
            Dim ParmNum As Int32
            Retval = NetShareSetInfo(UNCName, Sharename, level, BufPtr, ParmNum)
            If Retval <> 0 Then
                Dim ErrText As String = String.Format("NetShareSetInfo failure, Server={0}, ShareName={1}, error={2} ({3})",
                    UNCName, Sharename, NetAPIErrorToString(Retval), Retval.ToString)
                If Retval = ERROR_INVALID_PARAMETER Then
                    ErrText = String.Format(ErrText & ", parameter index={0} ({1})", AddShareParmNumToString(ParmNum), ParmNum.ToString)
                End If
                cMELRADEX.MELRADEX_LogEvent(ErrText, EventLogEntryType.Error, 0)
                Call cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.File, String.Format(ErrText), #1/1/1900#, "",, "",, 0, 0, g_CurRelationId, , , , , 0, "", AlertFilter_FilterTypes.Server)
            Else
                Result = True
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Asks the server's cached ShareSet whether Path is shared. On first use it builds the set and
    ''' caches it on the server item, the same lazy pattern the other share methods follow.
    ''' </summary>
    Private Shared Function IsPathAShare(Server As QuaroTo.MELRADEXServerItem, Path As String) As Boolean
        Dim ServerShareSet As ShareSet = Server.ShareSet
        If ServerShareSet Is Nothing Then
            ServerShareSet = New ShareSet(Server.ServerName)
            Server.ShareSet = ServerShareSet
        End If

        Return ServerShareSet.IsPathAShare(Path)

    End Function

    ''' <summary>
    ''' Decides whether the destination already holds equivalent shares for SourcePath. True means
    ''' that every share exposing the source path was either already handled for this destination
    ''' server, or has a destination share whose security equals the source share's after
    ''' TranslateSecurity. A path that no share exposes also counts as True. A missing destination
    ''' share, a failed info read or unequal descriptors end the loop with False.
    ''' </summary>
    Friend Shared Function CompareShare(SourceServer As QuaroTo.MELRADEXServerItem, SourceAgent As MELRADEXComServiceSetLib.ComServiceItem,
                                        DestServer As QuaroTo.MELRADEXServerItem, DestAgent As MELRADEXComServiceSetLib.ComServiceItem,
                                        SourcePath As String, DestPath As String, CurRule As RuleItem) As Boolean
        Dim RoutineId As Integer
        Dim Result As Boolean
        Dim SharesToCheck As List(Of ShareItem)
        Dim SourceShare As ShareItem = Nothing
        Dim DestShare As ShareItem = Nothing
        Dim ShareName As String
        Dim BufPtr As IntPtr = IntPtr.Zero
        Dim ShareInfo As MELRADEXEnumLib.WinAPIs.SHARE_INFO_502
        Dim DestBufPtr As IntPtr = IntPtr.Zero
        Dim DestShareInfo As MELRADEXEnumLib.WinAPIs.SHARE_INFO_502
        Dim TransBufPtr As IntPtr = IntPtr.Zero
        Result = False
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.CompareShare", -2)
            Dim Flags As MELRADEXEnumLib.MELRADEXEnums.SIDTransform_Flags
            Dim Path As String
            Dim Share As ShareItem

            'Split up the source path, if UNC then see if the path is a share.  Otherwise,
            ' see if the source path is contained in a share.
            Dim SourcePathParts As New MELRADEXCommon.MELRADEXPathParts()
            Call ParsePath(SourcePath, SourcePathParts)
            Dim ServerShareSet As ShareSet = SourceServer.ShareSet
            If ServerShareSet Is Nothing Then
                ServerShareSet = New ShareSet(SourceServer.ServerName)
                SourceServer.ShareSet = ServerShareSet
            End If
            Dim DestServerShareSet As ShareSet
            ' A UNC source path names a share. That share's local path replaces the UNC prefix
            ' before the lookup of shares by path.
            If SourcePathParts.IsUNC = True Then
                Share = ServerShareSet(SourcePathParts.ShareName.TrimStart("\".ToCharArray))
                If Share Is Nothing Then
                    Dim ErrText As String = String.Format(MELRADEX_Msg(4336), SourcePath)
                    cMELRADEX.MELRADEX_LogEvent(ErrText, EventLogEntryType.Error, 0)
                    Call cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.File, String.Format(ErrText), #1/1/1900#, "",, "",, 0, 0, g_CurRelationId, , , , , 0, "", AlertFilter_FilterTypes.Server)
                    Exit Try
                Else
                    Path = Share.Path
                    ' A path that is exactly the share root (no file, directory "\") uses the
                    ' share's path unchanged. Otherwise, the part of the parsed path after its
                    ' drive portion is appended to the share's path, and trailing backslashes are
                    ' cut.
                    If String.IsNullOrEmpty(SourcePathParts.RawFile) = True AndAlso SourcePathParts.Directory = "\" Then
                        SourceShare = Share
                    Else
                        Dim Drive As String = SourcePathParts.Path.Substring(SourcePathParts.Drive.Length)
                        Path = Path & Drive
                        Path = Path.TrimEnd("\".ToCharArray)
                    End If
                End If
            Else
                Path = SourcePath.TrimEnd("\".ToCharArray)
            End If

            ' GetSharesByPath returns every share on the source server that points at Path. This
            ' can include shares other than the one named in a UNC path.
            SharesToCheck = ServerShareSet.GetSharesByPath(Path)
            ' An empty or missing list returns True directly from inside the Try. The Finally
            ' still runs and pops the routine trace, and no NetAPI buffer has been allocated yet.
            If (SharesToCheck Is Nothing) OrElse (SharesToCheck.Count = 0) Then
                'If we have no shares that point to the path why bother migrating
                ' the security.
                Return True
            End If
            ' Now see if we have a share on the destination that has security that matches the
            ' security on the source share.
            DestServerShareSet = DestServer.ShareSet
            If DestServerShareSet Is Nothing Then
                DestServerShareSet = New ShareSet(DestServer.ServerName)
                DestServer.ShareSet = DestServerShareSet
            End If

            ' Result holds the outcome of the last share checked, and each failing share exits at
            ' once with False. Reaching the end of the loop therefore means every share either
            ' passed or was skipped.
            For Each SourceShare In SharesToCheck
                ' A share already migrated to this destination server id counts as matching
                ' without another comparison.
                If SourceShare.WasDestServerProcessed(DestServer.ServerId) = True Then
                    Result = True
                    Continue For
                End If

                ' We need to get the share on the destination with the same ShareNetname as is
                ' used on the source; unless migrated files are retained, in which case
                ' we get the migrated share name that would have been created.
                ShareName = SourceShare.Netname
                DestShare = DestServerShareSet(ShareName)
                ' When the same-named destination share has MProCreated False and the rule retains
                ' migrated files, the name built from CurRule.MigratedSharePrefix, the source name
                ' and CurRule.MigratedShareSuffix is looked up instead. For example, prefix "Old_"
                ' and an empty suffix turn "Data" into "Old_Data".
                If DestShare IsNot Nothing AndAlso DestShare.MProCreated = False AndAlso (CurRule.Flags2 And PTransferRuleFlags.ShareRuleFlag_RetainMigratedFiles) <> 0 Then
                    ShareName = CurRule.MigratedSharePrefix & SourceShare.Netname & CurRule.MigratedShareSuffix
                    DestShare = DestServerShareSet(ShareName)
                End If
                If DestShare Is Nothing Then
                    'A corresponding destination share for the source share was not found, so
                    ' shares do not compare as equal.
                    Result = False
                    Exit Try
                End If
                ' Get the share info from the source server
                If GetShareInfo(SourceServer.ServerName, SourceShare.Netname, 502, BufPtr) = False Then
                    Result = False
                    Exit Try
                End If
                ' PtrToStructure copies the level-502 fields into a managed struct, but
                ' shi502_security_descriptor is still a pointer into BufPtr's unmanaged buffer.
                ' That buffer must therefore stay allocated until the descriptor bytes are copied
                ' out below.
                ShareInfo = CType(Marshal.PtrToStructure(BufPtr, GetType(MELRADEXEnumLib.WinAPIs.SHARE_INFO_502)), MELRADEXEnumLib.WinAPIs.SHARE_INFO_502)
                ' Get the share info from the destination server
                If GetShareInfo(DestServer.ServerName, DestShare.Netname, 502, DestBufPtr) = False Then
                    Result = False
                    Exit Try
                End If
                DestShareInfo = CType(Marshal.PtrToStructure(DestBufPtr, GetType(MELRADEXEnumLib.WinAPIs.SHARE_INFO_502)), MELRADEXEnumLib.WinAPIs.SHARE_INFO_502)

                ' If both sides lack a descriptor, the shares count as equal. If only one side
                ' lacks it, they count as different and the comparison ends.
                If (ShareInfo.shi502_security_descriptor = IntPtr.Zero) AndAlso (DestShareInfo.shi502_security_descriptor = IntPtr.Zero) Then
                    ' The shares both have no security information so we consider them equal.
                    Result = True
                Else
                    If (ShareInfo.shi502_security_descriptor <> IntPtr.Zero) AndAlso (DestShareInfo.shi502_security_descriptor = IntPtr.Zero) Then
                        Result = False
                        Exit Try
                    End If
                    If (ShareInfo.shi502_security_descriptor = IntPtr.Zero) AndAlso (DestShareInfo.shi502_security_descriptor <> IntPtr.Zero) Then
                        Result = False
                        Exit Try
                    End If

                    ' Translate the security descriptor from the source server so we can compare it to the destination server.
                    Dim ModifiedSD As CommonSecurityDescriptor = Nothing
                    ' VB array bounds are upper indexes, so subtracting 1 gives exactly the
                    ' descriptor's length: a 120-byte descriptor yields indexes 0 to 119.
                    ' GetSDLength returns 0 for a descriptor it finds invalid, which gives an
                    ' empty array.
                    Dim SourceSDBytes(GetSDLength(ShareInfo.shi502_security_descriptor) - 1) As Byte
                    Marshal.Copy(ShareInfo.shi502_security_descriptor, SourceSDBytes, 0, SourceSDBytes.Length)
                    Dim DestSDBytes(GetSDLength(DestShareInfo.shi502_security_descriptor) - 1) As Byte
                    Marshal.Copy(DestShareInfo.shi502_security_descriptor, DestSDBytes, 0, DestSDBytes.Length)
                    ' Source and destination are parsed with the same isContainer and isDS
                    ' settings, so both descriptors are interpreted the same way before their ACEs
                    ' are compared.
                    Dim SourceSD As New CommonSecurityDescriptor(
                                True, True,
                                SourceSDBytes, 0)
                    Dim DestSD As New CommonSecurityDescriptor(
                                True, True,
                                DestSDBytes, 0)
                    Dim NewLenOfSD As Integer
                    ' These flags ask for local users and local groups to be translated and
                    ' BUILTIN groups to be kept. Flags is passed ByRef, so TranslateSecurity can
                    ' hand bits back through it, such as the compare-fails bit tested below.
                    Flags = MELRADEXEnumLib.MELRADEXEnums.SIDTransform_Flags.SIDTransFlag_TransLocalUsers Or
                            MELRADEXEnumLib.MELRADEXEnums.SIDTransform_Flags.SIDTransFlag_TransLocalGroups Or
                            MELRADEXEnumLib.MELRADEXEnums.SIDTransform_Flags.SIDTransFlag_KeepBUILTINGroups
                    ' On failure, the compare-fails bit decides between a plain False, meaning the
                    ' descriptors cannot be matched, and an exception carrying the catalog
                    ' message.
                    If TranslateSecurity(DestAgent, DestServer, SourceAgent, SourceServer, CurRule, SourceSD, ModifiedSD, NewLenOfSD, Flags) = False Then
                        If (Flags And MELRADEXAgentSIDTransform_Flags.SIDTransFlag_CompareFails) <> 0 Then
                            ' We are only checking security equivalence and we are told to fail
                            Result = False
                        Else
                            Throw New Exception(MELRADEX_Msg(4340))
                        End If
                        SourceSD = Nothing
                        ModifiedSD = Nothing
                        Exit Try
                    End If
                    ' Compare the translated source security descriptor with that of the destination share.
                    Dim opts As WinAPIs.SECURITY_INFORMATION = SECURITY_INFORMATION.DACL_SECURITY_INFORMATION Or
                                                SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION Or
                                                SECURITY_INFORMATION.SACL_SECURITY_INFORMATION
                    ' Owner, DACL and SACL are compared. The primary group is left out because
                    ' GROUP_SECURITY_INFORMATION is not in opts.
                    Result = CompareSecurityDescriptors(ModifiedSD, DestSD, opts)
                    If Result = False Then
                        Exit Try
                    End If

                    ' Cleanup buffers
                    If BufPtr <> IntPtr.Zero Then
                        ' Buffers are released for each share once its descriptors have been
                        ' copied into managed arrays. The pointers are zeroed so the Finally below
                        ' does not free them a second time.
                        NetApiBufferFree(BufPtr)
                        BufPtr = IntPtr.Zero
                    End If
                    If DestBufPtr <> IntPtr.Zero Then
                        NetApiBufferFree(DestBufPtr)
                        DestBufPtr = IntPtr.Zero
                    End If
                    If TransBufPtr <> IntPtr.Zero Then
                        TransBufPtr = IntPtr.Zero
                    End If
                End If
            Next

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw ex
        Finally
            ' Frees any NetAPI buffers left behind by an early Exit Try or an exception. Zero
            ' pointers are skipped.
            If BufPtr <> IntPtr.Zero Then
                NetApiBufferFree(BufPtr)
                BufPtr = IntPtr.Zero
            End If
            If DestBufPtr <> IntPtr.Zero Then
                NetApiBufferFree(DestBufPtr)
                DestBufPtr = IntPtr.Zero
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try


        Return Result
    End Function

    ''' <summary>
    ''' Recreates on DestServer every share of SourceServer that exposes SourcePath, pointing each
    ''' one at the matching location under DestPath and carrying its permissions over through
    ''' TranslateSecurity. A new share is added with the translated descriptor. An existing share
    ''' only has its security replaced at level 1501, and only when the rule allows updates,
    ''' MProCreated is True, or DestPath is the share root itself. The result is True when no share
    ''' needed work or no error was counted; an Exit Try on a hard failure leaves it False.
    ''' </summary>
    Friend Shared Function MigrateShare(SourceServer As QuaroTo.MELRADEXServerItem, SourceAgent As MELRADEXComServiceSetLib.ComServiceItem,
                                        DestServer As QuaroTo.MELRADEXServerItem, DestAgent As MELRADEXComServiceSetLib.ComServiceItem,
                                        SourcePath As String, DestPath As String, CurRule As RuleItem) As Boolean
        Dim RoutineId As Integer
        Dim Result As Boolean = False
        Dim ErrorCount As Integer = 0
        Dim BufPtr As IntPtr = IntPtr.Zero
        ' Pins the managed descriptor bytes whose address is placed in ShareInfo or Info1501. This
        ' stops the garbage collector from moving them while the NetAPI reads them, and the handle
        ' is freed in the Finally.
        Dim pinnedArray As GCHandle = Nothing

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.MigrateShare", -2)
            Dim SourceShares As List(Of ShareItem)
            Dim SourceShare As ShareItem = Nothing
            Dim DestShare As ShareItem = Nothing
            Dim ShareName As String = Nothing
            Dim LocalInfo2 As ShareSet.SHARE_INFO_2 = Nothing
            Dim ShareInfo As MELRADEXEnumLib.WinAPIs.SHARE_INFO_502 = Nothing
            Dim Flags As MELRADEXEnumLib.MELRADEXEnums.SIDTransform_Flags
            Dim LocalPath As String
            Dim LocalShare As ShareItem
            Dim UseLocalShare As Boolean = False
            Dim DestPathPart As MELRADEXCommon.MELRADEXPathParts

            Dim SourcePathParts As New MELRADEXCommon.MELRADEXPathParts()
            Call ParsePath(SourcePath, SourcePathParts)
            Dim ServerShareSet As ShareSet = SourceServer.ShareSet
            If ServerShareSet Is Nothing Then
                ServerShareSet = New ShareSet(SourceServer.ServerName)
                SourceServer.ShareSet = ServerShareSet
            End If
            'Find corresponding shares for the source path
            If SourcePathParts.IsUNC = True Then
                SourceShare = ServerShareSet(SourcePathParts.ShareName.TrimStart("\".ToCharArray))
                If SourceShare Is Nothing Then
                    ErrorCount += 1
                    Dim ErrText As String = String.Format(MELRADEX_Msg(4336), SourcePath)
                    Call cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Critical, MELRADEXCommon.EventCategory.File, ErrText, #1/1/1900#, "",, SourceAgent.ComServerName,, 0, 0, g_CurRelationId, , , , , 0, ,)
                    Exit Try
                Else
                    LocalPath = SourceShare.Path
                    ' Builds the local source path exactly as DeleteShares does: the share's path,
                    ' then the directory, then the file name when there is one.
                    If String.IsNullOrEmpty(SourcePathParts.RawFile) = True Then
                        LocalPath = LocalPath & SourcePathParts.Directory
                    Else
                        LocalPath = LocalPath & SourcePathParts.Directory & SourcePathParts.File
                    End If
                End If
            Else
                LocalPath = SourcePath.TrimEnd("\".ToCharArray)
            End If
            ' This is the same normalisation as in DeleteShares. A doubled backslash after a drive
            ' colon is folded and trailing backslashes are dropped, so "D:\" plus "\Proj\" becomes
            ' "D:\Proj".
            LocalPath = LocalPath.Replace(":\\", ":\").TrimEnd("\".ToCharArray)

            SourcePathParts = Nothing
            ' Every share on the source server whose path equals LocalPath is migrated.
            ' SourcePathParts is released just before, since only LocalPath is needed from here
            ' on.
            SourceShares = ServerShareSet.GetSharesByPath(LocalPath)
            If (SourceShares Is Nothing) OrElse (SourceShares.Count = 0) Then
                'If we have no shares that point to the path why bother migrating
                ' the security.
                Return True
            End If

            ' Now create corresponding shares on the destination server for the source shares

            Dim DestServerShareSet As ShareSet = DestServer.ShareSet
            If DestServerShareSet Is Nothing Then
                DestServerShareSet = New ShareSet(DestServer.ServerName)
                DestServer.ShareSet = DestServerShareSet
            End If

            'Create the local path if needed
            DestPathPart = New MELRADEXCommon.MELRADEXPathParts()
            ' DestPath is parsed with CheckOnly and ConvertToUNC True to learn whether its
            ' directory exists, and a missing directory is created and logged. The parts object is
            ' replaced afterwards because each share parses DestPath again without these options.
            Call ParsePath(DestPath, DestPathPart, MELRADEXCommon.PathPartFlags.CheckOnly, True)
            If DestPathPart.DirectoryExists = False Then
                Directory.CreateDirectory(DestPathPart.Directory)
                Call cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Message, MELRADEXCommon.EventCategory.MigratingSharesRetentionPolicies,
                                          MELRADEX_Msg(4950),
                                          #1/1/1900#, DestPathPart.Directory,, DestAgent.ComServerName,, 0, 0, g_CurRelationId)
            End If
            DestPathPart = Nothing

            DestPathPart = New MELRADEXCommon.MELRADEXPathParts()
            ' Each source share gets its own fresh parse of DestPath, so parts from one iteration
            ' do not carry into the next.
            For Each SourceShare In SourceShares
                ' Shares already handled for this destination server id in an earlier pass are
                ' skipped.
                If SourceShare.WasDestServerProcessed(DestServer.ServerId) = True Then
                    Continue For
                End If
                DestShare = Nothing
                DestPathPart = New MELRADEXCommon.MELRADEXPathParts()
                Call ParsePath(DestPath, DestPathPart)
                ' For a UNC DestPath, the share it names supplies the local base path. The lookup
                ' uses ServerShareSet, as the existing comment explains.
                If DestPathPart.IsUNC = True Then
                    ' Find the share with the dest path but from our copy; otherwise, if we get the
                    ' share updated earlier then we will have lost the share path.
                    LocalShare = ServerShareSet(DestPathPart.ShareName.TrimStart("\".ToCharArray))
                    If LocalShare Is Nothing Then
                        ErrorCount += 1
                        Dim ErrText As String = String.Format(MELRADEX_Msg(4341), DestPath)
                        Call cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Critical, MELRADEXCommon.EventCategory.File, ErrText, #1/1/1900#, "",, DestAgent.ComServerName,, 0, 0, g_CurRelationId, , , , , 0, ,)
                        Exit Try
                    Else
                        ' DestPathPart.Path contains the full path to the file(s) we migrate whether a shared structure or raw file;
                        ' however, we need to pull out just the path to the directory that the Local share points to.
                        LocalPath = LocalShare.Path
                        ' When DestPath is exactly a share's root, that share becomes the
                        ' destination share. UseLocalShare marks it so its security may be updated
                        ' even when the rule does not allow updating existing shares.
                        If String.IsNullOrEmpty(DestPathPart.RawFile) = True AndAlso DestPathPart.Directory = "\" Then
                            DestShare = LocalShare
                            UseLocalShare = True
                        Else
                            ' Append the path relative to the drive to the local shared path.
                            Dim Drive As String = DestPathPart.Path.Substring(DestPathPart.Drive.Length)
                            ' Joins the paths without doubling the separator. Share path
                            ' "E:\Shares\" and remaining path "\Proj" give "E:\Shares\Proj", not
                            ' "E:\Shares\\Proj".
                            If LocalPath.EndsWith("\") = True AndAlso Drive.StartsWith("\") = True Then
                                LocalPath = LocalPath & Drive.Substring(1)
                            Else
                                LocalPath = LocalPath & Drive
                            End If
                            LocalPath = LocalPath.TrimEnd("\".ToCharArray)
                        End If
                    End If
                Else
                    LocalPath = DestPath.TrimEnd("\".ToCharArray)
                End If

                ' Decision table when DestPath is not a share root. No same-named share, or one
                ' with MProCreated True on the same path, goes to SkipDestShare. Otherwise, with
                ' the retain flag, the prefixed and suffixed name is tried: if absent it is
                ' created, if on the same path it is reused, and if on another path it is an
                ' error. Without the flag, the same path means reuse and another path is an error.
                ' Every branch here ends in a GoTo.
                If DestShare Is Nothing Then
                    ' Check to see if the share exists on the destination already.
                    ShareName = SourceShare.Netname
                    DestShare = DestServerShareSet(ShareName)
                    ' Paths are compared after ToUpperInvariant, so "d:\data" and "D:\DATA" count
                    ' as the same.
                    If (DestShare Is Nothing) OrElse ((DestShare.Path.ToUpperInvariant = LocalPath.ToUpperInvariant) AndAlso (DestShare.MProCreated = True)) Then
                        GoTo SkipDestShare
                    Else
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Share {0} exists on destination but not useable.  MProCreated = {1}", ShareName, DestShare.MProCreated), True, True)
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Destination share path {0} : Desired share path {1}", DestShare.Path, LocalPath), True, True)
                        End If

                        ' A non-zero And result converts to True here, so this tests the retain
                        ' flag the same way as the explicit <> 0 checks elsewhere.
                        If (CurRule.Flags2 And PTransferRuleFlags.ShareRuleFlag_RetainMigratedFiles) Then
                            ' We are retaining existing migrated files so we further want to check for the existence of the migrated share name.
                            ShareName = CurRule.MigratedSharePrefix & SourceShare.Netname & CurRule.MigratedShareSuffix
                            DestShare = DestServerShareSet(ShareName)
                            If DestShare IsNot Nothing Then
                                If DestShare.Path.ToUpperInvariant = LocalPath.ToUpperInvariant Then
                                    ' We found the MPRO created SHARE and since the path matches
                                    cMELRADEX.cMELRADEXLog.InsertMsg("Existing share will be retained on destination since it matches source. ", True, True)
                                Else
                                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Share {0} exists on destination but not useable.  MProCreated = {1}", ShareName, DestShare.MProCreated), True, True)
                                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Destination share path {0} : Desired share path {1}", DestShare.Path, LocalPath), True, True)
                                    End If
                                    ' A clash is counted in ErrorCount but does not stop the loop.
                                    ' The share is still marked as processed at DestShareDone, so
                                    ' it is not retried against this destination.
                                    ErrorCount += 1
                                    Call cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.File, String.Format(MELRADEX_Msg(4342) & MELRADEX_Msg(4343), ShareName, DestShare.Path, LocalPath, IIf(DestShare.MProCreated, MELRADEX_Msg(4344), MELRADEX_Msg(4345))), #1/1/1900#, "",, "",, 0, 0, g_CurRelationId, , , , , 0, ,)
                                    GoTo DestShareDone
                                End If
                            Else
                                ' We will create the renamed new MPRO share
                            End If
                            GoTo SkipDestShare
                        Else
                            ' If the shares match then there is nothing to do
                            If DestShare.Path.ToUpperInvariant = LocalPath.ToUpperInvariant Then
                                cMELRADEX.cMELRADEXLog.InsertMsg("Existing share will be retained on destination since it matches source. ", True, True)
                                GoTo SkipDestShare
                            Else
                                ErrorCount += 1
                                Call cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.File, String.Format(MELRADEX_Msg(4342) & MELRADEX_Msg(4343), ShareName, DestShare.Path, LocalPath, IIf(DestShare.MProCreated, MELRADEX_Msg(4344), MELRADEX_Msg(4345))), #1/1/1900#, "",, "",, 0, 0, g_CurRelationId, , , , , 0, ,)
                                GoTo DestShareDone
                            End If
                        End If
                    End If
                End If

                ' Now create the share and/or set its security
                ShareName = DestShare.Netname
' Falling through reaches this label only from the share-root case, since every branch of the If
' above jumps. When arriving by GoTo, DestShare is Nothing if a share must be created and is set
' if an existing share may be updated.
SkipDestShare:
                If DestShare Is Nothing Then
                    ' Add share to server
                    ' This method doesn't set the share's security.
                    ' Opening the new share fails with access denied when the account running the agent does not have
                    ' access to the newly created share.  This will happen if the security the new share is being created
                    ' with has NTFS/File permissions assigned and the agent account doesn't have permissions to the source
                    ' security after it has been translated.  The agent account is protected so we are not trying to change
                    ' the security for the account running the service, which would lock the agent out.
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Migrating share {0}\{1}", SourceServer.ServerName, SourceShare.Netname), True, True)
                    End If
                    ' Get the share info from the source share
                    If GetShareInfo(SourceServer.ServerName, SourceShare.Netname, 502, BufPtr) = False Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("GetShareInfo for source returned false for share {0}\{1}", SourceServer.ServerName, SourceShare.Netname), True, True)
                        End If
                        Exit Try
                    End If

                    ShareInfo = CType(Marshal.PtrToStructure(BufPtr, GetType(MELRADEXEnumLib.WinAPIs.SHARE_INFO_502)), MELRADEXEnumLib.WinAPIs.SHARE_INFO_502)
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("GetShareInfo from Server={0}, Share={1}", SourceServer.ServerName, SourceShare.Netname) & vbCrLf &
                                    ShareInfo.ToString(), True, True)
                    End If

                    ' A source descriptor is translated for the destination. Without one, a new
                    ' descriptor is used that has only the DiscretionaryAclPresent flag and no
                    ' owner, group or ACLs.
                    If ShareInfo.shi502_security_descriptor <> IntPtr.Zero Then
                        Dim ModifiedSD As CommonSecurityDescriptor = Nothing
                        Dim SourceSDBytes(GetSDLength(ShareInfo.shi502_security_descriptor) - 1) As Byte
                        Marshal.Copy(ShareInfo.shi502_security_descriptor, SourceSDBytes, 0, SourceSDBytes.Length)
                        Dim SourceSD As New CommonSecurityDescriptor(
                                    True, True,
                                    SourceSDBytes, 0)
                        Dim NewLenOfSD As Integer
                        Flags = MELRADEXEnumLib.MELRADEXEnums.SIDTransform_Flags.SIDTransFlag_TransLocalUsers Or
                                MELRADEXEnumLib.MELRADEXEnums.SIDTransform_Flags.SIDTransFlag_TransLocalGroups Or
                                MELRADEXEnumLib.MELRADEXEnums.SIDTransform_Flags.SIDTransFlag_KeepBUILTINGroups
                        If TranslateSecurity(DestAgent, DestServer, SourceAgent, SourceServer, CurRule, SourceSD, ModifiedSD, NewLenOfSD, Flags) = False Then
                            SourceSD = Nothing
                            ModifiedSD = Nothing
                            Exit Try
                        End If
                        ' New Byte(n) has upper bound n, so the array is one byte longer than
                        ' BinaryLength. GetBinaryForm fills the first BinaryLength bytes, and the
                        ' last byte stays zero.
                        Dim sd As Byte() = New Byte(ModifiedSD.BinaryLength) {}
                        ModifiedSD.GetBinaryForm(sd, 0)
                        ' The pinned address replaces the pointer into BufPtr, so the source
                        ' buffer can be freed before NetShareAdd runs.
                        pinnedArray = GCHandle.Alloc(sd, GCHandleType.Pinned)
                        ShareInfo.shi502_security_descriptor = pinnedArray.AddrOfPinnedObject

                        SourceSD = Nothing
                        ModifiedSD = Nothing

                    Else
                        Dim SourcRawSecurityDescriptor As New RawSecurityDescriptor(
                                        ControlFlags.DiscretionaryAclPresent,
                                        Nothing, Nothing,
                                        Nothing, Nothing)
                        Dim sd As Byte() = New Byte(SourcRawSecurityDescriptor.BinaryLength) {}
                        SourcRawSecurityDescriptor.GetBinaryForm(sd, 0)
                        pinnedArray = GCHandle.Alloc(sd, GCHandleType.Pinned)
                        ShareInfo.shi502_security_descriptor = pinnedArray.AddrOfPinnedObject
                    End If
                    ' The source's descriptor lay in this buffer, so it is freed only once that has been read.
                    NetApiBufferFree(BufPtr)
                    BufPtr = IntPtr.Zero
                    ' ShareName is either the source name or, in the retain case, the prefixed and
                    ' suffixed name chosen above.
                    ShareInfo.shi502_netname = ShareName
                    ' For a UNC DestPath, the local directory behind the named destination share
                    ' is read at level 2 on the destination server, and the path after the drive
                    ' portion is appended to it. This replaces the LocalPath built earlier.
                    If DestPathPart.IsUNC = True Then
                        If GetShareInfo(DestServer.ServerName, DestPathPart.ShareName.TrimStart("\".ToCharArray), 2, BufPtr) = False Then
                            Exit Try
                        End If
                        LocalInfo2 = CType(Marshal.PtrToStructure(BufPtr, GetType(ShareSet.SHARE_INFO_2)), ShareSet.SHARE_INFO_2)
                        NetApiBufferFree(BufPtr)
                        BufPtr = IntPtr.Zero
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Local Share Info2: " & LocalInfo2.ToString(), True, True)
                            cMELRADEX.cMELRADEXLog.InsertMsg("DestPathParts.Path: " & DestPathPart.Path, True, True)
                            cMELRADEX.cMELRADEXLog.InsertMsg("             .Drive: " & DestPathPart.Drive, True, True)
                        End If
                        LocalPath = LocalInfo2.Path
                        ' Uses the same separator-aware join as above, skipping the leading
                        ' backslash when the share path already ends in one.
                        If LocalInfo2.Path.EndsWith("\") = True AndAlso DestPathPart.Path.Substring(DestPathPart.Drive.Length).StartsWith("\") = True Then
                            LocalPath = LocalPath + DestPathPart.Path.Substring(DestPathPart.Drive.Length + 1)
                        Else
                            LocalPath = LocalPath + DestPathPart.Path.Substring(DestPathPart.Drive.Length)
                        End If
                        LocalPath = LocalPath.TrimEnd("\".ToCharArray)
                    End If
                    ShareInfo.shi502_path = LocalPath
                    ' The marker is appended to the copied remark, so "Team files" becomes "Team
                    ' files**MPRO**".
                    ShareInfo.shi502_remark &= "**MPRO**"
                    ' On success, the destination's cached ShareSet is cleared so the next lookup
                    ' through DestServer rebuilds it with the new share. DestServerShareSet in
                    ' this call still refers to the set loaded before the add.
                    If AddShare(DestServer.ServerName, ShareInfo) = False Then
                        Exit Try
                    Else
                        ' Since we have added a share, we need to make sure that next time we check the share set
                        ' on the destination server we get the newly added share.
                        DestServer.ShareSet = Nothing
                    End If
                Else
                    'We already have a destination share
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Share {0}\{1} exists on destination.", SourceServer.ServerName, SourceShare.Netname), True, True)
                    End If
                    ' An existing share is touched only when the rule asks to update existing
                    ' shares, MProCreated is True, or DestPath named the share root. Otherwise it
                    ' is left unchanged and still marked as processed.
                    If (CurRule.Flags2 And PTransferRuleFlags.ShareRuleFlag_UpdateExisting) <> 0 OrElse
                            DestShare.MProCreated = True OrElse
                            UseLocalShare = True Then
                        'Get the security descriptor from the source share and set it
                        'on the destination server, share and path.
                        ' Get the share info from the source share
                        If GetShareInfo(SourceServer.ServerName, SourceShare.Netname, 502, BufPtr) = False Then
                            Exit Try
                        End If

                        ShareInfo = CType(Marshal.PtrToStructure(BufPtr, GetType(MELRADEXEnumLib.WinAPIs.SHARE_INFO_502)), MELRADEXEnumLib.WinAPIs.SHARE_INFO_502)
                        ' SetShareInfo at level 1501 changes only the share's security descriptor,
                        ' leaving its path, remark and limits alone.
                        Dim Info1501 As New MELRADEXEnumLib.WinAPIs.SHARE_INFO_1501
                        Info1501.Init()
                        Dim TransBufPtr As IntPtr
                        If ShareInfo.shi502_security_descriptor <> IntPtr.Zero Then
                            Dim ModifiedSD As CommonSecurityDescriptor = Nothing
                            Dim SourceSDBytes(GetSDLength(ShareInfo.shi502_security_descriptor) - 1) As Byte
                            Marshal.Copy(ShareInfo.shi502_security_descriptor, SourceSDBytes, 0, SourceSDBytes.Length)
                            Dim SourceSD As New CommonSecurityDescriptor(
                                        True, True,
                                        SourceSDBytes, 0)
                            Dim NewLenOfSD As Integer
                            Flags = MELRADEXEnumLib.MELRADEXEnums.SIDTransform_Flags.SIDTransFlag_TransLocalUsers Or
                                    MELRADEXEnumLib.MELRADEXEnums.SIDTransform_Flags.SIDTransFlag_TransLocalGroups Or
                                    MELRADEXEnumLib.MELRADEXEnums.SIDTransform_Flags.SIDTransFlag_KeepBUILTINGroups
                            ' A failed translation stops the whole migration with Result False.
                            ' Shares not yet reached stay unprocessed for this destination.
                            If TranslateSecurity(DestAgent, DestServer, SourceAgent, SourceServer, CurRule, SourceSD, ModifiedSD, NewLenOfSD, Flags) = False Then
                                Info1501 = Nothing
                                SourceSD = Nothing
                                ModifiedSD = Nothing
                                Exit Try
                            End If
                            Dim sd As Byte() = New Byte(ModifiedSD.BinaryLength) {}
                            ModifiedSD.GetBinaryForm(sd, 0)
                            pinnedArray = GCHandle.Alloc(sd, GCHandleType.Pinned)
                            ShareInfo.shi502_security_descriptor = pinnedArray.AddrOfPinnedObject
                            Info1501.shi1501_security_descriptor = pinnedArray.AddrOfPinnedObject

                            SourceSD = Nothing
                            ModifiedSD = Nothing

                        Else
                            Dim SourcRawSecurityDescriptor As New RawSecurityDescriptor(
                                            ControlFlags.DiscretionaryAclPresent,
                                            Nothing, Nothing,
                                            Nothing, Nothing)
                            Dim sd As Byte() = New Byte(SourcRawSecurityDescriptor.BinaryLength) {}
                            SourcRawSecurityDescriptor.GetBinaryForm(sd, 0)
                            pinnedArray = GCHandle.Alloc(sd, GCHandleType.Pinned)
                            Info1501.shi1501_security_descriptor = pinnedArray.AddrOfPinnedObject
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SecurityDescriptor not returned by NetGetShareInfo - {0}\{1}", SourceServer.ServerName, SourceShare.Netname), True, True)
                                cMELRADEX.cMELRADEXLog.InsertMsg(ShareInfo.ToString(), True, True)
                            End If
                        End If
                        ' The source's descriptor lay in this buffer, so it is freed only once that has been read.
                        NetApiBufferFree(BufPtr)
                        BufPtr = IntPtr.Zero
                        ' The struct is copied into a block from MELRADEX_MemoryAllocate because
                        ' the NetAPI needs an unmanaged pointer. The descriptor pointer inside it
                        ' still refers to the pinned array, which must stay pinned until
                        ' SetShareInfo returns. Both exit paths free this block.
                        TransBufPtr = cMELRADEX.MELRADEX_MemoryAllocate(Marshal.SizeOf(Info1501))
                        Marshal.StructureToPtr(Info1501, TransBufPtr, False)

                        If SetShareInfo(DestServer.ServerName, ShareName, 1501, TransBufPtr) = False Then
                            Info1501 = Nothing
                            cMELRADEX.MELRADEX_MemoryFree(TransBufPtr)
                            Exit Try
                        Else
                            Info1501 = Nothing
                            cMELRADEX.MELRADEX_MemoryFree(TransBufPtr)
                        End If

                        Call cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Message, MELRADEXCommon.EventCategory.File,
                                              String.Format(MELRADEX_Msg(4346), ShareName),
                                              #1/1/1900#)
                    Else
                        ' We are told not to touch existing shares.
                    End If
                End If
' A same-named share on another path is logged above and left as it is, as when the rule
' keeps existing shares unchanged.
DestShareDone:
                ' Frees any buffer still held for this share, then records the share as done for
                ' DestServer.ServerId, which both this method and CompareShare check.
                If BufPtr <> IntPtr.Zero Then
                    NetApiBufferFree(BufPtr)
                    BufPtr = IntPtr.Zero
                End If
                SourceShare.SetDestServerProcessed(DestServer.ServerId)
            Next

            ' Clashes counted in ErrorCount make the result False even though every share was
            ' visited. A run with no counted error gives True.
            Result = (ErrorCount = 0)

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw ex
        Finally
            If BufPtr <> IntPtr.Zero Then
                NetApiBufferFree(BufPtr)
            End If
            ' A GCHandle starts out unallocated, so Free runs only when a descriptor was pinned.
            If pinnedArray.IsAllocated Then
                pinnedArray.Free()
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Returns the byte length of the security descriptor at the pointer. It returns 0 for a null
    ''' pointer or for a descriptor that IsValidSecurityDescriptor rejects. Callers size their byte
    ''' arrays from this value, so 0 yields an empty array. The pointer is passed ByRef but is not
    ''' changed.
    ''' </summary>
    Friend Shared Function GetSDLength(ByRef pSecurityDescriptor As IntPtr) As Integer
        Dim RoutineId As Integer
        Dim Result As Integer = 0

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.GetSDLength", -2)
            If (pSecurityDescriptor.ToInt64 = 0) Then
                Exit Try
            End If

            ' First verify that the SecurityDescriptor is good
            If IsValidSecurityDescriptor(pSecurityDescriptor) = False Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Security descriptor is invalid", True, True)
                End If
                Exit Try
            End If

            Result = GetSecurityDescriptorLength(pSecurityDescriptor)
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg("Security descriptor length is " & Result.ToString, True, True)
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Result
    End Function


    ''' <summary>
    ''' Maps a NetShare parm_err index to the constant's name for log text, for example 501 to
    ''' "SHARE_FILE_SD_PARMNUM". Any other value, including 0, stays "unknown". An exception is
    ''' logged and the default is kept.
    ''' </summary>
    Private Shared Function AddShareParmNumToString(ParmNum As Int32) As String
        Dim RoutineId As Integer
        Dim Result As String = "unknown"

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.AddShareParmNumToString", -2)

            Select Case ParmNum
                Case SHARE_NETNAME_PARMNUM                      '   (1)
                    Result = "SHARE_NETNAME_PARMNUM"
                Case SHARE_TYPE_PARMNUM                         '   (3)
                    Result = "SHARE_TYPE_PARMNUM"
                Case SHARE_REMARK_PARMNUM                       '   (4)
                    Result = "SHARE_REMARK_PARMNUM"
                Case SHARE_PERMISSIONS_PARMNUM                  '   (5)
                    Result = "SHARE_PERMISSIONS_PARMNUM"
                Case SHARE_MAX_USES_PARMNUM                     '   (6)
                    Result = "SHARE_MAX_USES_PARMNUM"
                Case SHARE_CURRENT_USES_PARMNUM                 '   (7)
                    Result = "SHARE_CURRENT_USES_PARMNUM"
                Case SHARE_PATH_PARMNUM                         '   (8)
                    Result = "SHARE_PATH_PARMNUM"
                Case SHARE_PASSWD_PARMNUM                       '   (9)
                    Result = "SHARE_PASSWD_PARMNUM"
                Case SHARE_FILE_SD_PARMNUM                      '   (501)
                    Result = "SHARE_FILE_SD_PARMNUM"
            End Select
        Catch ex As Exception
            Dim ErrText As String = "********** AddShareParmNumToString exception: " & ex.ToString
            cMELRADEX.MELRADEX_LogEvent(ErrText, EventLogEntryType.Error, 0)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Creates DestGroupName on DestServerName as a copy of SourceGroupName on SourceServerName.
    ''' The description gets a "**MPRO** " prefix, the security-group setting is copied, and every
    ''' member principal of the source group is added before a single Save. When the source group is
    ''' missing, nothing is created and the result is False.
    ''' </summary>
    Private Shared Function CopyLocalGroup(SourceServerName As String, DestServerName As String, SourceGroupName As String, DestGroupName As String) As Boolean
        Dim RoutineId As Integer
        Dim Result As Boolean

        Dim DestContext As PrincipalContext = Nothing
        Dim SourceGroup As GroupPrincipal = Nothing
        Dim DestGroup As GroupPrincipal = Nothing
        Dim SourceGroupMembers As PrincipalCollection = Nothing
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.CopyLocalGroup", -2)
            Result = False  'assume failure

            ' Get a principal context for source and destination servers
            Dim SourceContext As PrincipalContext = GetServerContext(SourceServerName)
            ' The destination gets its own PrincipalContext instead of one from GetServerContext.
            ' That helper caches only one context and would dispose the source's context when
            ' asked for a different server, while SourceGroup still depends on it. This
            ' destination context is disposed below, but the cached source context is not.
            DestContext = New PrincipalContext(ContextType.Machine, DestServerName)
            SourceGroup = GroupPrincipal.FindByIdentity(SourceContext, SourceGroupName)
            If SourceGroup Is Nothing Then
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Group account {0} does not exist on {1}", SourceGroupName, SourceServerName), True, True)
                End If
            Else
                DestGroup = New GroupPrincipal(DestContext, DestGroupName)
                DestGroup.Name = DestGroupName
                DestGroup.Description = "**MPRO** " & SourceGroup.Description
                DestGroup.IsSecurityGroup = SourceGroup.IsSecurityGroup

                ' As per http://msdn.microsoft.com/en-us/library/bb264446(v=vs.110).aspx
                SourceGroupMembers = SourceGroup.Members
                For Each p As Principal In SourceGroupMembers
                    DestGroup.Members.Add(p)
                Next

                ' Save writes the name, description, group type and members to the destination
                ' machine in one step. If the machine rejects the group, Save throws, and the
                ' exception is rethrown after logging.
                DestGroup.Save()
                Result = True
            End If

            If DestContext IsNot Nothing Then
                DestContext.Dispose()
                DestContext = Nothing
            End If
            If DestGroup IsNot Nothing Then
                DestGroup.Dispose()
                DestGroup = Nothing
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Result
    End Function

    Private Shared Function CreateLocalGroup(SrcServer As QuaroTo.MELRADEXServerItem, SrcAgent As MELRADEXComServiceSetLib.ComServiceItem,
                                             DestServer As QuaroTo.MELRADEXServerItem, DestAgent As MELRADEXComServiceSetLib.ComServiceItem,
                                             CurRule As RuleItem, DestGroupName As String, SourceGroupName As String,
                                             Flags As MELRADEXEnumLib.MELRADEXEnums.SIDTransform_Flags) As Boolean
        Dim Result As Boolean
        Return Result
    End Function

    ''' <summary>
    ''' Creates local group GroupName on TargetServer, or on this computer when TargetServer is
    ''' Nothing, with "**MPRO**" as its description. The result is True only when the group was
    ''' created; an existing group is left unchanged and gives False. An empty TargetServer is
    ''' passed on, and GetServerContext also maps it to this computer.
    ''' </summary>
    Private Shared Function AddGroupToServer(GroupName As String, TargetServer As String) As Boolean
        Dim RoutineId As Integer
        Dim Result As Boolean
        Dim Context As PrincipalContext = Nothing
        Dim Group As GroupPrincipal = Nothing
        Dim ServerName As String

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.AddGroupToServer", -2)
            Result = False  'assume failure
            ServerName = DorleTra.MachineName.LocalMachine.ComputerName
            If TargetServer IsNot Nothing Then
                ServerName = TargetServer
            End If
            Context = GetServerContext(ServerName)
            Group = GroupPrincipal.FindByIdentity(Context, GroupName)
            If Group Is Nothing Then
                Group = New GroupPrincipal(Context, GroupName)
                Group.Name = GroupName
                Group.DisplayName = GroupName
                Group.Description = "**MPRO**"
                Group.Save()
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Adding group account {0} to {1}", GroupName, ServerName), True, True)
                End If
                Result = True
            Else
                'Group already exists, do not add it and just leave the already existing 
                'group as is.
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Group account {0} already exists on {1}", GroupName, ServerName), True, True)
                End If
            End If
            Group.Dispose()

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Deletes local group GroupName from TargetServer, or from this computer when TargetServer is
    ''' Nothing. The result is True only when a group was found and deleted, and False when it did
    ''' not exist.
    ''' </summary>
    Private Shared Function DeleteGroupFromServer(GroupName As String, TargetServer As String) As Boolean
        Dim RoutineId As Integer
        Dim Result As Boolean
        Dim Group As GroupPrincipal = Nothing
        Dim ServerName As String

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.DeleteGroupFromServer", -2)
            Result = False  'assume failure
            ServerName = DorleTra.MachineName.LocalMachine.ComputerName
            If TargetServer IsNot Nothing Then
                ServerName = TargetServer
            End If
            Group = GroupPrincipal.FindByIdentity(GetServerContext(ServerName), GroupName)
            If Group IsNot Nothing Then
                Group.Delete()
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Deleting group account {0} from {1}", GroupName, ServerName), True, True)
                End If
                Result = True
            Else
                'Group does not exist
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Group account {0} does not exist on {1}", GroupName, ServerName), True, True)
                End If
            End If
            If Group IsNot Nothing Then
                Group.Dispose()
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Maps a local-group parm_err index to its name: 1 gives "LOCALGROUP_NAME_PARMNUM", 2 gives
    ''' "LOCALGROUP_COMMENT_PARMNUM", and anything else gives "unknown". Unlike
    ''' AddShareParmNumToString, an exception makes the error text itself the result.
    ''' </summary>
    Private Shared Function AddLocalGroupParmNumToString(ParmNum As Int32) As String
        Dim RoutineId As Integer
        Dim Result As String = "unknown"

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.AddLocalGroupParmNumToString", -2)

            Select Case ParmNum
                Case LOCALGROUP_NAME_PARMNUM              ' (1)
                    Result = "LOCALGROUP_NAME_PARMNUM"
                Case LOCALGROUP_COMMENT_PARMNUM           ' (2)
                    Result = "LOCALGROUP_COMMENT_PARMNUM"

            End Select
        Catch ex As Exception
            Dim ErrText As String = "********** AddLocalGroupParmNumToString exception: " & ex.ToString
            cMELRADEX.MELRADEX_LogEvent(ErrText, EventLogEntryType.Error, 0)
            Result = ErrText
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Resolves the destination user's SID and reads the source user's local groups. When an
    ''' existing user is updated, it also reads the destination user's current groups. It then adds
    ''' the user to each translated group it is not yet in. The result is True only when the add
    ''' loop finishes without a NetAPI error, and every unmanaged buffer is released in the Finally.
    ''' </summary>
    Private Shared Function CheckUserLocalGroups(SourceServerName As String, DestServerName As String,
                                    LocalUserName As String, DestUserName As String, ptrTransUserSids As IntPtr, NewUser As Boolean,
                                    ByRef Flags As MELRADEXEnumLib.MELRADEXEnums.SIDTransform_Flags) As Boolean
        Dim RoutineId As Integer
        Dim Result As Boolean
        Dim SourceBufPtr As IntPtr = IntPtr.Zero
        Dim DestBufPtr As IntPtr = IntPtr.Zero
        Dim TransBufPtr As IntPtr = IntPtr.Zero
        Dim UserSID As IntPtr = IntPtr.Zero
        Dim MemberInfo3 As IntPtr = IntPtr.Zero
        Dim Retval As Integer
        Dim TotalSourceEntriesRead As Integer = 0
        Dim EntriesRead As Integer = 0
        Dim TotalDestEntriesRead As Integer = 0
        Dim TotalEntries As Integer = 0
        Dim GroupsDoneTrans As New List(Of String)
        Result = False  ' assume failure
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.CheckUserGroups", -2)

            ' Get a SID for the destination user
            Dim DestUserRefDomain As New StringBuilder(255)
            ' peUse starts as SidTypeInvalid, and LookupAccountName overwrites it with the
            ' account's type.
            Dim peUse As SID_NAME_USE = SidTypeInvalid
            ' 255 bytes is more than any SID needs. cbSid tells LookupAccountName the buffer size
            ' and receives the number of bytes used. The name is looked up on the destination
            ' server, so the SID is the one valid there.
            UserSID = cMELRADEX.MELRADEX_MemoryAllocate(255)
            Dim cbSid As Integer = 255
            Dim UserRef As IntPtr
            Dim UserInfo0 As LOCALGROUP_USERS_INFO_0
            Dim MemberInfo0 As LOCALGROUP_MEMBERS_INFO_0
            ' On failure, the Win32 error is read immediately, before another call can overwrite
            ' it, and is passed through NetAPIErrorToString for the log.
            If (LookupAccountName("\\" & DestServerName, DestUserName, UserSID, cbSid, DestUserRefDomain, 255, peUse)) = False Then
                Retval = Marshal.GetLastWin32Error
                Dim ErrText As String = String.Format("CheckUserGroups unable to locate user {0} on {1}, error={2} ({3})", DestUserName, DestServerName, NetAPIErrorToString(Retval), Retval.ToString)
                cMELRADEX.MELRADEX_LogEvent(ErrText, EventLogEntryType.Error, 0)
                Call cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.File, String.Format(ErrText), #1/1/1900#, "",, "",, 0, 0, g_CurRelationId, , , , , 0, "",)
                Exit Try
            End If
            ' Convert the SID to a Unicode string
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                Dim DestSidString As String = "SID is not valid"
                Dim StrIntPtr As IntPtr = IntPtr.Zero
                ' ConvertSidToStringSid allocates the string with LocalAlloc, so it is released
                ' with LocalFree once it has been copied to a managed string. The conversion is
                ' done only when logging is on.
                If ConvertSidToStringSid(UserSID, StrIntPtr) = True Then
                    DestSidString = Marshal.PtrToStringUni(StrIntPtr).Trim
                End If
                LocalFree(StrIntPtr)
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Local user name:{0}, destination user name:{1}, SID:{2}", LocalUserName, DestUserName, DestSidString), True, True)
            End If

            ' Get the Local Groups that the source user belongs to
            Retval = NetUserGetLocalGroups(SourceServerName, LocalUserName, 0, 0, SourceBufPtr, MAX_PREFERRED_LENGTH, EntriesRead, TotalSourceEntriesRead)
            If Retval <> 0 Then
                Dim ErrText As String = String.Format("CheckUserGroups failure getting Source Users Groups, Sever = {0}, UserName={1}, error={2} ({3})",
                    SourceServerName, LocalUserName, NetAPIErrorToString(Retval), Retval.ToString)
                cMELRADEX.MELRADEX_LogEvent(ErrText, EventLogEntryType.Error, 0)
                Call cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.File, String.Format(ErrText), #1/1/1900#, "",, "",, 0, 0, g_CurRelationId, , , , , 0, "",)
                Exit Try
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                Dim Strings As New StringBuilder
                If TotalSourceEntriesRead = 0 Then
                    Strings.Append(MELRADEX_Msg(4349))
                Else
                    UserRef = SourceBufPtr
                    ' The entries are contiguous LOCALGROUP_USERS_INFO_0 records, so the pointer
                    ' advances by the struct's marshaled size. With 8-byte records, for example,
                    ' the third entry starts 16 bytes in.
                    For Entry As Integer = 1 To TotalSourceEntriesRead
                        UserInfo0 = DirectCast(Marshal.PtrToStructure(UserRef, GetType(LOCALGROUP_USERS_INFO_0)), LOCALGROUP_USERS_INFO_0)
                        Strings.Append(UserInfo0.lgrui0_name & ",")
                        UserRef = UserRef + Marshal.SizeOf(UserInfo0)

                    Next
                    ' The trailing comma is dropped, so "Users,Staff," becomes "Users,Staff".
                    If Strings.Length <> 0 Then
                        Strings.Remove(Strings.Length - 1, 1)
                    End If
                End If
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Source user {0} belongs to Groups{1}", SourceServerName & "\" & LocalUserName, Strings.ToString), True, True)
            End If

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                Dim TransGroups As New StringBuilder
                If TotalEntries = 0 Then
                    TransGroups.Append(MELRADEX_Msg(4349))
                Else
                    UserRef = TransBufPtr
                    For Entry As Integer = 1 To TotalEntries
                        Dim uinfo As LOCALGROUP_USERS_INFO_0 = DirectCast(Marshal.PtrToStructure(UserRef, GetType(LOCALGROUP_USERS_INFO_0)), LOCALGROUP_USERS_INFO_0)
                        TransGroups.Append(uinfo.lgrui0_name & ",")
                        UserRef = UserRef + Marshal.SizeOf(uinfo)

                    Next
                    If TransGroups.Length <> 0 Then
                        TransGroups.Remove(TransGroups.Length - 1, 1)
                    End If
                End If
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Destination user {0} translated Groups={1}", DestServerName & "\" & DestUserName, TransGroups.ToString), True, True)
            End If

            ' If this is an update to an existing user check to see if
            ' the existing user belongs to the same groups on the destination as
            ' the members on the source.

            ' Do the destination user on the destination server
            If NewUser = False AndAlso TotalEntries <> 0 Then
                ' For an existing user, the destination groups are read so that groups already
                ' held are not added again. NetLocalGroupAddMembers fails for a member the group
                ' already has, and that failure would end the routine.
                Retval = NetUserGetLocalGroups(DestServerName, DestUserName, 0, 0, DestBufPtr, MAX_PREFERRED_LENGTH, EntriesRead, TotalDestEntriesRead)
                If Retval <> 0 Then
                    Dim ErrText As String = String.Format("CheckUserGroups failure getting Destination Users Groups, Server={0}, UserName={1}, error={2} ({3})",
                        DestServerName, DestUserName, NetAPIErrorToString(Retval), Retval.ToString)
                    cMELRADEX.MELRADEX_LogEvent(ErrText, EventLogEntryType.Error, 0)
                    Call cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.File, String.Format(ErrText), #1/1/1900#, "",, "",, 0, 0, g_CurRelationId, , , , , 0, "",)
                    Exit Try
                End If
                If TotalDestEntriesRead <> 0 Then
                    ' Save the list of groups that the destination user already belongs to.
                    UserRef = DestBufPtr
                    For Entry As Integer = 1 To TotalDestEntriesRead
                        UserInfo0 = DirectCast(Marshal.PtrToStructure(UserRef, GetType(LOCALGROUP_USERS_INFO_0)), LOCALGROUP_USERS_INFO_0)
                        ' GroupsDoneTrans holds the names exactly as returned, and List.Contains
                        ' below matches them with case-sensitive string equality.
                        GroupsDoneTrans.Add(UserInfo0.lgrui0_name)
                        UserRef = UserRef + Marshal.SizeOf(UserInfo0)
                    Next
                End If

                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    Dim DestGroups As New StringBuilder
                    If GroupsDoneTrans.Count = 0 Then
                        DestGroups.Append(MELRADEX_Msg(4349))
                    Else
                        For Each Entry As String In GroupsDoneTrans
                            DestGroups.Append(Entry & ",")
                        Next
                        ' This branch appended at least one entry, so the last character is always
                        ' the trailing comma.
                        DestGroups.Remove(DestGroups.Length - 1, 1)
                    End If
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Destination user {0} belongs to Groups{1}", DestServerName & "\" & DestUserName, DestGroups.ToString), True, True)
                End If

            End If

            ' Now add the new groups to the new/existing destination user.
            UserRef = TransBufPtr
            ' One LOCALGROUP_MEMBERS_INFO_0 holding the destination user's SID pointer is
            ' marshaled once into an unmanaged block and reused for every group added. UserSID
            ' must stay allocated until the loop ends, and both are freed in the Finally.
            MemberInfo0 = Nothing
            MemberInfo0.lgrmi0_sid = UserSID
            MemberInfo3 = cMELRADEX.MELRADEX_MemoryAllocate(Marshal.SizeOf(MemberInfo0))
            Marshal.StructureToPtr(MemberInfo0, MemberInfo3, False)

            For Entry As Integer = 1 To TotalEntries
                UserInfo0 = DirectCast(Marshal.PtrToStructure(UserRef,
                            GetType(LOCALGROUP_USERS_INFO_0)), LOCALGROUP_USERS_INFO_0)
                ' Groups the destination user already belongs to are skipped, and the rest are
                ' added one at a time.
                If GroupsDoneTrans.Contains(UserInfo0.lgrui0_name) = False Then
                    ' Level 0 identifies the member by SID alone, and the count of 1 adds just
                    ' this user. The first failing group ends the routine with False, and groups
                    ' added so far stay in place.
                    Retval = NetLocalGroupAddMembers("\\" & DestServerName, UserInfo0.lgrui0_name, 0, MemberInfo3, 1)
                    If Retval <> 0 Then
                        Dim ErrText As String = String.Format("CheckUserGroups failure adding user {0} on {1} to group {2}, error={3} ({4})",
                            DestUserName, DestServerName, UserInfo0.lgrui0_name, NetAPIErrorToString(Retval), Retval.ToString)
                        cMELRADEX.MELRADEX_LogEvent(ErrText, EventLogEntryType.Error, 0)
                        Call cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.File, String.Format(ErrText), #1/1/1900#, "",, "",, 0, 0, g_CurRelationId, , , , , 0, "",)
                        Exit Try
                    Else
                        Call cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Message, MELRADEXCommon.EventCategory.File,
                                              String.Format(MELRADEX_Msg(4350), DestUserName, DestServerName & "\" & UserInfo0.lgrui0_name),
                                              #1/1/1900#)
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("User {0} added to group {1}", DestUserName, DestServerName & "\" & UserInfo0.lgrui0_name), True, True)
                        End If
                    End If
                End If
            Next
            Result = True

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            If SourceBufPtr <> IntPtr.Zero Then
                NetApiBufferFree(SourceBufPtr)
            End If
            If DestBufPtr <> IntPtr.Zero Then
                NetApiBufferFree(DestBufPtr)
            End If
            If UserSID <> IntPtr.Zero Then
                cMELRADEX.MELRADEX_MemoryFree(UserSID)
            End If
            If MemberInfo3 <> IntPtr.Zero Then
                cMELRADEX.MELRADEX_MemoryFree(MemberInfo3)
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Result
    End Function

    Private Shared Function CheckLocalGroupMembers(DestAgent As MELRADEXComServiceSetLib.ComServiceItem, DestServer As QuaroTo.MELRADEXServerItem,
                                          SourceAgent As MELRADEXComServiceSetLib.ComServiceItem, SourceServer As QuaroTo.MELRADEXServerItem,
                                          CurrRule As RuleItem, SourceGroupName As String, DestGroupName As String, MergeWithDest As Boolean,
                                          ByRef Flags As MELRADEXEnumLib.MELRADEXEnums.SIDTransform_Flags) As Boolean
        Dim Result As Boolean
        Return Result
    End Function

    ''' <summary>
    ''' Reads a local group's members at level 0 (SIDs only) into an API-allocated buffer returned
    ''' in MembersInfo0, which the caller frees with NetApiBufferFree. TotalMemberCnt receives the
    ''' total member count. ERROR_MORE_DATA (234) is accepted as success, and in that case the
    ''' buffer holds only part of the members.
    ''' </summary>
    Private Shared Function GetLocalGroupMembers(ServerName As String, LocalGroupName As String, ByRef MembersInfo0 As IntPtr, ByRef TotalMemberCnt As Integer) As Boolean
        Dim RoutineId As Integer
        Dim Result As Boolean = False
        Dim Retval As Integer
        Dim EntriesRead As Integer
        Dim PartialHandle As IntPtr
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.GetLocalGroupMembers", -2)

            Retval = NetLocalGroupGetMembers("\\" & ServerName, LocalGroupName, 0, MembersInfo0, MAX_PREFERRED_LENGTH, EntriesRead, TotalMemberCnt, PartialHandle)
            If (Retval <> 0) AndAlso (Retval <> ERROR_MORE_DATA) Then
                Dim ErrText As String = String.Format("GetLocalGroupMembers failure, Server={0}, Group={1}, error={2} ({3})",
                    ServerName, LocalGroupName, NetAPIErrorToString(Retval), Retval.ToString)
                cMELRADEX.MELRADEX_LogEvent(ErrText, EventLogEntryType.Error, 0)
                Call cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.File, String.Format(ErrText), #1/1/1900#, "",, "",, 0, 0, g_CurRelationId, , , , , 0, "",)
            Else
                Result = True
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Replaces the local group's whole membership with the TotalMemberCnt level-0 entries in
    ''' MembersInfo0, so members not listed are removed. The caller keeps ownership of the buffer.
    ''' </summary>
    Private Shared Function SetLocalGroupMembers(ServerName As String, LocalGroupName As String, ByRef MembersInfo0 As IntPtr, ByRef TotalMemberCnt As Integer) As Boolean
        Dim RoutineId As Integer
        Dim Result As Boolean = False
        Dim Retval As Integer

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.SetLocalGroupMembers", -2)
            Retval = NetLocalGroupSetMembers("\\" & ServerName, LocalGroupName, 0, MembersInfo0, TotalMemberCnt)
            If (Retval <> 0) Then
                Dim ErrText As String = String.Format("SetLocalGroupMembers failure, Server={0}, Group={1}, error={2} ({3})",
                    ServerName, LocalGroupName, NetAPIErrorToString(Retval), Retval.ToString)
                cMELRADEX.MELRADEX_LogEvent(ErrText, EventLogEntryType.Error, 0)
                Call cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.File, String.Format(ErrText), #1/1/1900#, "",, "",, 0, 0, g_CurRelationId, , , , , 0, "",)
            Else
                Result = True
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Sets the global groups of UserName from GroupCount level-0 entries in a buffer the caller
    ''' owns. A null or empty ServerName targets this computer. A failure is logged and gives False.
    ''' </summary>
    Private Shared Function SetUserGroups(ServerName As String, UserName As String, buffer As IntPtr, GroupCount As Integer) As Boolean
        Dim RoutineId As Integer
        Dim Result As Boolean = False
        Dim Retval As Integer
        Dim UNCName As String = Nothing
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.SetUserGroups", -2)

            If String.IsNullOrEmpty(ServerName) = False Then
                UNCName = "\\" & ServerName
            End If
            Retval = NetUserSetGroups(UNCName, UserName, 0, buffer, GroupCount)
            If Retval <> 0 Then
                Dim ErrText As String = String.Format("SetUserGroups failure, Server={0}, User={1} error={2} ({3})",
                    UNCName, UserName, NetAPIErrorToString(Retval), Retval)
                cMELRADEX.MELRADEX_LogEvent(ErrText, EventLogEntryType.Error, 0)
                Call cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.File, String.Format(ErrText), #1/1/1900#, "",, "",, 0, 0, -1, , , , , 0, "",)
            Else
                Result = True
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Removes one member, identified by the SID in LGMInfo1, from a local group. A missing group
    ''' name or an invalid SID throws before any NetAPI call, and the Catch logs and rethrows it.
    ''' Only the SID is copied into a level-0 entry, which is all NetLocalGroupDelMembers needs at
    ''' level 0.
    ''' </summary>
    Private Shared Function DeleteLocalGroupMember(ServerName As String, LocalGroupName As String, ByRef LGMInfo1 As LOCALGROUP_MEMBERS_INFO_1) As Boolean
        Dim RoutineId As Integer
        Dim Result As Boolean
        Dim UNCServerName As String = Nothing
        Dim Retval As Integer = 0
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.DeleteLocalGroupMember", -2)

            Result = False
            If ((ServerName IsNot Nothing) AndAlso (ServerName.Length > 0)) Then
                UNCServerName = "\\" & ServerName
            End If
            If (LocalGroupName Is Nothing) OrElse (LocalGroupName.Length < 1) Then
                Throw New Exception("DeleteLocalGroupMember: a local group name was not specified")
            End If
            If (Not IsValidSid(LGMInfo1.lgrmi1_sid)) Then
                Throw New Exception("DeleteLocalGroupMember: member SID is not valid")
            End If

            Dim Members As LOCALGROUP_MEMBERS_INFO_0
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                ' A Nothing UNC name, which the NetAPI treats as this computer, is logged as
                ' "Local".
                Dim TraceMsg As String = String.Format("Issuing NetLocalGroupDelMembers for member {0}, group {1}, on server {2}", LGMInfo1.lgrmi1_name, LocalGroupName, IIf(String.IsNullOrEmpty(UNCServerName), "Local", UNCServerName))
                cMELRADEX.cMELRADEXLog.InsertMsg(TraceMsg, True, True)
            End If

            Members.lgrmi0_sid = LGMInfo1.lgrmi1_sid
            Retval = NetLocalGroupDelMembers(UNCServerName, LocalGroupName, 0, Members, 1)
            If Retval <> 0 Then
                Dim ErrText As String = String.Format("NetLocalGroupDelMembers failure, Server={0}, Group={1} error={2} ({3})",
                    UNCServerName, LocalGroupName, NetAPIErrorToString(Retval), Retval.ToString)
                cMELRADEX.MELRADEX_LogEvent(ErrText, EventLogEntryType.Error, 0)
                Call cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.File, String.Format(ErrText), #1/1/1900#, "",, "",, 0, 0, g_CurRelationId, , , , , 0, "",)
            Else
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("NetLocalGroupDelMembers was successful", True, True)
                End If
                Result = True
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Reads a user's global groups at level 0 into an API-allocated buffer in ptrGroups, which the
    ''' caller frees with NetApiBufferFree. GroupCount receives the number of entries read. With
    ''' MAX_PREFERRED_LENGTH, a successful call returns every entry, so this equals the total.
    ''' </summary>
    Private Shared Function GetUserGroups(ServerName As String, UserName As String, ByRef ptrGroups As IntPtr, ByRef GroupCount As Integer) As Boolean
        Dim RoutineId As Integer
        Dim Result As Boolean
        Dim Retval As Integer
        Dim UNCName As String = Nothing
        Dim totalEntries As Integer = 0
        Result = False  'assume failure
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.GetUserGroups", -2)

            If String.IsNullOrEmpty(ServerName) = False Then
                UNCName = "\\" & ServerName
            End If
            Retval = NetUserGetGroups(UNCName, UserName, 0, ptrGroups, MAX_PREFERRED_LENGTH, GroupCount, totalEntries)
            If Retval <> 0 Then
                Dim ErrText As String = String.Format("GetUserGroups failure, Server={0}, User={1} error={2} ({3})",
                    UNCName, UserName, NetAPIErrorToString(Retval), Retval)
                cMELRADEX.MELRADEX_LogEvent(ErrText, EventLogEntryType.Error, 0)
                Call cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.File, String.Format(ErrText), #1/1/1900#, "",, "",, 0, 0, g_CurRelationId, , , , , 0, "",)
            Else
                Result = True
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Reads a user's USER_INFO record at the given level, and on success the caller owns BuffPtr
    ''' and frees it. On failure or exception, the Finally frees any buffer the API set and zeroes
    ''' BuffPtr, so the caller never receives a pointer to freed memory.
    ''' </summary>
    Private Shared Function GetUserInfo(ServerName As String, UserName As String, level As Integer, ByRef BuffPtr As IntPtr) As Boolean
        Dim RoutineId As Integer
        Dim Result As Boolean
        Dim Retval As Integer
        Dim UNCName As String = Nothing
        Result = False  'assume failure
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.GetUserInfo", -2)

            If String.IsNullOrEmpty(ServerName) = False Then
                UNCName = "\\" & ServerName
            End If
            Retval = NetUserGetInfo(UNCName, UserName, level, BuffPtr)
            If Retval <> 0 Then
                Dim ErrText As String = String.Format("GetUserInfo failure, server={0} User={1}, error={2} ({3})",
                    UNCName, UserName, NetAPIErrorToString(Retval), Retval)
                cMELRADEX.MELRADEX_LogEvent(ErrText, EventLogEntryType.Error, 0)
                Call cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.File, String.Format(ErrText), #1/1/1900#, "",, "",, 0, 0, g_CurRelationId, , , , , 0, "",)
                Exit Try
            Else
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Returned USER_INFO_x structure for level {0}", level), True, True)
                End If

                Result = True
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw   ' Rethrow to preserve the stack details
        Finally
            If (Result = False) Then
                If (BuffPtr <> IntPtr.Zero) Then
                    NetApiBufferFree(BuffPtr)
                    BuffPtr = IntPtr.Zero
                End If
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Reads a local group at level 1 and copies it into GroupInfo1. The API buffer is always freed
    ''' in the Finally, so GroupInfo1 keeps only what PtrToStructure copied out. Errors are logged
    ''' and give False.
    ''' </summary>
    Private Shared Function GetLocalGroupInfo(ServerName As String, GroupName As String, ByRef GroupInfo1 As LOCALGROUP_INFO_1) As Boolean
        Dim RoutineId As Integer
        Dim Result As Boolean
        Dim Retval As Integer
        Dim UNCName As String = Nothing
        Dim BufPtr As IntPtr = IntPtr.Zero
        Result = False  'assume failure
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.GetLocalGroupInfo", -2)

            If String.IsNullOrEmpty(ServerName) = False Then
                UNCName = "\\" & ServerName
            End If
            Retval = NetLocalGroupGetInfo(ServerName, GroupName, 1, BufPtr)
            If Retval = 0 Then
                GroupInfo1 = CType(Marshal.PtrToStructure(BufPtr, GetType(MELRADEXEnumLib.WinAPIs.LOCALGROUP_INFO_1)), MELRADEXEnumLib.WinAPIs.LOCALGROUP_INFO_1)
            Else
                Dim ErrText As String = String.Format("GetUserInfo failure, Server={0}, Group={1}, error={2} ({3})",
                    ServerName, GroupName, NetAPIErrorToString(Retval), Retval)
                cMELRADEX.MELRADEX_LogEvent(ErrText, EventLogEntryType.Error, 0)
                Call cSyncCommon.LogEvent(MELRADEXCommon.EventSeverity.Error, MELRADEXCommon.EventCategory.File, String.Format(ErrText), #1/1/1900#, "",, "",, 0, 0, g_CurRelationId, , , , , 0, "",)
                Exit Try
            End If

            Result = True
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            If BufPtr <> IntPtr.Zero Then
                NetApiBufferFree(BufPtr)
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Result
    End Function

    Private Shared Function CreateUser(SrcServer As QuaroTo.MELRADEXServerItem, DestServer As QuaroTo.MELRADEXServerItem,
                                            CurRule As RuleItem, NewAcctName As String, SourceAcctName As String, ptrTransUserSids As IntPtr,
                                            Flags As MELRADEXEnumLib.MELRADEXEnums.SIDTransform_Flags) As Boolean
        Dim Result As Boolean
        Return Result
    End Function

    ''' <summary>
    ''' Creates local user UserName on TargetServer, or on this computer when TargetServer is
    ''' Nothing, enabled and with "**MPRO**" as its description. The password is the rule's
    ''' MigratedUserPassword decoded by MELRADEXCrypto.Symmetric.TranslateFrom, or a random one from
    ''' CreateRandomPassword when the rule has none. With the force-change flag, the password is
    ''' marked expired so it must be changed at first logon. The result is True only when a user was
    ''' created; an existing account is left as it is and gives False.
    ''' </summary>
    Private Shared Function AddUser(UserName As String, TargetServer As String, CurRule As RuleItem) As Boolean
        Dim RoutineId As Integer
        Dim Result As Boolean
        Dim Context As PrincipalContext = Nothing
        Dim User As UserPrincipal = Nothing
        Dim ServerName As String

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.AddUser", -2)
            Result = False  'assume failure
            ServerName = DorleTra.MachineName.LocalMachine.ComputerName
            If TargetServer IsNot Nothing Then
                ServerName = TargetServer
            End If
            Context = GetServerContext(ServerName)
            User = UserPrincipal.FindByIdentity(Context, UserName)
            If User Is Nothing Then
                Dim pwd As String
                If String.IsNullOrEmpty(CurRule.MigratedUserPassword) Then
                    pwd = CreateRandomPassword()
                Else
                    pwd = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateFrom(CurRule.MigratedUserPassword, 2)
                End If
                User = New UserPrincipal(Context, UserName, pwd, True)
                ' The local reference to the plain password is dropped once the principal holds
                ' it.
                pwd = Nothing
                User.Name = UserName
                User.DisplayName = UserName
                User.Description = "**MPRO**"
                If (CurRule.Flags2 And PTransferRuleFlags.ShareRuleFlag_ForceChangePwdAtNextLogin) <> 0 Then
                    User.ExpirePasswordNow()
                End If
                ' Save is where the account and password are written. If the target machine
                ' rejects the password, Save throws, and the exception is rethrown after logging.
                User.Save()
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Adding user account {0} to {1}", UserName, ServerName), True, True)
                End If
                Result = True
            Else
                'User already exists, do not add it and just leave the already existing 
                'user as is.
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("User account {0} already exists on {1}", UserName, ServerName), True, True)
                End If
            End If
            User.Dispose()

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' 24 random bytes from the cryptographic generator encode to 32 Base64 characters (24 / 3 *
    ''' 4), with no "=" padding because 24 is a multiple of 3. The appended "." makes 33 characters.
    ''' The other characters come from A-Z, a-z, 0-9, "+" and "/".
    ''' </summary>
    Private Shared Function CreateRandomPassword() As String
        Dim RandomBytes As Byte() = New Byte(23) {}
        Using Rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
            Rng.GetBytes(RandomBytes)
        End Using
        Return Convert.ToBase64String(RandomBytes) & "."
    End Function

    ''' <summary>
    ''' Deletes local user UserName from TargetServer, or from this computer when TargetServer is
    ''' Nothing. The result is True only when an account was found and deleted, and a missing
    ''' account is just logged.
    ''' </summary>
    Private Shared Function DeleteUser(UserName As String, TargetServer As String) As Boolean
        Dim RoutineId As Integer
        Dim Result As Boolean
        Dim User As UserPrincipal = Nothing
        Dim ServerName As String

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.DeleteUser", -2)
            Result = False  'assume failure
            ServerName = DorleTra.MachineName.LocalMachine.ComputerName
            If TargetServer IsNot Nothing Then
                ServerName = TargetServer
            End If
            User = UserPrincipal.FindByIdentity(GetServerContext(ServerName), UserName)
            If User IsNot Nothing Then
                User.Delete()
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Deleting user account {0} from {1}", UserName, ServerName), True, True)
                End If
                Result = True
            Else
                'User does not exist
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("User account {0} does not exist on {1}", UserName, ServerName), True, True)
                End If
            End If
            If User IsNot Nothing Then
                User.Dispose()
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Turns a NetAPI or Win32 status into text for logs. The listed codes give fixed names, for
    ''' example 2221 gives "NERR_UserNotFound". Any other code goes to MELRADEX_ErrAttach, and its
    ''' MELRADEXErr_Description is used, or "ERROR_UNKNOWN" when that is empty. An exception makes
    ''' the exception text the result.
    ''' </summary>
    Friend Shared Function NetAPIErrorToString(NetRet As Integer) As String
        Dim RoutineId As Integer
        Dim Result As String = "unknown"

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.NetAPIErrorToString", -2)

            Select Case NetRet
                Case ERROR_ACCESS_DENIED          ' (5) 
                    Result = "ERROR_ACCESSED_DENIED"
                Case ERROR_INVALID_PARAMETER          ' (87) 
                    Result = "ERROR_INVALID_PARAMETER"
                Case ERROR_INVALID_NAME          ' (123) 
                    Result = "ERROR_INVALID_NAME"
                Case NERR_NetNotStarted          ' (2102) 
                    Result = "NERR_NetNotStarted"
                Case NERR_RemoteOnly          ' (2106) 
                    Result = "NERR_RemoteOnly"
                Case NERR_ServerNotStarted          ' (2114) 
                    Result = "NERR_ServerNotStarted"
                Case NERR_DuplicateShare          ' (2118) 
                    Result = "NERR_DuplicateShare"
                Case NERR_BufTooSmall          ' (2123) 
                    Result = "NERR_BufTooSmall"
                Case NERR_RemoteErr          ' (2127) 
                    Result = "NERR_RemoteErr"
                Case NERR_WkstaNotStarted          ' (2138) 
                    Result = "NERR_WkstaNotStarted"
                Case NERR_BadTransactConfig          ' (2141) 
                    Result = "NERR_BadTransactConfig"
                Case NERR_UserNotFound          ' (2221)
                    Result = "NERR_UserNotFound"
                Case NERR_UserExists          ' (2224)
                    Result = "NERR_UserExists"
                Case NERR_PasswordTooShort          ' (2245)
                    Result = "NERR_PasswordTooShort"
                Case NERR_NetNameNotFound          ' (2310)
                    Result = "NERR_NetNameNotFound"
                Case NERR_InvalidComputer          ' (2351)
                    Result = "NERR_InvalidComputer"
                Case Else
                    ' MELRADEX_ErrAttach is called to fill MELRADEXErr_Description for NetRet, and
                    ' the description is read right after the call.
                    cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, NetRet)
                    If Len(cMELRADEX.MELRADEXErr_Description) = 0 Then
                        Result = "ERROR_UNKNOWN"
                    Else
                        Result = cMELRADEX.MELRADEXErr_Description
                    End If
            End Select
        Catch ex As Exception
            Dim ErrText As String = String.Format("NetAPIErrorToString exception: {0}", ex.ToString)
            cMELRADEX.MELRADEX_LogEvent(ErrText, EventLogEntryType.Error, 0)
            Result = ErrText
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' CompareShare and MigrateShare pass the source share's parsed descriptor here. On True they
    ''' use the descriptor returned in ptrModSecurityDesc, and on False they stop processing that
    ''' share.
    ''' </summary>
    Friend Shared Function TranslateSecurity(DestAgent As MELRADEXComServiceSetLib.ComServiceItem, DestServer As QuaroTo.MELRADEXServerItem,
                                      SourceAgent As MELRADEXComServiceSetLib.ComServiceItem, SourceServer As QuaroTo.MELRADEXServerItem,
                                      CurrRule As RuleItem,
                                      ptrSourceSecurityDesc As CommonSecurityDescriptor,
                                      ByRef ptrModSecurityDesc As CommonSecurityDescriptor, ByRef LenNewDescriptor As Integer,
                                      ByRef Flags As MELRADEXEnumLib.MELRADEXEnums.SIDTransform_Flags) As Boolean
        Dim Result As Boolean
        Dim RoutineId As Integer

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.TranslateSecurity", -2)

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Result
    End Function

    Private Shared Function CheckAndCreateAccounts(DestAgent As MELRADEXComServiceSetLib.ComServiceItem, DestServer As QuaroTo.MELRADEXServerItem,
                                    SourceAgent As MELRADEXComServiceSetLib.ComServiceItem, SourceServer As QuaroTo.MELRADEXServerItem,
                                    CurrRule As RuleItem, ptrTransSIDs As IntPtr,
                                                   ByRef Flags As MELRADEXEnumLib.MELRADEXEnums.SIDTransform_Flags) As Boolean
        Dim Result As Boolean


        Return Result
    End Function

    Private Shared Sub TraceSIDList(ptrSIDs As IntPtr)
        If cMELRADEX.cMELRADEXLog.LogIsActive Then
        End If
    End Sub

    ''' <summary>
    ''' Expands %NAME% environment references in Path, splits the result into PathParts through
    ''' MELRADEX_SplitPath, and fills in ServerName with this computer's name when the path carries
    ''' none. The result is True on success. An exception, for example from a Nothing Path, is
    ''' logged and gives False, and the callers in this class ignore the result.
    ''' </summary>
    Private Shared Function ParsePath(Path As String,
                                      ByRef PathParts As MELRADEXCommon.MELRADEXPathParts,
                                      Optional ParseOptions As MELRADEXCommon.PathPartFlags = MELRADEXCommon.PathPartFlags.None,
                                      Optional ConvertToUNC As Boolean = False) As Boolean

        Dim RoutineId As Integer
        Dim ParseDrive As Boolean = True
        Dim Result As Boolean = False
        Dim WorkPath As String = ""
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.ParsePath", -2)

            If Path.Contains("%") Then
                Dim EnvString As Boolean = False
                Dim SplitString As String = ""
                For Each CurrentChar As Char In Path
                    If CurrentChar = "%" Then
                        ' ParseDrive is always True, so the Xor simply toggles between collecting
                        ' a variable name and copying text. For example, "%TEMP%\x" yields TEMP's
                        ' value followed by "\x". An undefined variable is dropped along with its
                        ' % signs, and an unpaired % swallows the rest of the path, so "C:\a%b"
                        ' becomes "C:\a".
                        EnvString = EnvString Xor ParseDrive
                        If EnvString = False Then
                            If SplitString.Count > 0 Then
                                Dim EnvPath As String = Environment.GetEnvironmentVariable(SplitString)
                                If EnvPath IsNot Nothing Then
                                    WorkPath &= EnvPath
                                End If
                            End If
                            SplitString = ""
                        End If
                    Else
                        If EnvString = True Then
                            SplitString &= CurrentChar.ToString
                        Else
                            WorkPath &= CurrentChar.ToString
                        End If
                    End If
                Next
            Else
                WorkPath = Path
            End If
            Call cMELRADEX.MELRADEX_SplitPath(WorkPath, PathParts, ParseOptions, True, False, ConvertToUNC, False, False)
            ' A path with no server part, such as "D:\Data", ends up with this computer's name as
            ' ServerName.
            If PathParts.ServerName Is Nothing OrElse PathParts.ServerName = "" Then
                ' No server in the path, so use the local machine.
                PathParts.ServerName = DorleTra.MachineName.LocalMachine.ComputerName
            End If
            Result = True
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try


        Return Result
    End Function

    ''' <summary>
    ''' Compares the owner, DACL and SACL of two descriptors, each only when its bit is set in
    ''' CompareOptions. A part not requested counts as matching, so the result is True only when
    ''' every requested part matches. When both sides lack a part it is a match; when only one side
    ''' lacks it, a mismatch. A Nothing descriptor or an exception gives False, and the reasons
    ''' collected in LogText are written in the Finally.
    ''' </summary>
    Private Shared Function CompareSecurityDescriptors(SecDesc1 As CommonSecurityDescriptor, SecDesc2 As CommonSecurityDescriptor,
                                                       CompareOptions As MELRADEXEnumLib.WinAPIs.SECURITY_INFORMATION) As Boolean
        Dim RoutineId As Integer
        Dim Result As Boolean
        Dim OwnersMatch As Boolean = False
        Dim DAclMatch As Boolean = False
        Dim SAclMatch As Boolean = False
        Dim LogText As String = ""

        Result = False          ' assume failure
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.CompareSecurityDescriptors", -2)
            If (SecDesc1 Is Nothing) OrElse (SecDesc2 Is Nothing) Then
                Return Result
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg("Security Descriptor: " & SecDesc1.ToString(), True, True)
                cMELRADEX.cMELRADEXLog.InsertMsg("Security Descriptor: " & SecDesc2.ToString(), True, True)
            End If

            ' First make sure the Owners are the same
            If CompareOptions.HasFlag(WinAPIs.SECURITY_INFORMATION.OWNER_SECURITY_INFORMATION) Then
                If (SecDesc1.Owner Is Nothing) OrElse (SecDesc2.Owner Is Nothing) Then
                    If (SecDesc1.Owner Is Nothing) AndAlso (SecDesc2.Owner Is Nothing) Then
                        OwnersMatch = True
                        LogText = LogText & " Owners match as missing;"
                    Else
                        LogText = LogText & " One owner missing;"
                    End If
                Else
                    ' An owner that is not an account SID is only noted in the log and does not
                    ' affect whether the owners match.
                    If (SecDesc1.Owner IsNot Nothing) AndAlso (SecDesc1.Owner.IsAccountSid = False) Then
                        LogText = LogText & " Invalid SID (1);"
                    End If
                    If (SecDesc2.Owner IsNot Nothing) AndAlso (SecDesc2.Owner.IsAccountSid = False) Then
                        LogText = LogText & " Invalid SID (2);"
                    End If
                    If (SecDesc1.Owner IsNot Nothing) AndAlso (SecDesc2.Owner IsNot Nothing) Then
                        ' SecurityIdentifier equality compares SID values, so the same account on
                        ' both sides matches even though the descriptors were parsed separately.
                        If SecDesc1.Owner.Equals(SecDesc2.Owner) Then
                            OwnersMatch = True
                            LogText = LogText & " Owner matches;"
                        Else
                            LogText = LogText & " Owners are unequal;"
                        End If
                    End If
                End If
            Else
                OwnersMatch = True
            End If

            'Now compare DACLs
            If CompareOptions.HasFlag(WinAPIs.SECURITY_INFORMATION.DACL_SECURITY_INFORMATION) Then
                If (SecDesc1.DiscretionaryAcl Is Nothing) OrElse (SecDesc2.DiscretionaryAcl Is Nothing) Then
                    If (SecDesc1.DiscretionaryAcl Is Nothing) AndAlso (SecDesc2.DiscretionaryAcl Is Nothing) Then
                        DAclMatch = True
                        LogText = LogText & " DACLs match as missing;"
                    Else
                        LogText = LogText & " One DACL missing;"
                    End If
                Else
                    DAclMatch = CompareACLs(SecDesc1.DiscretionaryAcl, SecDesc2.DiscretionaryAcl)
                    If DAclMatch = True Then
                        LogText = LogText & " Permissions match;"
                    Else
                        LogText = LogText & " Permissions unequal;"
                    End If
                End If
            Else
                DAclMatch = True
            End If

            If CompareOptions.HasFlag(WinAPIs.SECURITY_INFORMATION.SACL_SECURITY_INFORMATION) Then
                'Now compare SACLs
                If (SecDesc1.SystemAcl Is Nothing) OrElse (SecDesc2.SystemAcl Is Nothing) Then
                    If (SecDesc1.SystemAcl Is Nothing) AndAlso (SecDesc2.SystemAcl Is Nothing) Then
                        SAclMatch = True
                        LogText = LogText & " SACLs match as missing;"
                    Else
                        LogText = LogText & " One SACL missing;"
                    End If
                Else
                    SAclMatch = CompareACLs(SecDesc1.SystemAcl, SecDesc2.SystemAcl)
                    If SAclMatch = True Then
                        LogText = LogText & " Auditing match;"
                    Else
                        LogText = LogText & " Auditing unequal;"
                    End If
                End If
            Else
                SAclMatch = True
            End If

            ' If there were no discretionary ACLs in both SDs then we still consider them equal.
            If OwnersMatch AndAlso DAclMatch AndAlso SAclMatch Then
                Result = True
            End If
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
        Finally
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                LogText = LogText & " Return value=" & Result.ToString()
                cMELRADEX.cMELRADEXLog.InsertMsg(LogText, True, True)
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Result
    End Function


    ''' <summary>
    ''' Treats each ACL's explicit ACEs as a set. Every non-inherited ACE on one side must have an
    ''' equal non-inherited ACE on the other, with the same flags and type and passing Equals, in
    ''' any order. Inherited ACEs are not matched one by one; both lists must have some or both must
    ''' have none. So {A, B} with an inherited C fails against {B, A}, while {A, A} passes against
    ''' {A} because duplicates are not counted.
    ''' </summary>
    Private Shared Function CompareACLs(ACL1 As CommonAcl, ACL2 As CommonAcl) As Boolean
        Dim RoutineId As Integer
        Dim Result As Boolean
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim Ace1 As GenericAce = Nothing
        Dim Ace2 As GenericAce = Nothing
        Dim Found As Boolean = False
        Dim SourceInherited As Boolean = False
        Dim DestInherited As Boolean = False

        Result = False
        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.CompareACLs", -2)
            ' One list Nothing and the other not gives False, while both Nothing gives True.
            If ((ACL1 Is Nothing) AndAlso (ACL2 IsNot Nothing)) OrElse ((ACL1 IsNot Nothing) AndAlso (ACL2 Is Nothing)) Then
                Exit Try
            End If
            If (ACL1 Is Nothing) AndAlso (ACL2 Is Nothing) Then
                Result = True
                Exit Try
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg("ACL: " & ACL1.ToString(), True, True)
                cMELRADEX.cMELRADEXLog.InsertMsg("ACL: " & ACL2.ToString(), True, True)
            End If

            ' Make sure all non-inherited ACEs in the first list is in the second
            For i = 0 To ACL1.Count - 1
                Ace1 = ACL1(i)
                If Ace1.IsInherited = False Then
                    Found = False
                    For j = 0 To ACL2.Count - 1
                        Ace2 = ACL2(j)
                        ' AndAlso stops at the first failing test, so Equals runs only for ACEs
                        ' whose flags and type already agree.
                        If (Ace2.IsInherited = False) AndAlso (Ace1.AceFlags = Ace2.AceFlags) AndAlso (Ace1.AceType = Ace2.AceType) AndAlso (Ace1.Equals(Ace2)) Then
                            Found = True
                            Exit For
                        End If

                    Next
                    If Found = False Then
                        Exit Try
                    End If
                Else
                    SourceInherited = True
                End If
            Next

            'Find any non-inherited destination ACEs missing from the first list
            For j = 0 To ACL2.Count - 1
                ' The reverse pass catches explicit ACEs that appear only in the second list,
                ' which the first pass cannot detect.
                Ace2 = ACL2(j)
                If Ace2.IsInherited = False Then
                    Found = False
                    For i = 0 To ACL1.Count - 1
                        Ace1 = ACL1(i)
                        If (Ace1.IsInherited = False) AndAlso (Ace2.AceFlags = Ace1.AceFlags) AndAlso (Ace2.AceType = Ace1.AceType) AndAlso (Ace2.Equals(Ace1)) Then
                            Found = True
                            Exit For
                        End If
                    Next
                    If Found = False Then
                        Exit Try
                    End If
                Else
                    DestInherited = True
                End If
            Next
            ' Equal explicit sets still fail when only one list has inherited entries.
            If SourceInherited = DestInherited Then
                Result = True
            End If

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
        Finally
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg("Return value=" & Result.ToString(), True, True)
            End If
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try


        Return Result
    End Function

    ''' <summary>
    ''' Returns the single PrincipalContext cached in the Shared field g_ServerContext for a
    ''' machine, creating it on first use. A Nothing or empty ServerName means this computer. A
    ''' request for another server, with names compared ignoring case, disposes the cached context
    ''' and opens a new one. A context returned earlier must therefore not be used after a call for
    ''' a different server, which is why CopyLocalGroup opens its destination context itself.
    ''' Destructor disposes and clears the same field.
    ''' </summary>
    Private Shared Function GetServerContext(ServerName As String) As PrincipalContext
        Dim RoutineId As Integer
        Dim Result As PrincipalContext
        Dim ContextServerName As String = Nothing

        Try
            RoutineId = cMELRADEX.MELRADEX_RoutinePush("MigratePro.GetServerContext", -2)
            ContextServerName = DorleTra.MachineName.LocalMachine.ComputerName
            If (ServerName IsNot Nothing) AndAlso (ServerName.Length > 0) Then
                ContextServerName = ServerName
            End If
            If g_ServerContext Is Nothing Then
                g_ServerContext = New PrincipalContext(ContextType.Machine, ContextServerName)
            ElseIf String.Compare(ContextServerName, g_ServerContext.Name, True) <> 0 Then
                ' The cached context is for another server, so replace it.
                g_ServerContext.Dispose()
                g_ServerContext = Nothing
                g_ServerContext = New PrincipalContext(ContextType.Machine, ContextServerName)
            End If
            Result = g_ServerContext

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex)
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(RoutineId)
        End Try

        Return Result
    End Function


End Class
