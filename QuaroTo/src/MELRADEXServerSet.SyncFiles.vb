Partial Public Class MELRADEXServerSet
    ''' <summary>The item of the computer ServerName; a computer the set lacks is added under the next
    ''' free server id (ServerId when it is given) and written with the next UpdateDatabase.</summary>
    Public Function FindOrAddServer(ServerName As String, Optional ServerId As Integer = 0, Optional DomainName As String = "", Optional SvrInfo As ZendaTec.ServerInfo = Nothing,
                                    Optional ComService As MELRADEXComServiceSetLib.ComServiceItem = Nothing, Optional IsFTP As Boolean = False,
                                    Optional IsServer As Boolean = True, Optional IsSyncEndpointClient As Boolean = False) As MELRADEXServerItem
        Dim Server As MELRADEXServerItem = FindServer(ServerName)
        If Server Is Nothing Then
            If ServerId = 0 Then ServerId = If(Servers.Count = 0, 0, Servers.Max(Function(s) s.ServerId)) + 1
            Server = New MELRADEXServerItem(ServerName, ServerId, Nothing, IsFTP, Me, IsSyncEndpointClient)
            If Not Servers.Contains(Server) Then Servers.Add(Server)
        End If
        Return Server
    End Function

    ''' <summary>Clears the privileges each computer was found to need and the ones enabled on it, before the roots are checked again.</summary>
    Public Sub ClearServerPrivileges()
        For Each Server As MELRADEXServerItem In Servers
            Server.PrivilegesNeeded = 0
            Server.PrivilegesEnabled = 0
        Next
    End Sub
End Class
