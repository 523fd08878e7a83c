#Region "Imports statements"

Imports System.Data
Imports System.Data.SqlClient
Imports System.DirectoryServices
Imports System.Runtime.InteropServices
Imports SyncCommonLib
Imports MELRADEXCrypto = MELRADEXLicenseLib4.MELRADEXCrypto
Imports MELRADEXEnums = MELRADEXEnumLib.MELRADEXEnums
Imports MELRADEXException = DorleTra.MELRADEXException
Imports MELRADEXDB = SyncDBLib
Imports MELRADEXDBTables = SyncDBLib.DBTables
Imports MELRADEXMsgManager = MELRADEXMsgManager4
Imports MELRADEXWinAPIs = MELRADEXEnumLib.WinAPIs
Imports System.Security.Principal
Imports MELRADEXCommon = DorleTra.MELRADEXCommon
Imports EXE_IDS = DorleTra.MELRADEXCommon.MELRADEXProgramIds
Imports MELRADEXComputerInfo = DorleTra.MachineName

#End Region

Public Class SyncObjSecurity
    Implements IDisposable

#Region "Private data"

    Private Const ModuleName As String = "SyncObjSecurity"
    ' Used to lock update access to shared static data
    Private m_LockShared As New System.Threading.Mutex(False)
    Private cSyncCommon As SyncCommon
    Private cSyncDBAccess As MELRADEXDB.SyncDBAccess

#End Region

#Region "Private routines"

    Private disposedValue As Boolean 'To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) below.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "Public routines"

    '   PUBLIC FUNCTION: EffectiveRights()
    '
    '   DETAILS:    Finds all security records that match the current user/pc. Compares group permission
    '               matches in cache, with our new current groups. If the same, use cache. This cache design
    '               works well if a folder only has one path (or even two) to access a folder.
    '
    '   NOTES:      If you use RelationId or ScheduleId not equal to 0, then you want to search if a
    '               record for that exists (using 0 for Desktop Folder), and if not, get the record above
    '               this node.
    '
    ' (230798) Added Permissions and knockout permissions into one integer with knockout in high-order word 
    ' (at offset 16).  As we are searching up tree, accumulate knockout permissions.
    ' (231798) Rewrote so we find best fit, best fit in scheduleId, relationId, FolderID, SPIUser, order
    ' (250898) Wrote own algorithm as SQL was too complicated with parameters
    Public Function EffectiveRights(ByVal FolderId As Integer, ByVal ScheduleId As Integer, ByVal RelationId As Integer, _
                                    ByVal SecurityTbl As MELRADEXDBTables.SecurityDataTable, ByVal Inherit As Boolean, Optional ByVal GroupString As String = Nothing) As MELRADEXEnums.PermissionGrantedFlags
        Static m_LastEffectiveRightsGroupString As String = ""
        Static m_LastEffectiveRightsScheduleId As Integer
        Static m_LastEffectiveRightsRelationId As Integer
        Static m_LastEffectiveRightsFolderId As Integer
        Static m_LastEffectiveRightsInherit As Boolean
        Static m_LastEffectiveRightsTable As MELRADEXDBTables.SecurityDataTable
        Static m_LastEffectiveRights As MELRADEXEnums.PermissionGrantedFlags
        Dim MELRADEXProcId As Integer
        Dim SecurityView As DataView = Nothing
        Dim drv As DataRowView
        Dim KnockoutPermissions As MELRADEXEnums.PermissionGrantedFlags
        Dim PermString As New System.Text.StringBuilder(512)    ' 512 chars on stack pointer, b/c
        ' 256 SPI users for a profile x 2
        Dim GroupBuildStr As String
        Dim sr As MELRADEXDBTables.SecurityRow
        Dim groupName As String = ""
        Dim groupDomain As String = ""

        ' KeepSecurityIfOwner added 120301. This optimizes code w/o changing our logic.
        ' Rules: If we are given a relation Id, and our run is for ComputerId = 0, then
        ' we want to check if a record is present for that relation, and ignor any
        ' scheduleid data we find was not to be considered.  Otherwise if not found, we will
        ' want to find the first one sent to EffectiveRights().
        ' If ScheduleId is non zero, we will want to ignore relationId's in the records we find.
        ' Otherwise, if not found, will want to find the parent above RelationId or DesktopId.

        EffectiveRights = 0
        Try
            MELRADEXProcId = MELRADEXMsgManager.cMELRADEX.MELRADEX_RoutinePush("SyncObjSecurity.EffectiveRights", -2)

            ' Get default values
            If GroupString Is Nothing Then
                ' We want to load this into a static string, to avoid loading an array for each call
                GroupBuildStr = GetUserGroups() & ","
            Else
                GroupBuildStr = GroupString & ","
            End If
            If Len(GroupBuildStr) = 0 Then GroupBuildStr = "'<NoGroup>'"
            GroupBuildStr = GroupBuildStr.ToLower()

            ' Wait for access to the data.
            m_LockShared.WaitOne()

            ' Use cached value if possible
            If GroupBuildStr = m_LastEffectiveRightsGroupString AndAlso _
                RelationId = m_LastEffectiveRightsRelationId AndAlso _
                ScheduleId = m_LastEffectiveRightsScheduleId AndAlso _
                FolderId = m_LastEffectiveRightsFolderId AndAlso _
                Inherit = m_LastEffectiveRightsInherit AndAlso _
                SecurityTbl Is m_LastEffectiveRightsTable AndAlso _
                m_LastEffectiveRights <> 0 Then
                EffectiveRights = m_LastEffectiveRights
                Exit Try
            End If

            m_LastEffectiveRightsGroupString = GroupBuildStr
            m_LastEffectiveRightsFolderId = FolderId
            m_LastEffectiveRightsScheduleId = ScheduleId
            m_LastEffectiveRightsRelationId = RelationId
            m_LastEffectiveRightsInherit = Inherit
            m_LastEffectiveRightsTable = SecurityTbl

            SecurityView = New DataView(SecurityTbl)

            ' If Inherit, then read from the computer folder up.
            If Inherit AndAlso (ScheduleId <> 0 OrElse RelationId <> 0) Then
                'Only check here if one of the other keys is not zero (See comments above)

                ' First, build group strings and knockout strings, from root down
                PermString.Append("ScheduleID = 0 AND RelationId = 0")
                PermString.Append(" AND DeskTopFolderId=" & CStr(FolderId))
                SecurityView.RowFilter = PermString.ToString
                PermString.Remove(0, PermString.Length)
                For Each drv In SecurityView

                    sr = drv.Row
                    ' get groupName and domain
                    Dim indDomainSeparator As Integer = sr.GroupName.IndexOf("/")
                    If indDomainSeparator <> -1 Then
                        groupDomain = sr.GroupName.Substring(0, indDomainSeparator)
                        groupName = sr.GroupName.Substring(indDomainSeparator + 1)
                    Else
                        groupDomain = ""
                        groupName = sr.GroupName
                    End If
                    ' if we have a sid, use it
                    Dim groupSID As String = sr.SID.Split("|".ToCharArray)(0)

                    ' we need to match  GroupName or SID.  if sid is known, return the groupName + "<sid>" in GroupBuildStr
                    Dim userGroupString As String = String.Format("{0},", sr.GroupName.ToLower())
                    Dim userSIDString As String = String.Format("{0}/{{{1}}},", groupDomain.ToLower(), groupSID.ToLower())
                    If GroupBuildStr.Contains(userGroupString) OrElse _
                               GroupBuildStr.Contains(userSIDString) Then
                        With sr
                            If RelationId = 0 Then
                                ' Add Security Inheriting from top of tree
                                If (.Permissions And 32) Then EffectiveRights = EffectiveRights Or 32
                                If (.Permissions And 16) Then EffectiveRights = EffectiveRights Or 16
                                If (.Permissions And 1024) Then KnockoutPermissions = KnockoutPermissions Or 16
                                If (.Permissions And 2048) Then KnockoutPermissions = KnockoutPermissions Or 32
                            End If
                            ' Note, 256 in database shifts down to 4 here... for view knockout.
                            ' Note, 64 in database shifts down to 1 here... for deletes knockout.
                            ' Note, 128 in database shifts down to 2 here... for rename knockout.
                            ' Note, 512 in database shifts down to 8 here... for list the hard way
                            If (.Permissions And 4) Then EffectiveRights = EffectiveRights Or 4
                            If (drv("Permissions") And 1) Then EffectiveRights = EffectiveRights Or 1
                            If (.Permissions And 2) Then EffectiveRights = EffectiveRights Or 2
                            If (.Permissions And 8) Then EffectiveRights = EffectiveRights Or 8

                            If (.Permissions And 256) Then KnockoutPermissions = KnockoutPermissions Or 4
                            If (.Permissions And 64) Then KnockoutPermissions = KnockoutPermissions Or 1
                            If (.Permissions And 128) Then KnockoutPermissions = KnockoutPermissions Or 2
                            If (.Permissions And 512) Then KnockoutPermissions = KnockoutPermissions Or 8
                        End With
                    End If
                Next
                ' Now, remove all permissions knocked out!
                EffectiveRights = EffectiveRights And (Not KnockoutPermissions)
            End If

            ' Now read front end collection (for desktop now, or for schedule and relation Id's later)
            If RelationId <> 0 Then
                PermString.Append(" RelationId = " & RelationId)
                PermString.Append(" AND ScheduleId=0 AND DesktopFolderId=0")
            ElseIf ScheduleId <> 0 Then
                PermString.Append(" ScheduleID = " & ScheduleId)
                PermString.Append(" AND RelationId=0 AND DesktopFolderId=0")
            Else
                ' We are in the desktop
                PermString.Append(" DeskTopFolderId=" & CStr(FolderId))
                PermString.Append(" AND ScheduleID = 0 AND RelationId = 0")
            End If
            SecurityView.RowFilter = PermString.ToString

            For Each drv In SecurityView
                sr = drv.Row
                ' get groupName and domain
                Dim indDomainSeparator As Integer = sr.GroupName.IndexOf("/")
                If indDomainSeparator <> -1 Then
                    groupDomain = sr.GroupName.Substring(0, indDomainSeparator)
                    groupName = sr.GroupName.Substring(indDomainSeparator + 1)
                Else
                    groupDomain = ""
                    groupName = sr.GroupName
                End If
                ' if we have a sid, use it
                Dim groupSID As String = sr.SID.Split("|".ToCharArray)(0)

                Dim userGroupString As String = String.Format("{0},", sr.GroupName.ToLower())
                Dim userSIDString As String = String.Format("{0}/{{{1}}},", groupDomain.ToLower(), groupSID.ToLower())
                If GroupBuildStr.Contains(userGroupString) OrElse _
                               GroupBuildStr.Contains(userSIDString) Then
                    With sr
                        ' Most nodes will allow all these values to be passed through (16,32 are inherited)
                        If RelationId = 0 Then
                            ' Add Security Inheriting from top of tree
                            If (.Permissions And 32) Then EffectiveRights = EffectiveRights Or 32
                            If (.Permissions And 16) Then EffectiveRights = EffectiveRights Or 16
                            If (.Permissions And 1024) Then KnockoutPermissions = KnockoutPermissions Or 16
                            If (.Permissions And 2048) Then KnockoutPermissions = KnockoutPermissions Or 32
                        End If
                        If (.Permissions And 4) Then EffectiveRights = EffectiveRights Or 4
                        If (.Permissions And 1) Then EffectiveRights = EffectiveRights Or 1
                        If (.Permissions And 2) Then EffectiveRights = EffectiveRights Or 2
                        If (.Permissions And 8) Then EffectiveRights = EffectiveRights Or 8
                        If (.Permissions And 256) Then KnockoutPermissions = KnockoutPermissions Or 4
                        If (.Permissions And 64) Then KnockoutPermissions = KnockoutPermissions Or 1
                        If (.Permissions And 128) Then KnockoutPermissions = KnockoutPermissions Or 2
                        If (.Permissions And 512) Then KnockoutPermissions = KnockoutPermissions Or 8
                    End With
                End If
            Next


            ' Now, remove all permissions knocked out!
            EffectiveRights = EffectiveRights And (Not KnockoutPermissions)

            If (EffectiveRights And MELRADEXEnums.PermissionGrantedFlags.FullControl) <> 0 Then
                ' full control grants all rights
                EffectiveRights = 63
            End If
        Catch ex As Exception
            MELRADEXMsgManager.MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            If Not (SecurityView Is Nothing) Then SecurityView.Dispose()
            SecurityView = Nothing
            m_LastEffectiveRights = EffectiveRights
            If MELRADEXMsgManager.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("EffectiveRights={0}, FolderId={1}, ScheduleId={2}, RelationId={3}", _
            EffectiveRights.ToString, FolderId, ScheduleId, RelationId), True, True)
            m_LockShared.ReleaseMutex()
            MELRADEXMsgManager.cMELRADEX.MELRADEX_RoutinePop(MELRADEXProcId)
        End Try
    End Function

    Public Sub JobPermissions(ByVal FolderId As Integer, ByVal ScheduleId As Integer, ByVal RelationId As Integer, _
                                ByRef PermissionGroups As String(), ByRef PermissionsGranted As MELRADEXEnums.PermissionGrantedFlags(), _
                                    ByVal SecurityTbl As MELRADEXDBTables.SecurityDataTable)
        Dim MELRADEXProcId As Integer
        Dim SecurityView As DataView = Nothing
        Dim drv As DataRowView
        Dim groupName As String = String.Empty
        Dim groupDomain As String = String.Empty

        ' get the group permission for the current selected folder
        Try
            MELRADEXProcId = MELRADEXMsgManager.cMELRADEX.MELRADEX_RoutinePush("SyncObjSecurity.JobPermissions", -2)

            m_LockShared.WaitOne()

            SecurityView = New DataView(SecurityTbl)
            Dim groupPerms As New Dictionary(Of String, MELRADEXEnums.PermissionGrantedFlags)()
            Dim PermString As New System.Text.StringBuilder(512)    ' 512 chars on stack pointer, b/c
            PermString.Append("ScheduleID = 0 AND RelationId = 0")
            PermString.Append(" AND DeskTopFolderId=" & CStr(FolderId))
            SecurityView.RowFilter = PermString.ToString
            PermString.Remove(0, PermString.Length)
            For Each drv In SecurityView
                Dim sr As MELRADEXDBTables.SecurityRow = drv.Row

                ' get groupName and domain
                Dim groupFull As String = sr.GroupName.ToUpperInvariant()
                Dim indDomainSeparator As Integer = groupFull.IndexOf("/")
                If indDomainSeparator <> -1 Then
                    groupDomain = groupFull.Substring(0, indDomainSeparator).ToUpperInvariant()
                Else
                    groupDomain = ""
                End If
                ' if we have a sid, use it
                Dim groupSID As String = sr.SID.Split("|".ToCharArray)(0).ToUpperInvariant()

                Dim permGroup As MELRADEXEnums.PermissionGrantedFlags = sr.Permissions
                If (permGroup And MELRADEXEnums.PermissionGrantedFlags.FullControl) <> 0 Then
                    permGroup = 63
                End If
                ' push group name
                If Not groupPerms.ContainsKey(groupFull) Then
                    groupPerms.Add(groupFull, permGroup)
                End If
                ' push group sid
                Dim groupSidKey As String = String.Format("{0}/{{{1}}}", groupDomain, groupSID)
                If Not groupPerms.ContainsKey(groupSidKey) Then
                    groupPerms.Add(groupSidKey, permGroup)
                End If
            Next

            ' now complete the schedule/relation id permissions
            If ScheduleId <> 0 Then
                PermString.Append(" ScheduleID = " & ScheduleId)
                PermString.Append(" AND RelationId=0 AND DesktopFolderId=0")
            ElseIf RelationId <> 0 Then
                PermString.Append(" RelationId = " & RelationId)
                PermString.Append(" AND ScheduleId=0 AND DesktopFolderId=0")
            Else : GoTo move_data
            End If
            SecurityView.RowFilter = PermString.ToString

            For Each drv In SecurityView
                Dim sr As MELRADEXDBTables.SecurityRow = drv.Row

                ' get groupName and domain
                Dim groupFull As String = sr.GroupName.ToUpperInvariant()
                Dim indDomainSeparator As Integer = groupFull.IndexOf("/")
                If indDomainSeparator <> -1 Then
                    groupDomain = groupFull.Substring(0, indDomainSeparator).ToUpperInvariant()
                Else
                    groupDomain = ""
                End If
                ' if we have a sid, use it
                Dim groupSID As String = sr.SID.Split("|".ToCharArray)(0).ToUpperInvariant()

                Dim permGroup As MELRADEXEnums.PermissionGrantedFlags = sr.Permissions
                If (permGroup And MELRADEXEnums.PermissionGrantedFlags.FullControl) <> 0 Then
                    permGroup = 63
                End If
                ' push group name
                If Not groupPerms.ContainsKey(groupFull) Then
                    groupPerms.Add(groupFull, permGroup)
                End If
                ' push group sid
                Dim groupSidKey As String = String.Format("{0}/{{{1}}}", groupDomain, groupSID)
                If Not groupPerms.ContainsKey(groupSidKey) Then
                    groupPerms.Add(groupSidKey, permGroup)
                End If
            Next
move_data:  ' move data to output variables
            PermissionGroups = groupPerms.Keys.ToArray()
            PermissionsGranted = groupPerms.Values.ToArray()

        Catch ex As Exception
            MELRADEXMsgManager.MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            If Not (SecurityView Is Nothing) Then SecurityView.Dispose()
            SecurityView = Nothing
            m_LockShared.ReleaseMutex()
            MELRADEXMsgManager.cMELRADEX.MELRADEX_RoutinePop(MELRADEXProcId)
        End Try

    End Sub

    '   PUBLIC FUNCTION: BuildDefaultSecurity()
    '
    '   DETAILS:    Build default security for fixed directories
    '
    '   PARAMETERS: [None.]
    '
    '   RETURN:     [None.]
    '
    '   NOTES:      cSync.cSyncDBAccess must be set with the database to access
    '
    Public Sub BuildDefaultSecurity()
        Dim MELRADEXProcId As Integer = MELRADEXMsgManager.cMELRADEX.MELRADEX_RoutinePush("SyncObjSecurity.BuildDefaultSecurity", -2)

        Try
            ' Load security table into memory
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Security, True, False, "")

            ' Process Computers folder
            Dim ComputerFolderId As Integer = cSyncDBAccess.ControlValueGet("ComputerFolderId", -9)
            Dim ComputerFolder As MELRADEXDBTables.DesktopFoldersRow = cSyncDBAccess.Tables.DesktopFolders.NewDesktopFoldersRow
            ComputerFolder.DesktopFolderId = ComputerFolderId
            ComputerFolder.Flags = 0
            ComputerFolder.FolderDescription = "This node contains the list of Servers and Workstations that are available."
            ComputerFolder.FolderName = "Computers"
            ComputerFolder.AlterDate = Date.UtcNow
            ComputerFolder.AlterUser = System.Environment.UserDomainName & "\" & System.Environment.UserName
            ' Initialize next security ID 
            ComputerFolder.NextSecurityId = 1
            Dim srMax As MELRADEXDBTables.SecurityRow = (From tblSecurity In cSyncDBAccess.Tables.Security Where tblSecurity.DesktopFolderId = ComputerFolderId Order By tblSecurity.SecurityId).LastOrDefault
            If srMax IsNot Nothing Then
                ComputerFolder.NextSecurityId = srMax.SecurityId + 1
            End If
            ' Assign defaults at the Computer Folder ID node
            AddDefaultSecurity(ComputerFolder)

            ' Add defaults to all other desktop folders
            For Each ComputerFolder In cSyncDBAccess.Tables.DesktopFolders.Rows
                AddDefaultSecurity(ComputerFolder)
            Next

            ' Update database
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Security)
        Catch ex As Exception
            cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
            Exit Sub
        Finally
            MELRADEXMsgManager.cMELRADEX.MELRADEX_RoutinePop(MELRADEXProcId)
        End Try
    End Sub

    '   PUBLIC SUB: AddDefaultSecurity()
    '
    '   DETAILS:    Add security to a particular node - so either a single desktop entry, schedule entry, or relation entry
    '
    '   PARAMETERS: DeskTopFolderRow        The row to add defaults to
    Public Sub AddDefaultSecurity(ByVal DeskTopFolderRow As MELRADEXDBTables.DesktopFoldersRow)
        Dim MELRADEXProcId As Integer
        Try
            MELRADEXProcId = MELRADEXMsgManager.cMELRADEX.MELRADEX_RoutinePush("SyncObjSecurity.AddDefaultSecurity", -2)

            For Each NewSecurityRow As MELRADEXDBTables.SecurityRow In CreateDefaultSecurityRows(DeskTopFolderRow)
                cSyncDBAccess.Tables.Security.AddSecurityRow(NewSecurityRow)
            Next

            ' Update database
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Security)
        Catch ex As Exception
            cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
            Exit Sub
        Finally
            MELRADEXMsgManager.cMELRADEX.MELRADEX_RoutinePop(MELRADEXProcId)
        End Try

    End Sub

    Public Function CreateDefaultSecurityRows(ByVal DesktopFolderRow As MELRADEXDBTables.DesktopFoldersRow) As List(Of MELRADEXDBTables.SecurityRow)
        Dim MELRADEXProcId As Integer
        Dim SecurityRows As New List(Of MELRADEXDBTables.SecurityRow)
        Try
            MELRADEXProcId = MELRADEXMsgManager.cMELRADEX.MELRADEX_RoutinePush("SyncObjSecurity.CreateDefaultSecurityRows", -2)

            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Security, True, False, "")

            Dim domainName As String = System.Environment.UserDomainName
            Dim computerName As String = MELRADEXComputerInfo.LocalMachine.ComputerName
            Dim onDomain As Boolean
            If domainName Is Nothing OrElse String.Compare(domainName, computerName, True) = 0 Then
                domainName = computerName
                onDomain = False
            Else
                onDomain = True
            End If
            MELRADEXMsgManager.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("DomainName = {0},ComputerName = {1}, OnDomain = {2}",
                                                 domainName, computerName, onDomain), True, True)
            Dim defaultComputerMELRADEXAdmin As String = domainName & "/" & System.Environment.UserName

            ' get the local admin accounts (based on well known SID)
            Dim localAdminsInfo As MELRADEXEnumLib.WinAPIs.WellKnownSidInfo
            Dim defaultComputerLocalAdmin As String
            Try
                localAdminsInfo = GetAccountBySIDType(MELRADEXEnumLib.WinAPIs.WELL_KNOWN_SID_TYPE.WinBuiltinAdministratorsSid, "")
                defaultComputerLocalAdmin = String.Format("{0}/{1}", computerName, localAdminsInfo.UserName)
            Catch ex As Exception
                defaultComputerLocalAdmin = ""
            End Try
            ' get the domain admins
            Dim defaultComputerDomainAdmin As String = ""
            If onDomain Then
                Try
                    localAdminsInfo = GetAccountBySIDType(MELRADEXEnumLib.WinAPIs.WELL_KNOWN_SID_TYPE.WinAccountDomainAdminsSid, domainName)
                    defaultComputerDomainAdmin = domainName & "/" & localAdminsInfo.UserName
                Catch ex As Exception
                    defaultComputerDomainAdmin = ""
                End Try

            End If

            Dim NewSecurityRow As MELRADEXDBTables.SecurityRow
            If Not SecurityRecordExists(defaultComputerMELRADEXAdmin, 63, DesktopFolderRow.DesktopFolderId) Then
                ' find the appropriate SID
                NewSecurityRow = cSyncDBAccess.Tables.Security.NewSecurityRow
                InitNewSecurityRow(DesktopFolderRow, NewSecurityRow)
                NewSecurityRow.GroupName = defaultComputerMELRADEXAdmin
                NewSecurityRow.SID = EncryptSID(GetAccountSIDFromDE(NewSecurityRow.GroupName), NewSecurityRow)
                SecurityRows.Add(NewSecurityRow)
            End If
            If defaultComputerLocalAdmin.Length AndAlso Not SecurityRecordExists(defaultComputerLocalAdmin, 63, DesktopFolderRow.DesktopFolderId) Then
                ' find the appropriate SID
                NewSecurityRow = cSyncDBAccess.Tables.Security.NewSecurityRow
                InitNewSecurityRow(DesktopFolderRow, NewSecurityRow)
                NewSecurityRow.GroupName = defaultComputerLocalAdmin
                NewSecurityRow.SID = EncryptSID(GetAccountSIDFromDE(NewSecurityRow.GroupName), NewSecurityRow)
                SecurityRows.Add(NewSecurityRow)
            End If
            If defaultComputerDomainAdmin.Length AndAlso Not SecurityRecordExists(defaultComputerDomainAdmin, 63, DesktopFolderRow.DesktopFolderId) Then
                ' find the appropriate SID
                NewSecurityRow = cSyncDBAccess.Tables.Security.NewSecurityRow
                InitNewSecurityRow(DesktopFolderRow, NewSecurityRow)
                NewSecurityRow.GroupName = defaultComputerDomainAdmin
                NewSecurityRow.SID = EncryptSID(GetAccountSIDFromDE(NewSecurityRow.GroupName), NewSecurityRow)
                SecurityRows.Add(NewSecurityRow)
            End If

            '  handle special case of unlicensed version for sjs2 everyone
            If MELRADEXMsgManager.cMELRADEX.MELRADEXProgramId = EXE_IDS.SJS2 Then
                Dim defaultComputerTrialUser As String = "Everyone"
                If defaultComputerTrialUser.Length AndAlso Not SecurityRecordExists(defaultComputerTrialUser, 63, DesktopFolderRow.DesktopFolderId) Then
                    ' 1 = everyone #well known sid (S-1-1-0)
                    ' find the appropriate SID
                    NewSecurityRow = cSyncDBAccess.Tables.Security.NewSecurityRow
                    InitNewSecurityRow(DesktopFolderRow, NewSecurityRow)
                    NewSecurityRow.GroupName = defaultComputerTrialUser
                    NewSecurityRow.SID = EncryptSID("S-1-1-0", NewSecurityRow) ' well known SID
                    SecurityRows.Add(NewSecurityRow)
                End If
            End If

        Catch ex As Exception
            cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
        Finally
            MELRADEXMsgManager.cMELRADEX.MELRADEX_RoutinePop(MELRADEXProcId)

        End Try

        Return SecurityRows
    End Function

    '   PRIVATE FUNCTION: SecurityRecordExists()
    '
    ' Check if security row exists and returns true if found.
    '
    '   PARAMETERS: GroupName           Group to add
    '               NewPermissions      Permissions to set it to.
    '               FolderId            Which desktop folder to set for
    '               ScheduleId          What schedule id to use (0 for none)
    '               RelationId          Relation id to use.
    Private Function SecurityRecordExists(ByVal GroupName As String, ByVal NewPermissions As Integer, ByVal FolderId As Integer, _
                                          Optional ByVal ScheduleId As Integer = 0, Optional ByVal RelationId As Integer = 0) As Boolean

        ' Quick check to see if it does exist first
        Dim srs() As MELRADEXDBTables.SecurityRow = cSyncDBAccess.Tables.Security.Select(String.Format("DesktopFolderId={0} and " & _
                                                                       "ScheduleId={1} and RelationId={2} and GroupName='{3}'", _
                                                                       FolderId, ScheduleId, RelationId, Replace(GroupName, "'", "''")))
        Dim blnSecurityrecordExists As Boolean = srs.Length > 0
        If blnSecurityrecordExists AndAlso srs(0).Permissions <> NewPermissions Then
            Dim strSid As String = ""
            Dim blnSealed As Boolean = DecryptSID(strSid, srs(0))
            srs(0).Permissions = NewPermissions
            If blnSealed Then srs(0).SID = EncryptSID(strSid, srs(0))
        End If
        Return blnSecurityrecordExists
    End Function

    '   PUBLIC FUNCTION: EncryptSID()
    '
    ' Encrypt the SID with the values of the row, so the row can be verified later.
    '
    '   PARAMETERS: SID                 SID to mud up (base 8 string)
    '               SecurityRow         ROW to mud up with.
    '
    Public Function EncryptSID(ByVal SID As String, ByVal SecurityRow As MELRADEXDBTables.SecurityRow) As String
        Dim strEncryptedSid As String = ""
        Try
            If SID.IndexOf("|") > 0 Then SID = Split(SID, "|")(0) Else If SID.IndexOf("|") = 0 Then SID = ""
            strEncryptedSid = SID & "|" & MELRADEXCrypto.Symmetric.TranslateTo((((SecurityRow.DesktopFolderId + SecurityRow.RelationId + SecurityRow.ScheduleId + SecurityRow.Flags + SecurityRow.SecurityId) * (SecurityRow.SecurityId Mod 7000)) + ((SecurityRow.AlterDate.Day * SecurityRow.AlterDate.Month) * SecurityRow.AlterDate.Year Mod 13) + (SecurityRow.AlterDate.Day * SecurityRow.AlterDate.Year \ 57)) & "|" & SecurityRow.GroupName & "|" & SecurityRow.Permissions, 3)
        Catch ex As Exception
            cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
        End Try
        Return strEncryptedSid
    End Function

    '   PRIVATE FUNCTION: DecryptSID()
    '
    ' Decrypt the SID and verify it against the values of the row.
    ' Any time used and new feild introduced to row must be mud up here also to verify.
    '
    '   PARAMETERS: SID                 SID to mud up (base 8 string)
    '               SecurityRow         ROW to mud up with.
    Private Function DecryptSID(ByRef SID As String, ByVal SecurityRow As MELRADEXDBTables.SecurityRow) As Boolean
        Dim strBuff() As String
        DecryptSID = False
        Try
            If Len(SecurityRow.SID) = 0 OrElse SecurityRow.SID.IndexOf("|") < 0 Then
                SID = SecurityRow.SID
                DecryptSID = True
            Else
                strBuff = Split(SecurityRow.SID, "|")
                SID = strBuff(0)
                strBuff = Split(MELRADEXCrypto.Symmetric.TranslateFrom(strBuff(1), 3), "|")
                Dim MixedLong As Integer = (((SecurityRow.DesktopFolderId + SecurityRow.RelationId + SecurityRow.ScheduleId + SecurityRow.Flags + SecurityRow.SecurityId) * (SecurityRow.SecurityId Mod 7000)) + ((SecurityRow.AlterDate.Day * SecurityRow.AlterDate.Month) * SecurityRow.AlterDate.Year Mod 13) + (SecurityRow.AlterDate.Day * SecurityRow.AlterDate.Year \ 57))
                With SecurityRow
                    If strBuff.Length <> 3 Then Exit Function
                    If Not IsNumeric(strBuff(0)) OrElse CInt(strBuff(0)) <> MixedLong Then Exit Function
                    If strBuff(1) <> SecurityRow.GroupName Then Exit Function 'This is more likely to remain constant
                    If Not IsNumeric(strBuff(2)) OrElse CInt(strBuff(2)) <> .Permissions Then Exit Function
                End With
                DecryptSID = True
            End If
        Catch ex As Exception
            cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
            ' the seal could not be read, so the row does not verify; also flag the run status
            DecryptSID = False
            cSyncCommon.SyncStatus = SyncCommonLib.SyncCommon.SyncStsTypes.syncAttemptCheating
        End Try
    End Function

    '   PUBLIC SUB: AddDefaultSecurity()
    '
    '   DETAILS:    Add security for current database to the database.
    '
    '   PARAMETERS: [None.]
    '
    '   RETURN:     [None.]
    '
    '   NOTES:      cSync.cSyncDBAccess must be set with the database to access
    '               Security system for inherited directories and down folder levels.
    Public Sub AddDefaultSecurity()
        Dim MELRADEXProcId As Integer

        Try
            MELRADEXProcId = MELRADEXMsgManager.cMELRADEX.MELRADEX_RoutinePush("SyncObjSecurity.AddDefaultSecurity", -2)

            ' initialize table for data access
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Security, True, False, "")

            ' get the local admin accounts (based on well known SID)
            Dim domainName As String = System.Environment.UserDomainName
            Dim computerName As String = MELRADEXComputerInfo.LocalMachine.ComputerName
            Dim onDomain As Boolean
            If domainName Is Nothing OrElse String.Compare(computerName, domainName, True) = 0 Then
                onDomain = False
                domainName = computerName
            Else
                onDomain = True
            End If
            MELRADEXMsgManager.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("DomainName = {0},ComputerName = {1}, OnDomain = {2}", domainName, computerName, onDomain), True, True)
            Dim defaultComputerMELRADEXAdmin As String = domainName & "/" & System.Environment.UserName

            ' get the local admin accounts (based on well known SID)
            Dim defaultComputerLocalAdmin As String
            Dim localAdminsInfo As MELRADEXEnumLib.WinAPIs.WellKnownSidInfo
            Try
                localAdminsInfo = GetAccountBySIDType(MELRADEXEnumLib.WinAPIs.WELL_KNOWN_SID_TYPE.WinBuiltinAdministratorsSid, "")
                defaultComputerLocalAdmin = String.Format("{0}/{1}", computerName, localAdminsInfo.UserName)
            Catch ex As Exception
                defaultComputerLocalAdmin = ""
            End Try
            ' get the domain admins
            Dim defaultComputerDomainAdmin As String = ""
            If onDomain Then
                Try
                    localAdminsInfo = GetAccountBySIDType(MELRADEXEnumLib.WinAPIs.WELL_KNOWN_SID_TYPE.WinAccountDomainAdminsSid, domainName)
                    defaultComputerDomainAdmin = domainName & "/" & localAdminsInfo.UserName
                Catch ex As Exception
                    defaultComputerDomainAdmin = ""
                End Try

            End If

            ' Turn off constraints first so we don't get constraint exceptions
            Dim blnEnforceConstraintsSave As Boolean
            blnEnforceConstraintsSave = cSyncDBAccess.Tables.EnforceConstraints
            cSyncDBAccess.Tables.EnforceConstraints = False

            ' Get the DesktopFolders table so we can get the DeskTopIds
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.DesktopFolders, True, False, "")
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.DesktopFolders, False, 0)

            ' Insert Top Parent nodes in Security Table
            BuildDefaultSecurity()

            ' Get the Schedules table so we can get the DeskTopIds
            If cSyncDBAccess.Tables.Schedules.Rows.Count = 0 Then
                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Schedules, False, False, "")
                cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules, False, 0)
            End If

            ' Insert default security on each schedule
            Dim drSchedule As MELRADEXDBTables.SchedulesRow
            Dim InsertNewSecurityRow As MELRADEXDBTables.SecurityRow
            For Each drSchedule In cSyncDBAccess.Tables.Schedules.Rows
                If (drSchedule.Flags And MELRADEXEnums.ScheduleFlags.SH_MarkedForDelete) = 0 Then
                    Dim ParentDesktopFolderRow As MELRADEXDBTables.DesktopFoldersRow = cSyncDBAccess.Tables.DesktopFolders.FindByDesktopFolderId(drSchedule.DesktopFolderId)

                    ' find the appropriate SID
                    If Not SecurityRecordExists(defaultComputerMELRADEXAdmin, 63, _
                        drSchedule.DesktopFolderId, drSchedule.ScheduleId) Then
                        InsertNewSecurityRow = cSyncDBAccess.Tables.Security.NewSecurityRow
                        InitNewSecurityRow(ParentDesktopFolderRow, InsertNewSecurityRow)
                        InsertNewSecurityRow.ScheduleId = drSchedule.ScheduleId
                        InsertNewSecurityRow.GroupName = defaultComputerMELRADEXAdmin
                        InsertNewSecurityRow.SID = EncryptSID(GetAccountSIDFromDE(InsertNewSecurityRow.GroupName), InsertNewSecurityRow)

                        ' Add to table
                        cSyncDBAccess.Tables.Security.AddSecurityRow(InsertNewSecurityRow)
                    End If

                    If defaultComputerLocalAdmin.Length Then
                        If Not SecurityRecordExists(defaultComputerLocalAdmin, 63, _
                            drSchedule.DesktopFolderId, drSchedule.ScheduleId) Then
                            InsertNewSecurityRow = cSyncDBAccess.Tables.Security.NewSecurityRow
                            InitNewSecurityRow(ParentDesktopFolderRow, InsertNewSecurityRow)
                            InsertNewSecurityRow.ScheduleId = drSchedule.ScheduleId
                            InsertNewSecurityRow.GroupName = defaultComputerLocalAdmin
                            InsertNewSecurityRow.SID = EncryptSID(GetAccountSIDFromDE(InsertNewSecurityRow.GroupName), InsertNewSecurityRow)

                            ' Add to table
                            cSyncDBAccess.Tables.Security.AddSecurityRow(InsertNewSecurityRow)
                        End If
                    End If

                    If defaultComputerDomainAdmin.Length Then
                        If Not SecurityRecordExists(defaultComputerDomainAdmin, 63, _
                            drSchedule.DesktopFolderId, drSchedule.ScheduleId) Then
                            InsertNewSecurityRow = cSyncDBAccess.Tables.Security.NewSecurityRow
                            InitNewSecurityRow(ParentDesktopFolderRow, InsertNewSecurityRow)
                            InsertNewSecurityRow.ScheduleId = drSchedule.ScheduleId
                            InsertNewSecurityRow.GroupName = defaultComputerDomainAdmin
                            InsertNewSecurityRow.SID = EncryptSID(GetAccountSIDFromDE(InsertNewSecurityRow.GroupName), InsertNewSecurityRow)

                            ' Add to table
                            cSyncDBAccess.Tables.Security.AddSecurityRow(InsertNewSecurityRow)
                        End If
                    End If

                End If
            Next

            ' Get the RelationRoots table so we can get the RelationRootIds
            If cSyncDBAccess.Tables.RelationRoots.Rows.Count = 0 Then
                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.RelationRoots, False, False, "")
                cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RelationRoots, False, 0)
            End If

            ' Reset constraints
            cSyncDBAccess.Tables.EnforceConstraints = blnEnforceConstraintsSave
            ' Insert default security on each RelationId root
            For Each drRelationRoot As MELRADEXDBTables.RelationRootsRow In cSyncDBAccess.Tables.RelationRoots.Rows
                If (drRelationRoot.Flags And MELRADEXEnums.RelationRootFlags.RR_MarkedForDeletion) = 0 Then
                    Dim ParentDesktopFolderRow As MELRADEXDBTables.DesktopFoldersRow = cSyncDBAccess.Tables.DesktopFolders.FindByDesktopFolderId(drRelationRoot.DesktopFolderId)

                    ' find the appropriate SID
                    If Not SecurityRecordExists(defaultComputerMELRADEXAdmin, 63, _
                        drRelationRoot.DesktopFolderId, 0, drRelationRoot.RelationId) Then
                        InsertNewSecurityRow = cSyncDBAccess.Tables.Security.NewSecurityRow
                        InitNewSecurityRow(ParentDesktopFolderRow, InsertNewSecurityRow)
                        InsertNewSecurityRow.RelationId = drRelationRoot.RelationId
                        InsertNewSecurityRow.GroupName = defaultComputerMELRADEXAdmin
                        InsertNewSecurityRow.SID = EncryptSID(GetAccountSIDFromDE(InsertNewSecurityRow.GroupName), InsertNewSecurityRow)

                        ' Add to table
                        cSyncDBAccess.Tables.Security.AddSecurityRow(InsertNewSecurityRow)
                    End If

                    If defaultComputerLocalAdmin.Length Then
                        If Not SecurityRecordExists(defaultComputerLocalAdmin, 63, _
                            drRelationRoot.DesktopFolderId, 0, drRelationRoot.RelationId) Then
                            InsertNewSecurityRow = cSyncDBAccess.Tables.Security.NewSecurityRow
                            InitNewSecurityRow(ParentDesktopFolderRow, InsertNewSecurityRow)
                            InsertNewSecurityRow.RelationId = drRelationRoot.RelationId
                            InsertNewSecurityRow.GroupName = defaultComputerLocalAdmin
                            InsertNewSecurityRow.SID = EncryptSID(GetAccountSIDFromDE(InsertNewSecurityRow.GroupName), InsertNewSecurityRow)

                            ' Add to table
                            cSyncDBAccess.Tables.Security.AddSecurityRow(InsertNewSecurityRow)
                        End If
                    End If

                    If defaultComputerDomainAdmin.Length Then
                        If Not SecurityRecordExists(defaultComputerDomainAdmin, 63, _
                            drRelationRoot.DesktopFolderId, 0, drRelationRoot.RelationId) Then
                            InsertNewSecurityRow = cSyncDBAccess.Tables.Security.NewSecurityRow
                            InitNewSecurityRow(ParentDesktopFolderRow, InsertNewSecurityRow)
                            InsertNewSecurityRow.RelationId = drRelationRoot.RelationId
                            InsertNewSecurityRow.GroupName = defaultComputerDomainAdmin
                            InsertNewSecurityRow.SID = EncryptSID(GetAccountSIDFromDE(InsertNewSecurityRow.GroupName), InsertNewSecurityRow)

                            ' Add to table
                            cSyncDBAccess.Tables.Security.AddSecurityRow(InsertNewSecurityRow)
                        End If
                    End If
                End If
            Next

            ' Update database
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Security)

        Catch ex As Exception
            cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
            Exit Sub
        Finally
            MELRADEXMsgManager.cMELRADEX.MELRADEX_RoutinePop(MELRADEXProcId)
        End Try

    End Sub

    '   PRIVATE SUB: InitNewSecurityRow()
    '   PURPOSE: Fill in defaults for the passed security row.
    '   PARAMETERS: ParentDeskFolderRow         Used to initialize SecurityId
    '               rowSeciurit                 Row to set values into
    Private Sub InitNewSecurityRow(ByVal DeskFolderRow As MELRADEXDBTables.DesktopFoldersRow, _
                                   ByVal rowSecurity As MELRADEXDBTables.SecurityRow)

        Dim MELRADEXProcId As Integer = MELRADEXMsgManager.cMELRADEX.MELRADEX_RoutinePush("SyncObjSecurity.InitNewSecurityRow", -2)

        Try
            rowSecurity.DesktopFolderId = DeskFolderRow.DesktopFolderId
            rowSecurity.RelationId = 0
            rowSecurity.ScheduleId = 0
            rowSecurity.SecurityId = NextSecurityId(DeskFolderRow)
            rowSecurity.Flags = 0
            rowSecurity.AlterDate = Date.UtcNow
            rowSecurity.AlterUser = System.Environment.UserDomainName & "\" & System.Environment.UserName
            rowSecurity.Permissions = 63

        Catch ex As Exception
            MELRADEXMsgManager.MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            MELRADEXMsgManager.cMELRADEX.MELRADEX_RoutinePop(MELRADEXProcId)
        End Try

    End Sub

    Private Function NextSecurityId(ByVal DeskFolderRow As MELRADEXDBTables.DesktopFoldersRow) As Integer
        Dim MELRADEXProcId As Integer
        Dim intMySecurityId As Integer
        Dim blnSuccess As Boolean
        Dim DeskRow As MELRADEXDBTables.DesktopFoldersRow = DeskFolderRow

        Try
            MELRADEXProcId = MELRADEXMsgManager.cMELRADEX.MELRADEX_RoutinePush("SyncObjSecurity.NextSecurityId", -2)

            ' Make sure we have the Security table loaded
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Security, True, False, "")

            Do While Not blnSuccess
                ' Reserve the next security id
                intMySecurityId = DeskRow.NextSecurityId
                DeskRow.NextSecurityId += 1
                DeskRow.AlterDate = Date.UtcNow
                DeskRow.AlterUser = System.Environment.UserDomainName & "\" & System.Environment.UserName
                ' If unique id was already used (from another process) then no problem as only adds matter, so just return that. Else try update.
                If DeskRow.RowState = System.Data.DataRowState.Added Then
                    blnSuccess = True
                    Exit Do
                Else
                    Try
                        ' try update here with fresh table data.
                        cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.DesktopFolders)
                        blnSuccess = True
                    Catch ex As DBConcurrencyException
                        MELRADEXMsgManager.MELRADEX_AssertErrAttach(ex, "", "")
                        ' reread table to get next security id
                        cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.DesktopFolders, False, 0)
                        ' get the id of the folder being altered
                        DeskRow = cSyncDBAccess.Tables.DesktopFolders.FindByDesktopFolderId(DeskFolderRow.DesktopFolderId)
                        If DeskRow Is Nothing Then Throw New Exception(MELRADEXMsgManager.MELRADEX_Msg(3099) & DeskFolderRow.DesktopFolderId)
                    Catch Ex As Exception
                        Throw
                    End Try
                End If
            Loop
        Catch ex As Exception
            MELRADEXMsgManager.MELRADEX_AssertErrAttach(ex, "", "")

            Throw

        Finally
            MELRADEXMsgManager.cMELRADEX.MELRADEX_RoutinePop(MELRADEXProcId)
        End Try

        Return intMySecurityId
    End Function

    '   PUBLIC FUNCTION: GetAccountSIDFromDE()
    '
    '   DETAILS:    Retrieve SID information from the DE (Directory Entry)
    '
    '   PARAMETERS: AccountName
    '
    '   RETURN:     String          SID for account (in string format)
    Public Function GetAccountSIDFromDE(ByRef AccountName As String) As String
        Dim objDE As DirectoryEntry = Nothing

        Dim MELRADEXProcId As Integer = MELRADEXMsgManager.cMELRADEX.MELRADEX_RoutinePush("SyncObjSecurity.GetAccountSIDFromDE", -2)
        Try
            objDE = New DirectoryEntry("WinNT://" & AccountName)
            Return New SecurityIdentifier(CType(objDE.Properties("objectSid").Value, Byte()), 0).Value
        Catch ex As Exception
            MELRADEXMsgManager.MELRADEX_AssertErrAttach(ex, "", "")
            Return ""
        Finally
            If Not (objDE Is Nothing) Then objDE.Dispose()
            MELRADEXMsgManager.cMELRADEX.MELRADEX_RoutinePop(MELRADEXProcId)
        End Try
    End Function

    ' Returns the name of the specified acct
    Public Function GetAccountBySIDType(ByVal SidType As MELRADEXEnumLib.WinAPIs.WELL_KNOWN_SID_TYPE, ByVal DomainName As String) As MELRADEXEnumLib.WinAPIs.WellKnownSidInfo
        Dim MELRADEXProcId As Integer
        Dim dcName As IntPtr
        Dim ptrModalInfo_2 As IntPtr
        Dim wniSid As IntPtr
        Dim cbSid As Int32 = 512
        Try
            MELRADEXProcId = MELRADEXMsgManager.cMELRADEX.MELRADEX_RoutinePush("SyncObjSecurity.GetAccountBySIDType", -2)
            Dim accountInfo As New MELRADEXEnumLib.WinAPIs.WellKnownSidInfo
            Dim iResult As Int32
            Dim strDCName As String
            Dim objModalInfo_2 As MELRADEXEnumLib.WinAPIs.USER_MODALS_INFO_2

            If DomainName.Length Then
                iResult = MELRADEXEnumLib.WinAPIs.NetGetDCName(Nothing, DomainName, dcName)

                ' If netGetDcName works get the name of the DC
                If (iResult = 0) Then
                    strDCName = Marshal.PtrToStringUni(dcName)
                    MELRADEXEnumLib.WinAPIs.NetApiBufferFree(dcName)
                    dcName = IntPtr.Zero
                Else
                    Throw New Exception(String.Format("NetGetDcname error:{0}, DomainName={1} ", iResult, DomainName))
                End If

                ' get domain sid
                iResult = MELRADEXEnumLib.WinAPIs.NetUserModalsGet(strDCName, 2, ptrModalInfo_2)
                ' copy structure into common space
                If iResult = 0 Then
                    ' copy the buffer to the structure
                    objModalInfo_2 = CType(Marshal.PtrToStructure(ptrModalInfo_2, GetType(MELRADEXEnumLib.WinAPIs.USER_MODALS_INFO_2)), MELRADEXEnumLib.WinAPIs.USER_MODALS_INFO_2)
                Else
                    Throw New Exception(String.Format("NetUserModalsGet error:{0}, DCName={1}", iResult, strDCName))
                End If
            Else
                objModalInfo_2 = New MELRADEXEnumLib.WinAPIs.USER_MODALS_INFO_2
                objModalInfo_2.ptrDomainId = IntPtr.Zero
            End If

            ' buffers for the account and domain names
            Const MAX_Name As Integer = 255
            Dim strNamePrimary As New System.Text.StringBuilder(MAX_Name)
            Dim strNameDomain As New System.Text.StringBuilder(MAX_Name)
            Dim snu As MELRADEXEnumLib.WinAPIs.SID_NAME_USE = MELRADEXEnumLib.WinAPIs.SID_NAME_USE.SidTypeInvalid
            wniSid = MELRADEXMsgManager.cMELRADEX.MELRADEX_MemoryAllocate(cbSid)

            ' build the specified well-known sid
            If MELRADEXEnumLib.WinAPIs.CreateWellKnownSid(SidType, objModalInfo_2.ptrDomainId, wniSid, cbSid) Then
                ' convert to domain account
                If MELRADEXEnumLib.WinAPIs.LookupAccountSid(Nothing, wniSid, strNamePrimary, MAX_Name, strNameDomain, MAX_Name, snu) Then
                    ' convert the sid to something readable
                    Dim bstrSid As IntPtr = IntPtr.Zero ' PTR to the string SID
                    MELRADEXEnumLib.WinAPIs.ConvertSidToStringSid(wniSid, bstrSid)
                    ' get the string
                    accountInfo.SIDString = Marshal.PtrToStringUni(bstrSid).Trim()
                    ' clear up
                    MELRADEXEnumLib.WinAPIs.LocalFree(bstrSid)
                    bstrSid = IntPtr.Zero
                Else
                    MELRADEXMsgManager.cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, Err.LastDllError, False, 0, 0, Nothing, "")
                    accountInfo.SIDString = ""
                End If
                accountInfo.UserName = strNamePrimary.ToString
                accountInfo.RefDomainName = strNameDomain.ToString
                accountInfo.PeUse = snu
            Else
                accountInfo.SIDString = ""
            End If

            Return accountInfo
        Catch ex As Exception
            MELRADEXMsgManager.MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            If Not ptrModalInfo_2.Equals(IntPtr.Zero) Then
                MELRADEXEnumLib.WinAPIs.NetApiBufferFree(ptrModalInfo_2)
                ptrModalInfo_2 = IntPtr.Zero
            End If
            ' clean up, and release the struct
            If Not wniSid.Equals(IntPtr.Zero) Then
                MELRADEXMsgManager.cMELRADEX.MELRADEX_MemoryFree(wniSid)
                wniSid = IntPtr.Zero
            End If
            MELRADEXMsgManager.cMELRADEX.MELRADEX_RoutinePop(MELRADEXProcId)
        End Try
    End Function


    '   PUBLIC FUNCTION: GetUserGroups()
    '
    '   DETAILS:    Returns the current user and all of the groups that the user is a member of,
    '               based on the computer we are on.
    '
    '   PARAMETERS: [None.]
    '
    '   RETURN:     String          Comma separated user and group names
    Public Function GetUserGroups() As String
        Dim MELRADEXProcId As Integer
        Dim StaticGroupString As New System.Text.StringBuilder(512)
        Dim intGroupIndex As Integer
        Dim NtUser As System.Security.Principal.WindowsIdentity = Nothing

        ' This will find the groups a person is a member of (only nested once though).
        ' If NT Groups need to be nested 2-3 deep, the recursion would make it slow
        '    and possibly loop back to the parent, unless some logic was put in to watch
        '    for and prevent an infinite loop. Doing it this way is faster anyway,
        '    and this is only done 1 time during a single run.

        ' NOTE: We do not filter out built-in groups (never seen a member of Replicators added
        ' and there is a very low cost to checking against those we could enhance away anyway.
        GetUserGroups = ""
        Try
            MELRADEXProcId = MELRADEXMsgManager.cMELRADEX.MELRADEX_RoutinePush("SyncObjSecurity.GetUserGroups", -2)

            ' Note we can optimize this even more, by picking up the new gp movements for clients
            ' commands using the following two commands.
            ' 1) net user <username> <USERNAME> /domain   ' shows last logon time and user groups
            '    Local groups will not be shown in the above in this case, so we will still have to
            '    use clunky local functions to build the local groups ... or would we???
            ' 2) net localgroup                           ' all groups
            ' 3) net localgroup "<groupname>"             ' all user members of this group
            '    Groups that contain "<groupname>" will not be shown!!!
            Dim domainName As String = System.Environment.UserDomainName
            Dim computerName As String = MELRADEXComputerInfo.LocalMachine.ComputerName
            If Len(domainName) = 0 Then domainName = computerName
            StaticGroupString.Append(domainName & "/" & System.Environment.UserName)
            MELRADEXMsgManager.cMELRADEX.MELRADEX_ErrClear()
            ' Build group tree for current user
            NtUser = System.Security.Principal.WindowsIdentity.GetCurrent
            ' I will try now getting a domain identity, if this user has a domain account
            Dim userNamePartsSeperatedByBackslash As String() = NtUser.Name.Split("\"c)
            ' get the domain based identity here to fetch user groups as the 
            ' automatically assigned groups to sid user on login to domain are not visible in 
            ' local server. They are only available through domain based identity.
            Try
                Dim domainNtUser As System.Security.Principal.WindowsIdentity = New System.Security.Principal.WindowsIdentity _
                                   (String.Format("{0}@{1}.com", userNamePartsSeperatedByBackslash(1), userNamePartsSeperatedByBackslash(0)))
                If Not domainNtUser Is Nothing Then
                    NtUser.Dispose()
                    NtUser = domainNtUser
                End If
            Catch ex As Exception
                MELRADEXMsgManager.MELRADEX_AssertErrAttach(ex, "", "")
            End Try
            For Each gp As System.Security.Principal.IdentityReference In NtUser.Groups
                Try
                    If MELRADEXMsgManager.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Attempting group lookup for {0}", gp.Value), True, True)
                    Dim groupName As String = gp.Translate(GetType(System.Security.Principal.NTAccount)).Value
                    Dim groupSID As System.Security.Principal.SecurityIdentifier = gp.Translate(GetType(System.Security.Principal.SecurityIdentifier))
                    ' Add ui group
                    StaticGroupString.Append(",")
                    intGroupIndex = groupName.IndexOf("\")

                    If intGroupIndex = -1 Then
                        intGroupIndex = groupName.IndexOf("/")
                    End If
                    ' are we in a domain
                    If intGroupIndex <> -1 Then
                        ' add domain name and groupname to string
                        StaticGroupString.Append(domainName)
                        StaticGroupString.Append("/")
                        ' if we have a sid, remove it otherwise keep the group name
                        If groupSID.IsAccountSid Then
                            StaticGroupString.Append(groupName.Substring(intGroupIndex + 1))
                        Else
                            Dim userGroup As String = groupName.Substring(intGroupIndex + 1)
                            StaticGroupString.Append("{" & groupSID.Value & "}")
                            ' also add the group name, to match groups that were named differently by windows.
                            StaticGroupString.Append(",")
                            StaticGroupString.Append(domainName)
                            StaticGroupString.Append("/")
                            StaticGroupString.Append(userGroup)
                            If Not computerName.Equals(domainName, System.StringComparison.InvariantCultureIgnoreCase) Then
                                ' also add computer name and group sid
                                StaticGroupString.Append(",")
                                StaticGroupString.Append(computerName)
                                StaticGroupString.Append("/")
                                StaticGroupString.Append("{" & groupSID.Value & "}")
                            End If
                        End If
                    Else
                        ' if there is no domain name, determine if group is legit or just a sid; splits out sids with no names.
                        StaticGroupString.Append(groupName)
                        If Not groupSID.IsAccountSid Then
                            ' surprise! A group that has permission but has no group name
                            MELRADEXMsgManager.cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("GroupName={0} is groupSecurityID={1}", groupName, groupSID.Value), True, True)
                        End If
                    End If
                Catch ex As Exception
                    If MELRADEXMsgManager.cMELRADEX.cMELRADEXLog.LogIsActive Then MELRADEXMsgManager.cMELRADEX.cMELRADEXLog.InsertMsg(MELRADEXException.MELRADEX_ExceptionMessage(ex), True, True)
                End Try
            Next

        Catch ex As Exception
            MELRADEXMsgManager.MELRADEX_AssertErrAttach(ex, "", "")
        Finally
            If NtUser IsNot Nothing Then NtUser.Dispose()
            GetUserGroups = StaticGroupString.ToString
            MELRADEXMsgManager.cMELRADEX.cMELRADEXLog.InsertMsg("UserId and Groups=" & StaticGroupString.ToString, True, True)
            MELRADEXMsgManager.cMELRADEX.MELRADEX_RoutinePop(MELRADEXProcId)
        End Try

    End Function

    '   PUBLIC SUB VerifySecurityRecords()
    '
    '   PARAMETERS: [None]
    '
    '   RETURN:     [None]
    '
    '   NOTES:      'cSyncCommon.cSyncDBAccess' must be set with the database to access
    Public Sub VerifySecurityRecords()
        Dim MELRADEXProcId As Integer
        Dim sr As MELRADEXDBTables.SecurityRow
        Dim strMyUser As String

        Try
            MELRADEXProcId = MELRADEXMsgManager.cMELRADEX.MELRADEX_RoutinePush("SyncObjSecurity.VerifySecurityRecords", -2)


            strMyUser = ""

            For Each sr In cSyncDBAccess.Tables.Security.Rows
                If Not DecryptSID(strMyUser, sr) Then
                    ' Problem encountered, skip it
                    MELRADEXMsgManager.cMELRADEX.MELRADEX_LogEvent(MELRADEXMsgManager.MELRADEX_Msg(3887) & "Group=" & sr.GroupName, EventLogEntryType.Warning, 0)
                    sr.Delete()
                    Continue For
                End If

                If Len(sr.SID) = 0 OrElse sr.SID.IndexOf("|") < 0 Then
                    sr.SID = EncryptSID(strMyUser, sr)
                End If

            Next


            ' Update database
            cSyncDBAccess.DataAdapterUpdate(cSyncDBAccess.Tables.Security)

        Catch ex As Exception
            cSyncCommon.DebugNotify(ex, "", MsgBoxStyle.Critical)
            Exit Sub

        Finally
            MELRADEXMsgManager.cMELRADEX.MELRADEX_RoutinePop(MELRADEXProcId)

        End Try

    End Sub

    Public Shared Function GroupNameDisplayFromSID(ByVal GroupName As String) As String
        Dim snu As MELRADEXEnumLib.WinAPIs.SID_NAME_USE
        Dim ptrSid As IntPtr = IntPtr.Zero
        Try
            If GroupName.StartsWith("<<") Then
                Dim groupDomainName As String = ""
                Dim idxSidStart As Integer = GroupName.IndexOf("{{")
                Dim groupSid As String = GroupName.Substring(idxSidStart + 2)
                If idxSidStart > 2 Then groupDomainName = GroupName.Substring(2, idxSidStart - 2)

                If Not MELRADEXEnumLib.WinAPIs.ConvertStringSidToSid(groupSid, ptrSid) Then
                    MELRADEXMsgManager.cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, Err.LastDllError, False, 0, 0, Nothing, "")
                    GroupNameDisplayFromSID = Replace(GroupName, "/", "\")
                End If
                Dim strNamePrimary As New System.Text.StringBuilder(256)
                Dim strNameDomain As New System.Text.StringBuilder(256)
                ' get the display name
                If MELRADEXEnumLib.WinAPIs.LookupAccountSid(Nothing, ptrSid, strNamePrimary, 255, strNameDomain, 255, snu) Then
                    If Len(groupDomainName) > 0 Then
                        Return groupDomainName & "\" & strNamePrimary.ToString
                    ElseIf strNameDomain.Length > 0 Then
                        Return strNameDomain.ToString & "\" & strNamePrimary.ToString
                    Else
                        Return strNamePrimary.ToString
                    End If
                Else
                    MELRADEXMsgManager.cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, Err.LastDllError, False, 0, 0, Nothing, "")
                    Return Replace(GroupName, "/", "\")
                End If
            Else
                Return Replace(GroupName, "/", "\")
            End If
        Catch ex As Exception
            MELRADEXMsgManager.MELRADEX_AssertErrAttach(ex, "", "")
            Return Replace(GroupName, "/", "\")
        Finally
            If Not ptrSid.Equals(IntPtr.Zero) Then
                MELRADEXEnumLib.WinAPIs.LocalFree(ptrSid)
                ptrSid = IntPtr.Zero
            End If
        End Try
    End Function

#End Region

#Region "Construct/destruct module"

    '   SUB: New()
    '
    '   PARAMETERS: [None]
    '
    '   RETURN:     [None]
    '
    '   NOTES:      [None]
    '
    Public Sub New(ByVal clsMELRADEX As MELRADEXCommon, ByVal clsSyncCommon As SyncCommon)
        Dim MELRADEXProcId As Integer
        Try
            MELRADEXMsgManager.cMELRADEX = clsMELRADEX

            MELRADEXProcId = MELRADEXMsgManager.cMELRADEX.MELRADEX_RoutinePush("SyncObjSecurity.New", -2)

            ' Save passed classes for future access
            cSyncCommon = clsSyncCommon
            cSyncDBAccess = cSyncCommon.cSyncDBAccess

        Catch ex As Exception
            MELRADEXMsgManager.MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            MELRADEXMsgManager.cMELRADEX.MELRADEX_RoutinePop(MELRADEXProcId)
        End Try
    End Sub

    '   VIRTUAL SUB: Class_Terminate()
    '
    '   PARAMETERS: [None]
    '
    '   RETURN:     [None]
    '
    '   NOTES:
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Dim MELRADEXProcId As Integer
                Try
                    MELRADEXProcId = MELRADEXMsgManager.cMELRADEX.MELRADEX_RoutinePush("SyncObjSecurity.Dispose", -2)

                    If Not (m_LockShared Is Nothing) Then
                        m_LockShared.Close()
                        m_LockShared = Nothing
                    End If

                Catch ex As Exception
                    MELRADEXMsgManager.MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
                Finally
                    MELRADEXMsgManager.cMELRADEX.MELRADEX_RoutinePop(MELRADEXProcId)
                End Try
            End If
        End If
        Me.disposedValue = True
    End Sub

#End Region

End Class
