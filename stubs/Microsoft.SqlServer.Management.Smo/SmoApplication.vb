' Stand-in for SmoApplication of SQL Server Management Objects (SMO), whose served package does not load under
' Mono: instances are found by asking the SQL Server Browser service (UDP port 1434) as its protocol describes.
Imports System.Net
Imports System.Net.Sockets

Public NotInheritable Class SmoApplication
    ''' <summary>Instances that answer the SQL Server Browser within a second: those of this machine, or
    ''' (LocalOnly False) every one that answers a broadcast on the local network.</summary>
    Public Shared Function EnumAvailableSqlServers(LocalOnly As Boolean) As DataTable
        Dim Table As New DataTable
        For Each Col In {"Name", "Server", "Instance", "Version"}
            Table.Columns.Add(Col)
        Next
        Table.Columns.Add("IsClustered", GetType(Boolean))
        Table.Columns.Add("IsLocal", GetType(Boolean))
        Using Udp As New UdpClient
            Udp.EnableBroadcast = Not LocalOnly
            Udp.Client.ReceiveTimeout = 1000
            ' 3 asks one host for all its instances, 2 asks every host that hears the broadcast.
            Udp.Send({CByte(If(LocalOnly, 3, 2))}, 1, New IPEndPoint(If(LocalOnly, IPAddress.Loopback, IPAddress.Broadcast), 1434))
            Dim From As New IPEndPoint(IPAddress.Any, 0)
            Try
                Do
                    Dim Reply = Udp.Receive(From)
                    ' A reply is 5, a two-byte length, then records "key;value;...;" each closed by ";;".
                    If Reply.Length < 3 OrElse Reply(0) <> 5 Then Continue Do
                    For Each Rec In Text.Encoding.ASCII.GetString(Reply, 3, Reply.Length - 3).Split({";;"}, StringSplitOptions.RemoveEmptyEntries)
                        Dim Items = Rec.Split(";"c)
                        Dim Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        For i = 0 To Items.Length - 2 Step 2
                            Values(Items(i)) = Items(i + 1)
                        Next
                        If Not Values.ContainsKey("ServerName") Then Continue For
                        Dim Instance = If(Values.ContainsKey("InstanceName"), Values("InstanceName"), "")
                        If String.Compare(Instance, "MSSQLSERVER", True) = 0 Then Instance = ""
                        Dim SrvName = Values("ServerName")
                        Table.Rows.Add(If(Instance = "", SrvName, SrvName & "\" & Instance), SrvName, Instance,
                                       If(Values.ContainsKey("Version"), Values("Version"), ""),
                                       Values.ContainsKey("IsClustered") AndAlso String.Compare(Values("IsClustered"), "Yes", True) = 0,
                                       LocalOnly OrElse String.Compare(SrvName, Environment.MachineName, True) = 0)
                    Next
                Loop
            Catch ex As SocketException
                ' The wait ran out, or nothing listens on this machine.
            End Try
        End Using
        Return Table
    End Function
End Class
