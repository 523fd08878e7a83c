''' <summary>SyncObjSecurity over Security rows that the tests write into the program's tables.</summary>
Public Class SyncObjSecurityLibTests
    Private ReadOnly Common As MELRADEXCommon = NewCommon()
    Private ReadOnly Access As New SyncDBLib.SyncDBAccess(Common)
    Private ReadOnly Security As New SyncObjSecurityLib.SyncObjSecurity(Common, New SyncCommonLib.SyncCommon(Common, True, Access))

    ''' <summary>
    ''' Builds a Security row for folder 0 and schedule 0 with zero flags and adds it to the
    ''' in-memory table only. It returns the row so a test can seal its SID or change it afterwards.
    ''' </summary>
    Private Function AddRow(RelationId As Integer, SecurityId As Integer, GroupName As String, SID As String, Permissions As Integer) As SyncDBLib.DBTables.SecurityRow
        Dim Row = Access.Tables.Security.NewSecurityRow
        With Row
            .DesktopFolderId = 0 : .ScheduleId = 0 : .RelationId = RelationId : .SecurityId = SecurityId : .Flags = 0
            .GroupName = GroupName : .SID = SID : .Permissions = Permissions
            .AlterDate = New Date(2024, 3, 4) : .AlterUser = "dom\admin"
        End With
        Access.Tables.Security.AddSecurityRow(Row)
        Return Row
    End Function

    <Fact>
    Public Sub EffectiveRightsGrantAndRefuseByTheSecurityRowsOfAJob()
        ' The row for ops grants 2 Or 4, which is 6, on relation 7.
        AddRow(7, 1, "dom/ops", "", 2 Or 4)
        AddRow(7, 2, "dom/night", "", 8 Or 256)                         ' grants 8, knocks 4 out
        AddRow(7, 3, "dom/Admins Renamed", "S-1-5-32-544|seal", 1)      ' full control, found by its SID
        AddRow(8, 4, "dom/guests", "", 2)
        ' Fixes folder 0, schedule 0 and relation 7 with inheritance off, so each call varies only
        ' the caller's comma-separated group list.
        Dim Rights = Function(Groups As String) CInt(Security.EffectiveRights(0, 0, 7, Access.Tables.Security, False, Groups))

        Assert.Equal(6, Rights("dom/alice,dom/ops"))
        ' With ops and night, the grants are 2 Or 4 Or 8, which is 14. Night's 256 then removes 4,
        ' leaving 10, which is 2 Or 8.
        Assert.Equal(2 Or 8, Rights("dom/alice,dom/ops,dom/night"))
        ' The {SID} group matches row 3 by its SID rather than its renamed group name, and that
        ' row's permission 1 yields 63.
        Assert.Equal(63, Rights("dom/alice,dom/{S-1-5-32-544}"))
        ' The guests row belongs to relation 8, so nothing applies to relation 7.
        Assert.Equal(0, Rights("dom/bob,dom/guests"))

        ' A row without a domain is found by its SID also after a row with a domain.
        AddRow(9, 5, "other/x", "", 2)
        ' The first row of relation 9 names another domain and does not match, yet this domainless
        ' row still matches by SID.
        AddRow(9, 6, "Admins", "S-1-5-32-544|seal", 1)
        Assert.Equal(63, CInt(Security.EffectiveRights(0, 0, 9, Access.Tables.Security, False, "dom/alice,dom/{S-1-5-32-544}")))
        ' With inheritance, a desktop folder's own rows count, and the job's rights with its folder's are not given without them.
        AddRow(0, 7, "dom/ops", "", 8)
        ' Relation 0 with inheritance on reads the desktop folder's own rows, so ops gets the 8 of
        ' row 7.
        Assert.Equal(8, CInt(Security.EffectiveRights(0, 0, 0, Access.Tables.Security, True, "dom/alice,dom/ops")))
        ' Relation 7's 6 combined with the folder's 8 gives 14.
        Assert.Equal(2 Or 4 Or 8, CInt(Security.EffectiveRights(0, 0, 7, Access.Tables.Security, True, "dom/alice,dom/ops")))
        ' With inheritance off, the folder's 8 is not added.
        Assert.Equal(6, Rights("dom/alice,dom/ops"))
    End Sub

    <Fact>
    Public Sub SecurityRowWhoseSealNoLongerMatchesIsDropped()
        Dim Kept = AddRow(7, 1, "dom/ops", "", 4)
        ' The seal is computed over the row passed in, so a later change to the row's fields no
        ' longer matches it.
        Kept.SID = Security.EncryptSID("S-1-5-21-1", Kept)
        Dim Altered = AddRow(7, 2, "dom/guests", "", 2)
        Altered.SID = Security.EncryptSID("S-1-5-21-2", Altered)
        ' Accepting changes makes both rows Unchanged, so the only state change left to observe is
        ' the one verification makes.
        Access.Tables.Security.AcceptChanges()
        Altered.Permissions = 63

        ' Verification marks the row whose Permissions changed after sealing as Deleted and leaves
        ' the intact row alone.
        Security.VerifySecurityRecords()

        Assert.Equal(DataRowState.Unchanged, Kept.RowState)
        Assert.Equal(DataRowState.Deleted, Altered.RowState)
    End Sub

    <Fact>
    Public Sub DefaultSecurityGivesTheCurrentUserFullControlOfEachFolderScheduleAndJob()
        Dim Ado As New MELRADEXDBLib4.MELRADEXAdoNet(Common)
        Dim Server = StartStandInDatabase(Ado)
        Try
            ' Points Access at that database so adapter fills and updates reach it.
            Access.SetAdoNet(Ado)
            For Each Insert In {"INSERT INTO DesktopFolders (DesktopFolderId, FolderName, Flags, NextSecurityId) VALUES (1, N'Jobs', 0, 1)",
                             "INSERT INTO Schedules (ScheduleId, DesktopFolderId, ScheduleName, Flags) VALUES (5, 1, N'Nightly', 0)",
                             "INSERT INTO RelationRoots (RelationId, DesktopFolderId, RelationName, Flags) VALUES (7, 1, N'Job Seven', 0)"}
                Ado.ExecuteCmd(Insert, CommandType.Text, 600, Nothing, Nothing, Nothing, False)
            Next

            ' The user's own row of the job, sealed with other rights, is given full control and still verifies.
            Dim Own = AddRow(7, 90, Security.GetUserGroups().Split(","c)(0), "", 2)
            Own.DesktopFolderId = 1
            Own.SID = Security.EncryptSID("S-1-5-21-9", Own)

            ' Verification must run after AddDefaultSecurity, because the rewritten own row has to
            ' carry a fresh seal.
            Security.AddDefaultSecurity()
            Security.VerifySecurityRecords()

            With Access
                ' Reloads the Security table from the database, so the assertions see only rows
                ' that were actually stored.
                .DataAdapterInit(.Tables.Security, True)
                .DataAdapterFill(.Tables.Security)
            End With
            Dim User As String = Security.GetUserGroups().Split(","c)(0)
            ' Ordinal sort puts "-9/0/0" before the "1/..." keys. Each key needs the user's group,
            ' permission 63 and a sealed SID containing "|".
            Assert.Equal({"-9/0/0", "1/0/0", "1/0/7", "1/5/0"}, Access.Tables.Security.Where(Function(r) String.Equals(r.GroupName, User, StringComparison.OrdinalIgnoreCase) AndAlso r.Permissions = 63 AndAlso r.SID.Contains("|")).
                         Select(Function(r) $"{r.DesktopFolderId}/{r.ScheduleId}/{r.RelationId}").OrderBy(Function(k) k, StringComparer.Ordinal))
            ' With inheritance on, folder 1 and job 7 give the user full control, 63.
            Assert.Equal(63, CInt(Security.EffectiveRights(1, 0, 7, Access.Tables.Security, True)))
        Finally
            Ado.CloseDB(True)
            Server.Stop()
        End Try
    End Sub
End Class
