Partial Public Class ServiceConfig
    ''' <summary>The service configuration of MachineName (ValriRia's FindOrCreateServiceConfig), for the program's common object.</summary>
    Public Shared Function FindOrCreateServiceConfig(MachineName As String, Optional Program As String = "", Optional Flags As MFTEnums.AgentConfig_Flags = MFTEnums.AgentConfig_Flags.None,
                                                     Optional Binding As MFTEnums.BindingTypes = MFTEnums.BindingTypes.tcp, Optional Encryption As MFTEnums.EncryptionTypes = MFTEnums.EncryptionTypes.Default, Optional PortNo As Integer = 0,
                                                     Optional ConfigFlags As MFTEnums.Server_ServiceConfigsFlags = MFTEnums.Server_ServiceConfigsFlags.None) As ServiceConfig
        Return New ValriRia(MELRADEXMsgManager4.cMELRADEX).FindOrCreateServiceConfig(MachineName, Program, Flags, Binding, Encryption, PortNo, ConfigFlags)
    End Function

    ''' <summary>The agent configuration of the computers ServerNames, as the XML of an agent
    ''' configuration file, to be merged into another agent's.</summary>
    ''' <param name="AgentReg1">The login of the agent the copy is for; the copy carries no login.</param>
    Public Shared Function CloneDBtoXML(AgentReg1 As String, AgentReg2 As String, ServerNames As IEnumerable(Of String)) As String
        SyncLock s_DB
            Dim Copy As DBAgentConfig = CType(s_DB.Copy, DBAgentConfig)
            For Each Row In Copy.ServiceConfigs.Where(Function(r) Not ServerNames.Contains(r.ComputerName, StringComparer.OrdinalIgnoreCase)).ToList
                Dim RowId As Guid = Row.ServiceConfigId
                For Each Port In Copy.AgentConfigs.Where(Function(a) a.ServiceConfigId = RowId).ToList
                    Port.Delete()
                Next
                Row.Delete()
            Next
            Copy.AcceptChanges()
            Using Writer As New IO.StringWriter
                Copy.WriteXml(Writer)
                Return Writer.ToString
            End Using
        End SyncLock
    End Function
End Class
