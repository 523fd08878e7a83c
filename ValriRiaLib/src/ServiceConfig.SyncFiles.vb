Partial Public Class ServiceConfig
    ''' <summary>The service configuration of MachineName, for the program's common object. A computer
    ''' without one gets one, and a configuration without listen ports gets one of Binding,
    ''' Encryption and PortNo, with Flags.</summary>
    ''' <param name="Program">Not used; every program of a computer shares its configuration.</param>
    ''' <param name="TimeoutSeconds">The timeout of the new listen port; 0 for the binding's default.</param>
    Public Shared Function FindOrCreateServiceConfig(MachineName As String, Optional Program As String = "", Optional Flags As MFTEnums.AgentConfig_Flags = 0,
                                                     Optional Binding As MFTEnums.BindingTypes = MFTEnums.BindingTypes.tcp, Optional Encryption As MFTEnums.EncryptionTypes = 0,
                                                     Optional PortNo As Integer = 0, Optional TimeoutSeconds As Integer = 0) As ServiceConfig
        SyncLock s_DB
            Dim Row As DBAgentConfig.ServiceConfigsRow = FindRow(MachineName)
            If Row Is Nothing Then
                Row = s_DB.ServiceConfigs.NewServiceConfigsRow
                Row.ServiceConfigId = Guid.NewGuid
                Row.ComputerName = MachineName
                s_DB.ServiceConfigs.AddServiceConfigsRow(Row)
            End If
            Dim RowId As Guid = Row.ServiceConfigId
            If Not s_DB.AgentConfigs.Any(Function(a) a.ServiceConfigId = RowId) Then
                Dim Port As DBAgentConfig.AgentConfigsRow = s_DB.AgentConfigs.NewAgentConfigsRow
                Port.AgentConfigId = Guid.NewGuid
                Port.ServiceConfigId = RowId
                Port.BindingType = Binding
                Port.EncryptionType = Encryption
                Port.PortNumber = PortNo
                Port.Flags = Flags
                Port.TimeoutSeconds = TimeoutSeconds
                s_DB.AgentConfigs.AddAgentConfigsRow(Port)
            End If
            Return New ServiceConfig(MELRADEXMsgManager4.cMELRADEX, Row)
        End SyncLock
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
