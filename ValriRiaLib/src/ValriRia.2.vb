Partial Public Class ValriRia

    ''' <summary>True when address is an address of the computer machinename (a loopback address for this computer).</summary>
    Public Function ValidateSendersIPAddress(machinename As String, address As String) As Boolean
        Dim Sender As Net.IPAddress = Nothing
        If Not Net.IPAddress.TryParse(address, Sender) Then Return False
        If Sender.IsIPv4MappedToIPv6 Then Sender = Sender.MapToIPv4
        If Net.IPAddress.IsLoopback(Sender) Then Return String.Equals(machinename, DorleTra.MachineName.LocalMachine.ComputerName, StringComparison.OrdinalIgnoreCase)
        Try
            Return Net.Dns.GetHostAddresses(machinename).Any(Function(a) a.Equals(Sender))
        Catch ex As Net.Sockets.SocketException
            Return False
        End Try
    End Function

    ''' <summary>Takes the rows of NewDBAgentConfig, the configuration the computer myHostName sent, into this one.</summary>
    Public Sub MergeConfiguration(NewDBAgentConfig As DBAgentConfig, myHostName As String)
        SyncLock ServiceConfig.s_DB
            ServiceConfig.s_DB.Merge(NewDBAgentConfig)
        End SyncLock
    End Sub
End Class
