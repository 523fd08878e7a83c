' Loads one FTP profile row from the database into public fields, holding LockTables during the
' read. A nonzero id must match a row; a zero id falls back to the row named 'Default'. When no
' such row exists, the method returns early and the fields keep their initial values. Any failure,
' including a missing nonzero id, is reported and not rethrown.
Imports MELRADEXMsgManager4
Imports SyncDBLib

Public Class FtpSettings
    Private Const ModuleName = "FtpSettings"

    Public ProfileName As String
    Public ProxyName As String = "127.0.0.1"
    Public Passive As Boolean = False
    Public ProxyBypass As String = MELRADEX_Msg(1705)
    Public Flags As Integer = 0
    ''' <summary>
    ''' This stays 0 until a row is loaded, and ProfileID returns it.
    ''' </summary>
    Private pProfileID As Integer

    Public Sub LoadProfile(ProfileID As Integer)
        Dim FuncName As Integer
        Try
            FuncName = cMELRADEX.MELRADEX_RoutinePush($"{ModuleName}.LoadProfile", -2)
            cSyncCommon.LockTables.WaitOne()
            cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.FtpProfiles, False, False, "")
            cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.FtpProfiles, False, 0)
            Dim ProfileRow As DBTables.FtpProfilesRow = Nothing
            ' A nonzero id that matches no row throws, and the Catch below reports the error, so
            ' fields set by an earlier call are left unchanged.
            If ProfileID <> 0 Then
                ProfileRow = cSyncDBAccess.Tables.FtpProfiles.FindByFtpProfileID(ProfileID)
                If ProfileRow Is Nothing Then
                    Throw New Exception(MELRADEX_Msg(3464))
                End If
            Else
                ' If the table is empty or has no 'Default' row, the early exit skips the final
                ' log line, but the Finally block still releases the mutex.
                If cSyncDBAccess.Tables.FtpProfiles.Rows.Count = 0 Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Default FTP Profile not found. Using default. ", True, True)
                    Exit Sub
                End If
                ' Only the first row named 'Default' is used when several match.
                Dim ProfileRows As DBTables.FtpProfilesRow() = CType(cSyncDBAccess.Tables.FtpProfiles.Select("ProfileName='Default'"), DBTables.FtpProfilesRow())
                If ProfileRows.Length = 0 Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Default FTP Profile not found. Using default. ", True, True)
                    Exit Sub
                End If
                ProfileRow = ProfileRows(0)
            End If
            If Not (ProfileRow Is Nothing) Then
                With ProfileRow
                    pProfileID = .FtpProfileID
                    ProfileName = .ProfileName
                    ProxyName = .ProxyName
                    Passive = .Passive
                    ProxyBypass = .ProxyBypass
                    Flags = .Flags
                End With
            End If
            ' Logs the settings in effect only when logging is active.
            If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg($"FTP ProfileId={pProfileID.ToString},ProfileName={ProfileName}, ProxyName={ProxyName}, Passive={Passive.ToString}, ProxyBypass={ProxyBypass}, Flags={Flags.ToString}", True, True)

        Catch ex As Exception
            AssertDebugNotify(ex, "", "", "", True, MsgBoxStyle.OkOnly)
        Finally
            cMELRADEX.MELRADEX_RoutinePop(FuncName)
            cSyncCommon.LockTables.ReleaseMutex()
        End Try
    End Sub

    Public ReadOnly Property ProfileID As Integer
        Get
            Return pProfileID
        End Get
    End Property
End Class
