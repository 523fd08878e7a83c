' Answers a service-contract request for the agent configuration by returning it as an XML string.
' GetConfiguration loads a DBAgentConfig dataset, either from a config file in the shared data
' folder when IsSureSync7 is set or from m_clsValriRia.CloneConfigDataset otherwise, and validates
' it. It then returns the dataset whole or builds a reduced copy for the caller's machine. Rows
' copied into the reduced copy get the fixed DBGUID and fresh ids. The call is bracketed by
' MELRADEX_RoutinePush and MELRADEX_RoutinePop, and any exception reaches the client as a
' FaultException carrying the formatted message.
Imports DorleTra
Imports MELRADEXMsgManager4
Imports ZendaTec.CommandRequest
Imports ValriRiaLib
Imports System.ServiceModel

Partial Public Class MELRADEXStatus
    Inherits AltaNix.MELRADEXServiceBase
    Implements ZendaTec.IMELRADEXStatus

    ''' <summary>
    ''' Options is cast to GetConfigurationOptions flags. Everything returns the validated source
    ''' dataset. Any other value builds a new dataset: the LocalConnection bit pulls in each
    ''' computer's primary service config, and when IsSureSync7 is off, routes are rebuilt for
    ''' TargetMachineName. The result is Nothing when the config file is missing or when the result
    ''' has no ServiceConfigs rows.
    ''' </summary>
    Public Function GetConfiguration(ByVal Options As Integer) As String Implements ZendaTec.IMELRADEXStatus.GetConfiguration
        Dim TraceId As Integer
        ' Static, so the Guid is parsed once and reused on later calls. Every service config, and
        ' the SourceDatabases row, in the reduced dataset is stamped with this DBGUID instead of
        ' the one in the source.
        Static MySureSync6DBGuid As Guid = New Guid("{16F6B3D7-09F9-488B-A8C7-2C22DBD8E1F9}")
        ' Bracketed because CStr is a Visual Basic keyword. It stays Nothing unless the dataset is
        ' serialized near the end.
        Dim [CStr] As String = Nothing

        Try
            cMELRADEX.LogTaskId = m_ServiceLogTaskId
            ' TraceId is declared outside the Try so that the Finally block can pass it back to
            ' MELRADEX_RoutinePop.
            TraceId = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".GetConfiguration", FileLogFunctions.TraceEvents.StartEnd)

            Dim MyOptions As GetConfigurationOptions = Options
            Dim TargetMachineName As String = ""
            Dim OtherMachine As String = ""
            Dim sourceServiceConfigId As Guid
            ' Fills the three locals. sourceServiceConfigId later chooses which source service
            ' config to copy for the caller's machine, and TargetMachineName is the computer the
            ' route rows are built for.
            ExtractHeaderValues(sourceServiceConfigId, OtherMachine, TargetMachineName)

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg($"Options={MyOptions}, SourceMachine={TargetMachineName}", True, True)
            End If
            Dim sourceDBAgentConfig As New DBAgentConfig
            If cMELRADEX.IsSureSync7 Then
                Dim filepath As String = cMELRADEX.SharedDataFolderForProductVersion & "MELRADEXComServiceAgent.config"
                cMELRADEX.cMELRADEXLog.InsertMsg($"Reading configuration from {filepath}", True, True)
                If IO.File.Exists(filepath) Then
                    With sourceDBAgentConfig
                        ' Constraints are switched off and old rows are cleared before ReadXml, so
                        ' rows can load in any order without tripping relations. The constraints
                        ' are turned back on only after validation.
                        .EnforceConstraints = False
                        .Clear()
                        .ReadXml(filepath, System.Data.XmlReadMode.Auto)
                    End With
                Else
                    cMELRADEX.cMELRADEXLog.InsertMsg("No configuration database found. ", True, True)
                    ' Exit Try jumps to Finally with [CStr] still Nothing, so the caller gets
                    ' Nothing rather than a fault.
                    Exit Try
                End If
            Else
                sourceDBAgentConfig = m_clsValriRia.CloneConfigDataset()

                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    ' DetailLevel And ServiceDetail is nonzero only when that bit is set, so the
                    ' full row dump is written only in debug mode or at service-detail logging.
                    If cMELRADEX.DebugMode OrElse (cMELRADEX.cMELRADEXLog.DetailLevel And FileLogFunctions.TraceEvents.ServiceDetail) Then
                        cMELRADEX.cMELRADEXLog.InsertMsg($"From CloneConfigDataset: {Environment.NewLine}{MELRADEXDBLib4.MELRADEXAdoNet.DisplayDatasetRows(sourceDBAgentConfig, True)}", True, True)
                    End If
                End If

            End If
            m_clsValriRia.ValidateConfigDB(sourceDBAgentConfig)
            ' AcceptChanges marks every row unchanged before constraints are enforced. Setting
            ' EnforceConstraints to True on the next line throws if the loaded rows break a key or
            ' relation, and the Catch block turns that into a fault.
            sourceDBAgentConfig.AcceptChanges()
            sourceDBAgentConfig.EnforceConstraints = True

            Dim targetDBAgentConfig As DBAgentConfig
            ' An equality test, so only the exact Everything value returns the source dataset; a
            ' combination of Everything with another bit takes the reduced path.
            If MyOptions = GetConfigurationOptions.Everything Then
                targetDBAgentConfig = sourceDBAgentConfig
            Else
                targetDBAgentConfig = New Global.ValriRiaLib.DBAgentConfig

                ' The reduced dataset gets exactly one SourceDatabases row. It carries the fixed
                ' DBGUID, a 1900-01-01 DBDateZero and the schema version reported by
                ' m_clsValriRia.
                Dim targetSourceDatabasesRow As DBAgentConfig.SourceDatabasesRow = targetDBAgentConfig.SourceDatabases.NewSourceDatabasesRow
                targetSourceDatabasesRow.AlterDate = System.DateTime.UtcNow
                targetSourceDatabasesRow.DBDateZero = New Date(1900, 1, 1)
                targetSourceDatabasesRow.DBGUID = MySureSync6DBGuid
                targetSourceDatabasesRow.Description = "GetConfiguration dataset"
                targetSourceDatabasesRow.Flags = 0
                targetSourceDatabasesRow.SchemaVersion = m_clsValriRia.DBSchemaVersion
                targetDBAgentConfig.SourceDatabases.AddSourceDatabasesRow(targetSourceDatabasesRow)
                For Each sourceServiceConfigsRow As DBAgentConfig.ServiceConfigsRow In sourceDBAgentConfig.ServiceConfigs.Rows
                    ' Without the LocalConnection bit this loop adds nothing, and the reduced
                    ' dataset holds only what the route rebuild below adds.
                    If (MyOptions And GetConfigurationOptions.LocalConnection) Then
                        If sourceServiceConfigsRow.Flags And DBAgentConfig.ServiceConfigsRow.Flags_Columns.PrimaryServiceForComputer Then
                            Dim compname As String = sourceServiceConfigsRow.ComputerName.ToUpperInvariant
                            ' Keeps one service config per computer, comparing names with
                            ' ToUpperInvariant. If "hostA" is already copied, a later primary row
                            ' for "HOSTA" is skipped. Select(True).FirstOrDefault yields False
                            ' when nothing matches.
                            If Not targetDBAgentConfig.ServiceConfigs.Where(Function(s) s.ComputerName.ToUpperInvariant = compname).Select(Function(s) True).FirstOrDefault() Then
                                Dim targetServiceConfig As DBAgentConfig.ServiceConfigsRow = targetDBAgentConfig.ServiceConfigs.NewServiceConfigsRow()
                                MELRADEXDBLib4.MELRADEXAdoNet.CopyDataRow(sourceDBAgentConfig.ServiceConfigs, sourceServiceConfigsRow, targetServiceConfig)
                                targetServiceConfig.DBGUID = MySureSync6DBGuid
                                ' And Not clears only the CopiedForImportToNewDB bit and leaves
                                ' the other flags as copied.
                                targetServiceConfig.Flags = targetServiceConfig.Flags And Not DBAgentConfig.ServiceConfigsRow.Flags_Columns.CopiedForImportToNewDB
                                ' A new id is given so that it cannot clash with the caller's
                                ' rows. The agent configs below are re-parented to this id.
                                targetServiceConfig.ServiceConfigId = Guid.NewGuid
                                targetDBAgentConfig.ServiceConfigs.AddServiceConfigsRow(targetServiceConfig)
                                For Each targetAgentConfig As Global.ValriRiaLib.DBAgentConfig.AgentConfigsRow In sourceServiceConfigsRow.GetAgentConfigsRows()
                                    ' The loop variable named targetAgentConfig holds the source
                                    ' row. VB evaluates And before OrElse, so under IsSureSync7
                                    ' every agent config of the service is copied; otherwise only
                                    ' those carrying the LocalServiceConfig flag are copied.
                                    If cMELRADEX.IsSureSync7 OrElse targetAgentConfig.Flags And DBAgentConfig.AgentConfigsRow.Flags_Columns.LocalServiceConfig Then
                                        Dim sourceAgentConfig As Global.ValriRiaLib.DBAgentConfig.AgentConfigsRow = targetDBAgentConfig.AgentConfigs.NewAgentConfigsRow()
                                        MELRADEXDBLib4.MELRADEXAdoNet.CopyDataRow(sourceDBAgentConfig.AgentConfigs, targetAgentConfig, sourceAgentConfig)
                                        sourceAgentConfig.AgentConfigId = System.Guid.NewGuid
                                        sourceAgentConfig.ServiceConfigId = targetServiceConfig.ServiceConfigId
                                        sourceAgentConfig.Flags = sourceAgentConfig.Flags Or DBAgentConfig.AgentConfigsRow.Flags_Columns.ConfigAutoCreated
                                        targetDBAgentConfig.AgentConfigs.AddAgentConfigsRow(sourceAgentConfig)
                                    End If
                                Next
                            End If
                        End If
                    End If

                Next
                ' The route rebuild runs only when IsSureSync7 is off.
                If Not cMELRADEX.IsSureSync7 Then
                    Dim ComputerNameUpper As String = TargetMachineName.ToUpperInvariant
                    ' A service config for the caller's machine may already exist from the
                    ' LocalConnection loop; the name match ignores case.
                    Dim destServiceConfig As DBAgentConfig.ServiceConfigsRow = targetDBAgentConfig.ServiceConfigs.
                        Where(Function(s) s.ComputerName.ToUpperInvariant = ComputerNameUpper).
                        Select(Function(s) s).FirstOrDefault()
                    If destServiceConfig Is Nothing Then
                        'default service config with no agent config routes for agents on another machine
                        destServiceConfig = targetDBAgentConfig.ServiceConfigs.NewServiceConfigsRow()
                        ' Ordering by DBGUID makes the pick deterministic if several source rows
                        ' share the service config id. When no row matches, the else branch builds
                        ' a blank service config instead.
                        Dim copyFrom As DBAgentConfig.ServiceConfigsRow =
                        sourceDBAgentConfig.ServiceConfigs.
                        Where(Function(s) s.ServiceConfigId = sourceServiceConfigId).
                        OrderBy(Function(s) s.DBGUID).
                        Select(Function(s) s).FirstOrDefault()
                        If copyFrom IsNot Nothing Then
                            MELRADEXDBLib4.MELRADEXAdoNet.CopyDataRow(sourceDBAgentConfig.ServiceConfigs, copyFrom, destServiceConfig)
                            destServiceConfig.DBGUID = MySureSync6DBGuid
                            destServiceConfig.Flags = destServiceConfig.Flags And Not DBAgentConfig.ServiceConfigsRow.Flags_Columns.CopiedForImportToNewDB
                            destServiceConfig.ServiceConfigId = Guid.NewGuid
                        Else
                            ' The defaults are zero or empty except for ComputerName, set to
                            ' TargetMachineName, CertFindType 7, SystemLimitPercentOfNet 1 and a
                            ' new id.
                            destServiceConfig.AgentOptions = 0
                            destServiceConfig.AlterDate = DateTime.UtcNow
                            destServiceConfig.AlterUser = "System"
                            destServiceConfig.CertFindType = 7
                            destServiceConfig.CertMatchValue = ""
                            destServiceConfig.ComputerName = TargetMachineName
                            destServiceConfig.DBGUID = MySureSync6DBGuid
                            destServiceConfig.Flags = 0
                            destServiceConfig.MaxDiskBusy = 0
                            destServiceConfig.MaxFileCopies = 0
                            destServiceConfig.SendIPAddress = ""
                            destServiceConfig.ServerId = 0
                            destServiceConfig.ServiceConfigId = Guid.NewGuid
                            destServiceConfig.SID = ""
                            destServiceConfig.SystemLimitBytesPerMS = 0
                            destServiceConfig.SystemLimitPercentOfNet = 1
                            destServiceConfig.TracePath = ""
                            destServiceConfig.VersionMajor = 0
                            destServiceConfig.VersionMinor = 0
                        End If
                        targetDBAgentConfig.ServiceConfigs.AddServiceConfigsRow(destServiceConfig)
                    End If
                    ' Each connection is joined to its source service config, its destination
                    ' service config and its route agent config. A connection is kept when its
                    ' source service is on the local machine, its destination is the primary
                    ' service for its computer, and its route agent is not EndToEndDirect and has
                    ' LocalServiceConfig. ToList materializes the matches before rows are added.
                    For Each sourceConnection As DBAgentConfig.AgentConnectionsRow In sourceDBAgentConfig.AgentConnections.
                        Join(sourceDBAgentConfig.ServiceConfigs, Function(c) c.SourceServiceConfigId, Function(s) s.ServiceConfigId, Function(c, s) New With {.c = c, .s = s}).
                        Join(sourceDBAgentConfig.ServiceConfigs, Function(a) a.c.DestServiceConfigId, Function(d) d.ServiceConfigId, Function(a, d) New With {.a = a, .d = d}).
                        Join(sourceDBAgentConfig.AgentConfigs, Function(a) a.a.c.RouteAgentConfigId, Function(a) a.AgentConfigId, Function(c, a) New With {.c = c, .a = a}).
                        Where(Function(a) a.c.a.s.ComputerName.ToUpperInvariant = DorleTra.MachineName.LocalMachine.ComputerNameUpper AndAlso (a.c.d.Flags And DBAgentConfig.ServiceConfigsRow.Flags_Columns.PrimaryServiceForComputer) <> 0 AndAlso a.a.BindingType <> DBAgentConfig.AgentConfigsRow.BindingTypeEnum.EndToEndDirect AndAlso (a.a.Flags And DBAgentConfig.AgentConfigsRow.Flags_Columns.LocalServiceConfig) <> 0).
                        Select(Function(a) a.c.a.c).ToList()

                        ' create a default route to the equivalent service config on the other machine
                        Dim newConnection As DBAgentConfig.AgentConnectionsRow = targetDBAgentConfig.AgentConnections.NewAgentConnectionsRow()
                        ' The copied connection keeps the source values except its id and
                        ' SendIPAddress. It is then re-pointed so that it starts from the caller's
                        ' service config.
                        MELRADEXDBLib4.MELRADEXAdoNet.CopyDataRow(sourceDBAgentConfig.AgentConnections, sourceConnection, newConnection)
                        newConnection.ConnectionId = Guid.NewGuid
                        newConnection.SendIPAddress = ""
                        newConnection.SourceServiceConfigId = destServiceConfig.ServiceConfigId
                        ' add a route agent config below the new service config
                        Dim routeAgentConfig =
                        sourceDBAgentConfig.AgentConfigs.
                        Join(sourceDBAgentConfig.ServiceConfigs,
                        Function(a) a.ServiceConfigId,
                        Function(s) s.ServiceConfigId,
                        Function(a, s) New With {.a = a, .s = s}).
                        Where(Function(ac) sourceConnection.RouteAgentConfigId = ac.a.AgentConfigId AndAlso ac.s.ComputerName.ToUpper = cMELRADEX.MachineNameUpper).
                        Select(Function(ac) New With {.a = ac.a, .s = ac.s}).FirstOrDefault
                        ' routeAgentConfig, from the query above, is the source agent config named
                        ' by RouteAgentConfigId whose service config is on this machine. The
                        ' target service config for that same computer is then looked up by name,
                        ' ignoring case.
                        Dim routeServiceConfig As DBAgentConfig.ServiceConfigsRow =
                                targetDBAgentConfig.ServiceConfigs.
                                Where(Function(s) s.ComputerName.ToUpperInvariant = routeAgentConfig.s.ComputerName.ToUpperInvariant).
                                Select(Function(s) s).FirstOrDefault()
                        ' When the target has no service config for the route computer, both that
                        ' service config and its route agent config are copied with new ids, and
                        ' the connection is routed through the new agent config.
                        If routeServiceConfig Is Nothing Then
                            routeServiceConfig = targetDBAgentConfig.ServiceConfigs.NewServiceConfigsRow()
                            MELRADEXDBLib4.MELRADEXAdoNet.CopyDataRow(sourceDBAgentConfig.ServiceConfigs, routeAgentConfig.s, routeServiceConfig)
                            routeServiceConfig.DBGUID = MySureSync6DBGuid
                            routeServiceConfig.Flags = routeServiceConfig.Flags And Not DBAgentConfig.ServiceConfigsRow.Flags_Columns.CopiedForImportToNewDB
                            routeServiceConfig.ServiceConfigId = Guid.NewGuid
                            targetDBAgentConfig.ServiceConfigs.AddServiceConfigsRow(routeServiceConfig)
                            Dim newRouteAgentConfig As DBAgentConfig.AgentConfigsRow = targetDBAgentConfig.AgentConfigs.NewAgentConfigsRow()
                            MELRADEXDBLib4.MELRADEXAdoNet.CopyDataRow(sourceDBAgentConfig.AgentConfigs, routeAgentConfig.a, newRouteAgentConfig)
                            With newRouteAgentConfig
                                .AgentConfigId = Guid.NewGuid
                                .ServiceConfigId = routeServiceConfig.ServiceConfigId
                                .Flags = .Flags Or DBAgentConfig.AgentConfigsRow.Flags_Columns.ConfigAutoCreated
                                newConnection.RouteAgentConfigId = .AgentConfigId
                            End With
                            targetDBAgentConfig.AgentConfigs.AddAgentConfigsRow(newRouteAgentConfig)
                        Else
                            ' A port of 0 becomes DefaultTCPPort and an encryption type of 0
                            ' becomes the default type before matching. For example, a source
                            ' agent config with port 0 matches a target agent config whose port
                            ' equals DefaultTCPPort.
                            Dim portNumber As Integer = routeAgentConfig.a.PortNumber
                            If portNumber = 0 Then
                                portNumber = m_clsValriRia.DefaultTCPPort
                            End If
                            Dim encryptionType As Integer = 0
                            encryptionType = routeAgentConfig.a.EncryptionType
                            If encryptionType = 0 Then
                                encryptionType = CInt(ValriRiaLib.ConnectionConfig.DefaultEncryptionType)
                            End If
                            ' The search covers every agent config in the target dataset, not only
                            ' those under routeServiceConfig. The first row that matches port,
                            ' encryption type and binding type is reused.
                            Dim targetRouteAgentConfig As DBAgentConfig.AgentConfigsRow =
                                    targetDBAgentConfig.AgentConfigs.
                                    Where(Function(a) a.PortNumber = portNumber AndAlso a.EncryptionType = encryptionType AndAlso a.BindingType = routeAgentConfig.a.BindingType).
                                    Select(Function(a) a).FirstOrDefault()
                            If targetRouteAgentConfig Is Nothing Then
                                targetRouteAgentConfig = targetDBAgentConfig.AgentConfigs.NewAgentConfigsRow()
                                MELRADEXDBLib4.MELRADEXAdoNet.CopyDataRow(sourceDBAgentConfig.AgentConfigs, routeAgentConfig.a, targetRouteAgentConfig)
                                targetRouteAgentConfig.AgentConfigId = Guid.NewGuid
                                targetRouteAgentConfig.ServiceConfigId = routeServiceConfig.ServiceConfigId
                                targetRouteAgentConfig.Flags = targetRouteAgentConfig.Flags Or DBAgentConfig.AgentConfigsRow.Flags_Columns.ConfigAutoCreated
                                targetDBAgentConfig.AgentConfigs.AddAgentConfigsRow(targetRouteAgentConfig)
                            End If
                            newConnection.RouteAgentConfigId = targetRouteAgentConfig.AgentConfigId
                        End If
                        newConnection.RouteServiceConfigId = routeServiceConfig.ServiceConfigId
                        ' When the source connection routes straight to its destination, the new
                        ' connection uses the route service config as its destination too.
                        If sourceConnection.RouteServiceConfigId = sourceConnection.DestServiceConfigId Then
                            newConnection.DestServiceConfigId = newConnection.RouteServiceConfigId
                        Else
                            Dim destSourceServiceConfig As DBAgentConfig.ServiceConfigsRow =
                                    sourceDBAgentConfig.ServiceConfigs.
                                    Where(Function(s) s.ServiceConfigId = sourceConnection.DestServiceConfigId).
                                    Select(Function(s) s).FirstOrDefault()
                            ' The destination is found by computer name in the target. If it is
                            ' missing, it is copied from the source with the fixed DBGUID, the
                            ' import bit cleared and a new id.
                            Dim copyDestServiceConfig As DBAgentConfig.ServiceConfigsRow =
                                    targetDBAgentConfig.ServiceConfigs.
                                    Where(Function(s) s.ComputerName.ToUpperInvariant = destSourceServiceConfig.ComputerName.ToUpperInvariant).
                                    Select(Function(s) s).FirstOrDefault()
                            If (copyDestServiceConfig Is Nothing) Then
                                copyDestServiceConfig = targetDBAgentConfig.ServiceConfigs.NewServiceConfigsRow()
                                MELRADEXDBLib4.MELRADEXAdoNet.CopyDataRow(sourceDBAgentConfig.ServiceConfigs, destSourceServiceConfig, copyDestServiceConfig)
                                copyDestServiceConfig.DBGUID = MySureSync6DBGuid
                                copyDestServiceConfig.Flags = copyDestServiceConfig.Flags And Not DBAgentConfig.ServiceConfigsRow.Flags_Columns.CopiedForImportToNewDB
                                copyDestServiceConfig.ServiceConfigId = Guid.NewGuid
                                targetDBAgentConfig.ServiceConfigs.AddServiceConfigsRow(copyDestServiceConfig)
                            End If
                            newConnection.DestServiceConfigId = copyDestServiceConfig.ServiceConfigId
                        End If
                        ' The DBGUID of newConnection comes unchanged from the source connection.
                        ' A second source connection that carries the same DBGUID is therefore not
                        ' added.
                        If Not targetDBAgentConfig.AgentConnections.Where(Function(c) c.DBGUID = newConnection.DBGUID).Select(Function(c) True).FirstOrDefault() Then
                            targetDBAgentConfig.AgentConnections.AddAgentConnectionsRow(newConnection)
                        End If
                    Next
                End If

                ' Marks the built rows unchanged, so both the Everything and the reduced paths
                ' serialize a dataset with no pending changes.
                targetDBAgentConfig.AcceptChanges()
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                If cMELRADEX.DebugMode OrElse (cMELRADEX.cMELRADEXLog.DetailLevel And FileLogFunctions.TraceEvents.ServiceDetail) Then
                    cMELRADEX.cMELRADEXLog.InsertMsg($"GetConfiguration: {Environment.NewLine}{MELRADEXDBLib4.MELRADEXAdoNet.DisplayDatasetRows(targetDBAgentConfig, True)}", True, True)
                End If
            End If

            ' With no ServiceConfigs rows, [CStr] stays Nothing. ForceAllUTCTimes runs before the
            ' write.
            If targetDBAgentConfig.ServiceConfigs.Rows.Count > 0 Then
                MELRADEXDBLib4.MELRADEXAdoNet.ForceAllUTCTimes(targetDBAgentConfig)
                Using sw As New System.IO.StringWriter()
                    ' IgnoreSchema writes rows only, without an inline schema, so the reader must
                    ' supply the DBAgentConfig schema to load the string.
                    targetDBAgentConfig.WriteXml(sw, XmlWriteMode.IgnoreSchema)
                    [CStr] = sw.GetStringBuilder().ToString
                End Using
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg($"Returning dataset: {Environment.NewLine}{[CStr]}", True, True)
            End If
        Catch ex As Exception
            ' The error is recorded first, and then only the formatted message crosses the service
            ' boundary as a FaultException; the original exception type is not passed on.
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw New FaultException(DorleTra.MELRADEXException.MELRADEX_ExceptionMessage(ex))
        Finally
            ' This runs on every exit, including Exit Try and a thrown fault, so each RoutinePush
            ' has a matching pop.
            cMELRADEX.MELRADEX_RoutinePop(TraceId)
        End Try
        ' Reached after normal completion or Exit Try. It returns Nothing when no dataset was
        ' serialized.
        Return [CStr]
    End Function

End Class
