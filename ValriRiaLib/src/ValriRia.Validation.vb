Option Explicit On

''' <summary>The agent configuration as the status service exchanges it with other computers.</summary>
Partial Public Class ValriRia
    ''' <summary>The version of DBAgentConfig's tables, kept in SourceDatabases.SchemaVersion.</summary>
    Public ReadOnly Property DBSchemaVersion As Integer = 1

    Public ReadOnly Property DefaultTCPPort As Integer
        Get
            Return ServiceConfig.DefaultTCPPort
        End Get
    End Property

    ''' <summary>A copy of this computer's agent configuration.</summary>
    Public Function CloneConfigDataset() As DBAgentConfig
        Dim Copy As New DBAgentConfig
        SyncLock ServiceConfig.s_DB
            Copy.Merge(ServiceConfig.s_DB)
        End SyncLock
        Return Copy
    End Function

    ''' <summary>The agent configuration in the XML ConnectionDB (as DBAgentConfig writes it), validated.</summary>
    ''' <param name="bValidateServer">True when it is to hold a service configuration.</param>
    Public Function ReadAndValidateDB(ConnectionDB As String, bValidateServer As Boolean, Modulename As String) As DBAgentConfig
        Dim DB As New DBAgentConfig
        DB.EnforceConstraints = False
        Using Reader As New IO.StringReader(ConnectionDB)
            DB.ReadXml(Reader, XmlReadMode.IgnoreSchema)
        End Using
        ValidateConfigDB(DB)
        DB.EnforceConstraints = True
        If bValidateServer AndAlso DB.ServiceConfigs.Count = 0 Then Throw New MELRADEXException(m_Common, Nothing, 0, "The agent configuration holds no service configuration. " & Modulename, MELRADEXCommon.EventSeverity.SysError, MELRADEXCommon.EventCategory.Configuration)
        Return DB
    End Function

    ''' <summary>Drops the listen ports and connections whose service configuration DB does not hold.</summary>
    Public Sub ValidateConfigDB(DB As DBAgentConfig)
        Dim Services As New HashSet(Of Guid)(DB.ServiceConfigs.Select(Function(s) s.ServiceConfigId))
        For Each Port As DBAgentConfig.AgentConfigsRow In DB.AgentConfigs.Where(Function(a) Not Services.Contains(a.ServiceConfigId)).ToList
            DB.AgentConfigs.Rows.Remove(Port)
        Next
        For Each Connection As DBAgentConfig.AgentConnectionsRow In DB.AgentConnections.Where(Function(c) Not Services.Contains(c.SourceServiceConfigId) OrElse Not Services.Contains(c.DestServiceConfigId)).ToList
            DB.AgentConnections.Rows.Remove(Connection)
        Next
    End Sub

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

    ''' <summary>
    ''' Takes the rows of NewDBAgentConfig, sent by the computer myHostName, into this computer's
    ''' agent configuration (a row of the same key is replaced) and writes it to its file.
    ''' </summary>
    Public Sub MergeConfiguration(NewDBAgentConfig As DBAgentConfig, myHostName As String)
        If m_Common.cMELRADEXLog.LogIsActive Then m_Common.cMELRADEXLog.InsertMsg("Merging the agent configuration of " & myHostName, True, True)
        SyncLock ServiceConfig.s_DB
            ServiceConfig.s_DB.Merge(NewDBAgentConfig, False, MissingSchemaAction.Ignore)
            ServiceConfig.WriteXMLDatabase()
        End SyncLock
    End Sub
End Class
