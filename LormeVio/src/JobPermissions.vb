Imports ZendaTec

''' <summary>The rights the security of each publishing job grants, as the jobs published them (DBConnectInfo); key is the JobId.</summary>
Friend NotInheritable Class JobPermissions
    Private Shared ReadOnly s_Permissions As New Dictionary(Of Guid, DBConnectInfo)

    Friend Shared Sub SavePublishedPermissions(ByVal Info As PublisherInfo)
        SyncLock s_Permissions
            If (Info.Flags And PublisherInfo.StatusFlags.Finalized) <> 0 Then
                s_Permissions.Remove(Info.JobId)
            ElseIf Info.DBConnectInfo IsNot Nothing AndAlso Info.DBConnectInfo.PermissionsGroups IsNot Nothing Then
                s_Permissions(Info.JobId) = Info.DBConnectInfo
            End If
        End SyncLock
    End Sub
End Class
