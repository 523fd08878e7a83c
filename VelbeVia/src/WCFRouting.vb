' Builds and opens a WCF routing service from the agent configuration loaded under the name
' "Router", so that request-reply messages arriving on each configured listen port are forwarded
' to other agents. The constructor makes two passes over the listen ports. The first selects each
' port's routing rows and builds one ConnectionConfig per distinct target. The second creates an
' inbound endpoint per port, plus cached outbound endpoints and prefix filters that map each
' destination either straight to the target's services or to another router. The resulting filter
' table goes into a RoutingBehavior before the host opens, and Dispose aborts the host and
' disposes the MELRADEXCommon instance the router was given.
Imports System.ServiceModel.Routing
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher
Imports DorleTra
Imports MELRADEXMsgManager4
Imports ValriRiaLib

''' <summary>
''' Owns the ServiceHost for the lifetime of the object, and it is only torn down through Dispose.
''' </summary>
Public Class WCFRouting
    Implements IDisposable
    Private Const ModuleName As String = "WCFRouting"

    ''' <summary>
    ''' Stays Nothing when the configuration has no routings or no reachable targets, so Dispose has
    ''' to check it before aborting.
    ''' </summary>
    Protected WithEvents m_ServiceHost As ServiceHost

    Private m_ServiceConfig As ServiceConfig

    ''' <summary>
    ''' The router takes ownership of clsMELRADEX: Dispose disposes it and sets cMELRADEX to
    ''' Nothing.
    ''' </summary>
    Public Sub New(ByVal clsMELRADEX As MELRADEXCommon)
        ' Assigned before the Try block so that the Finally block's RoutinePop has an instance to
        ' call even when the push fails.
        cMELRADEX = clsMELRADEX

        Dim MELRADEXProcId As Integer

        Try

            ' Every RoutinePush in this class is paired with a RoutinePop in Finally using the
            ' returned id, which keeps the routine stack balanced on normal, early-exit and
            ' exception paths.
            MELRADEXProcId = cMELRADEX.MELRADEX_RoutinePush("WCFRouting.New", -2)

            Dim serviceName As String = "Router"

            m_ServiceConfig = New ServiceConfig(cMELRADEX, serviceName)
            m_ServiceConfig.LoadConfiguration()

            ' With no routing rows at all, the constructor returns without creating a host, so the
            ' object exists but listens on nothing.
            If m_ServiceConfig.DBConfig.AgentRoutings.Rows.Count = 0 Then
                Exit Sub
            End If

            Dim listenPortConns As New Dictionary(Of String, ConnectionConfig)
            Dim aOtherPort As String

            Dim conf As ConnectionConfig
            For Each conf In m_ServiceConfig.ListenPorts
                With conf
                    ' Ordering by DestinationConfigId groups each destination's rows for the
                    ' second pass. Within a group, PrimaryPath desc puts primary rows first, so
                    ' their endpoints lead each filter's endpoint list, and WCF routing treats the
                    ' later entries as backups.
                    .AgentRoutingsRows = m_ServiceConfig.DBConfig.AgentRoutings.Select("SourceConfigId='" & conf.AgentConfigsRow.AgentConfigId.ToString() & "'", "DestinationConfigId, PrimaryPath desc")
                    Dim routingRow As DBAgentConfig.AgentRoutingsRow
                    For Each routingRow In .AgentRoutingsRows
                        ' FindByAgentConfigId returns Nothing for an unknown TargetConfigId, and
                        ' the With block then throws, which ends construction through the Catch
                        ' block.
                        Dim row As DBAgentConfig.AgentConfigsRow = m_ServiceConfig.DBConfig.AgentConfigs.FindByAgentConfigId(routingRow.TargetConfigId)
                        With row
                            ' Targets are deduplicated on "BindingType|PortNumber|AgentConfigId".
                            ' Two targets with the same key share the ConnectionConfig made for
                            ' the first.
                            aOtherPort = String.Format("{0}|{1}|{2}", .BindingType, .PortNumber, .AgentConfigId)
                            If Not listenPortConns.ContainsKey(aOtherPort) Then
                                Dim newConf As New ConnectionConfig(m_ServiceConfig, Nothing, Nothing, row)
                                listenPortConns.Add(aOtherPort, newConf)
                            End If
                        End With
                    Next
                End With
            Next

            ' Returns with no host when no listen port has any routing rows whose source is that
            ' port's agent.
            If listenPortConns.Count = 0 Then
                Exit Sub
            End If

            ' The host runs the library RoutingService, and every endpoint here uses the
            ' IRequestReplyRouter contract, so only request-reply traffic is routed.
            m_ServiceHost = New ServiceHost(GetType(System.ServiceModel.Routing.RoutingService))
            Dim requestReplContract As ContractDescription = ContractDescription.GetContract(GetType(IRequestReplyRouter))

            Dim routingConfig As New RoutingConfiguration()

            Dim configEndps As New Dictionary(Of String, ServiceEndpoint)
            ' Second pass: reuses the AgentRoutingsRows stored on each listen port by the first
            ' pass.
            For Each arcConn In m_ServiceConfig.ListenPorts
                With arcConn
                    If .AgentRoutingsRows Is Nothing OrElse .AgentRoutingsRows.Length = 0 Then
                        Continue For
                    End If
                    ' Listen ports with any other binding type get no endpoint and no filters.
                    Select Case arcConn.BindingType
                        Case ConnectionConfig.BindingTypes.NetTcp,
                                ConnectionConfig.BindingTypes.BasicHttp,
                                ConnectionConfig.BindingTypes.WSDualHttp,
                                ConnectionConfig.BindingTypes.TempFileString,
                                ConnectionConfig.BindingTypes.WSHttp
                            ' Inbound address for this port, for example {base}/Router. All filter
                            ' prefixes below are built on this string, so they only match messages
                            ' sent to this port.
                            Dim cfgEndpointUri As String = .BaseUri.ToString() & "/" & serviceName
                            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Creating Endpoint: {0}", cfgEndpointUri) & vbCrLf & .ToString(), True, True)
                            End If
                            ' The inbound binding takes the port's own timeout, while the outbound
                            ' bindings below pass 0.
                            Dim cfgEndpointBinding As Channels.Binding = ValriRiaLib.ServiceConfig.CreateBinding(cMELRADEX, .BindingType, .EncryptionType, ServiceConfig.DefaultIOMaxBuffSize, True, .TimeoutSeconds)
                            Dim configuredEndpoint As New ServiceEndpoint(requestReplContract, cfgEndpointBinding, New EndpointAddress(cfgEndpointUri))
                            configuredEndpoint.Name = .Key
                            m_ServiceHost.AddServiceEndpoint(configuredEndpoint)

                            ' Rows arrive grouped by destination. A change of DestinationConfigId
                            ' flushes the previous group's filters into the table and starts a new
                            ' dictionary, and starting from Guid.Empty makes the first row open a
                            ' group.
                            Dim lastDestId As Guid = Guid.Empty
                            Dim listOfFills As Dictionary(Of String, FilterItem) = Nothing
                            Dim routingRow As DBAgentConfig.AgentRoutingsRow
                            For Each routingRow In .AgentRoutingsRows
                                If routingRow.DestinationConfigId <> lastDestId Then
                                    If listOfFills IsNot Nothing AndAlso listOfFills.Count > 0 Then
                                        Dim aFillItem As FilterItem
                                        For Each aFillItem In listOfFills.Values
                                            routingConfig.FilterTable.Add(aFillItem.Filter, aFillItem.FilterEndpoints)
                                        Next
                                    End If
                                    lastDestId = routingRow.DestinationConfigId
                                    listOfFills = New Dictionary(Of String, FilterItem)()
                                End If
                                Dim destinRow As DBAgentConfig.AgentConfigsRow = m_ServiceConfig.DBConfig.AgentConfigs.FindByAgentConfigId(routingRow.TargetConfigId)
                                Dim rowPort As String = String.Format("{0}|{1}|{2}", destinRow.BindingType, destinRow.PortNumber, destinRow.AgentConfigId)
                                ' The key is built the same way as in the first pass over the same
                                ' rows, so the lookup finds the ConnectionConfig created there.
                                Dim targetConfigConn As ConnectionConfig = listenPortConns.Item(rowPort)

                                With targetConfigConn
                                    ' A row whose target is its own destination is a direct route
                                    ' and gets three per-service filters. Any other row relays
                                    ' through the target's router.
                                    If routingRow.DestinationConfigId = routingRow.TargetConfigId Then
                                        Dim lCfgEndpointName As String = String.Format("{0}|{1}|{2}|MELRADEXStatus", destinRow.BindingType, destinRow.PortNumber, destinRow.AgentConfigId)
                                        Dim lCfgEndpoint As ServiceEndpoint = Nothing
                                        ' Outbound endpoints are cached by binding type, port,
                                        ' target and service name. One ServiceEndpoint is shared by
                                        ' every filter and listen port that reaches the same
                                        ' target service.
                                        If Not configEndps.TryGetValue(lCfgEndpointName, lCfgEndpoint) Then
                                            Dim lCfgEndpointBinding As Channels.Binding = ValriRiaLib.ServiceConfig.CreateBinding(cMELRADEX, targetConfigConn.BindingType, targetConfigConn.EncryptionType, ServiceConfig.DefaultIOMaxBuffSize, True, 0)
                                            Dim cfgEndpointUri2 As String = targetConfigConn.BaseUri.ToString() & "/MELRADEXStatus"
                                            lCfgEndpoint = New ServiceEndpoint(requestReplContract, lCfgEndpointBinding, New EndpointAddress(cfgEndpointUri2))
                                            ' Endpoint names take the form
                                            ' "{TargetConfigId}|{service}", so every port and
                                            ' filter reusing this cached endpoint reports the same
                                            ' name.
                                            lCfgEndpoint.Name = String.Format("{0}|MELRADEXStatus", routingRow.TargetConfigId.ToString())
                                            configEndps.Add(lCfgEndpointName, lCfgEndpoint)
                                        End If
                                        ' This is a prefix filter, so a message addressed to
                                        ' this path or anything under it matches. Example:
                                        ' listening at {base}/Router with destination id D
                                        ' gives the prefix {base}/Router/D/MELRADEXStatus.
                                        Dim lFilterAddy As String = cfgEndpointUri & "/" & routingRow.DestinationConfigId.ToString() & "/MELRADEXStatus"
                                        Dim lItem As FilterItem = Nothing
                                        If Not listOfFills.TryGetValue(lFilterAddy, lItem) Then
                                            lItem = New FilterItem()
                                            lItem.Filter = New Dispatcher.PrefixEndpointAddressMessageFilter(New EndpointAddress(lFilterAddy))
                                            listOfFills.Add(lFilterAddy, lItem)
                                        End If
                                        ' Appending in row order makes the endpoint list order
                                        ' follow PrimaryPath: a second row for the same
                                        ' destination and service adds a backup after the first.
                                        lItem.FilterEndpoints.Add(lCfgEndpoint)

                                        lCfgEndpointName = String.Format("{0}|{1}|{2}|MELRADEXFileJrnl", destinRow.BindingType, destinRow.PortNumber, destinRow.AgentConfigId)
                                        If Not configEndps.TryGetValue(lCfgEndpointName, lCfgEndpoint) Then
                                            Dim lCfgEndpointBinding As Channels.Binding = ValriRiaLib.ServiceConfig.CreateBinding(cMELRADEX, targetConfigConn.BindingType, targetConfigConn.EncryptionType, ServiceConfig.DefaultIOMaxBuffSize, True, 0)
                                            Dim cfgEndpointUri2 As String = targetConfigConn.BaseUri.ToString() & "/MELRADEXFileJrnl"
                                            lCfgEndpoint = New ServiceEndpoint(requestReplContract, lCfgEndpointBinding, New EndpointAddress(cfgEndpointUri2))
                                            lCfgEndpoint.Name = String.Format("{0}|MELRADEXFileJrnl", routingRow.TargetConfigId.ToString())
                                            configEndps.Add(lCfgEndpointName, lCfgEndpoint)
                                        End If
                                        lFilterAddy = cfgEndpointUri & "/" & routingRow.DestinationConfigId.ToString() & "/MELRADEXFileJrnl"
                                        lItem = Nothing
                                        If Not listOfFills.TryGetValue(lFilterAddy, lItem) Then
                                            lItem = New FilterItem()
                                            lItem.Filter = New Dispatcher.PrefixEndpointAddressMessageFilter(New EndpointAddress(lFilterAddy))
                                            listOfFills.Add(lFilterAddy, lItem)
                                        End If
                                        lItem.FilterEndpoints.Add(lCfgEndpoint)

                                        lCfgEndpointName = String.Format("{0}|{1}|{2}|FileIOService", destinRow.BindingType, destinRow.PortNumber, destinRow.AgentConfigId)
                                        If Not configEndps.TryGetValue(lCfgEndpointName, lCfgEndpoint) Then
                                            Dim lCfgEndpointBinding As Channels.Binding = ValriRiaLib.ServiceConfig.CreateBinding(cMELRADEX, targetConfigConn.BindingType, targetConfigConn.EncryptionType, ServiceConfig.DefaultIOMaxBuffSize, True, 0)
                                            Dim cfgEndpointUri2 As String = targetConfigConn.BaseUri.ToString() & "/FileIOService"
                                            lCfgEndpoint = New ServiceEndpoint(requestReplContract, lCfgEndpointBinding, New EndpointAddress(cfgEndpointUri2))
                                            lCfgEndpoint.Name = String.Format("{0}|FileIOService", routingRow.TargetConfigId.ToString())
                                            configEndps.Add(lCfgEndpointName, lCfgEndpoint)
                                        End If
                                        lFilterAddy = cfgEndpointUri & "/" & routingRow.DestinationConfigId.ToString() & "/FileIOService"
                                        lItem = Nothing
                                        If Not listOfFills.TryGetValue(lFilterAddy, lItem) Then
                                            lItem = New FilterItem()
                                            lItem.Filter = New Dispatcher.PrefixEndpointAddressMessageFilter(New EndpointAddress(lFilterAddy))
                                            listOfFills.Add(lFilterAddy, lItem)
                                        End If
                                        lItem.FilterEndpoints.Add(lCfgEndpoint)
                                    Else
                                        ' The relay cache key includes the destination because the
                                        ' relay URI ends with it. Two destinations through the
                                        ' same router get separate endpoints, while two ports
                                        ' relaying the same destination share one.
                                        Dim newCfgEndpointName As String = String.Format("{0}|{1}|{2}|{3}|{4}", destinRow.BindingType, destinRow.PortNumber, destinRow.AgentConfigId, serviceName, routingRow.DestinationConfigId)
                                        Dim newCfgEndpoint As ServiceEndpoint = Nothing
                                        If Not configEndps.TryGetValue(newCfgEndpointName, newCfgEndpoint) Then
                                            Dim newCfgEndpointBinding As Channels.Binding = ValriRiaLib.ServiceConfig.CreateBinding(cMELRADEX, targetConfigConn.BindingType, targetConfigConn.EncryptionType, ServiceConfig.DefaultIOMaxBuffSize, True, 0)
                                            ' The relay target is the other router's inbound path
                                            ' followed by the destination id, for example
                                            ' {targetBase}/Router/D.
                                            Dim newCfgEndpointUri As String = targetConfigConn.BaseUri.ToString() & "/" & serviceName & "/" & routingRow.DestinationConfigId.ToString()
                                            newCfgEndpoint = New ServiceEndpoint(requestReplContract, newCfgEndpointBinding, New EndpointAddress(newCfgEndpointUri))
                                            newCfgEndpoint.Name = String.Format("{0}|{1}", routingRow.TargetConfigId.ToString(), serviceName)
                                            configEndps.Add(newCfgEndpointName, newCfgEndpoint)
                                        End If
                                        Dim lFilterAddy As String = cfgEndpointUri & "/" & routingRow.DestinationConfigId.ToString()
                                        ' Where this destination also has a direct row, its messages
                                        ' match that row's service filters, so the relay joins their
                                        ' endpoint lists in row order rather than adding a filter
                                        ' that would match the same messages as well.
                                        Dim lDestId As Guid = routingRow.DestinationConfigId
                                        Dim lFilterAddys As String() = {lFilterAddy}
                                        ' The check covers all of this port's rows, not only
                                        ' earlier ones. Example: with rows (D→D primary) and
                                        ' (D→R), each of the three D service filters ends up with
                                        ' the list [D's service endpoint, R relay].
                                        If Array.Exists(arcConn.AgentRoutingsRows, Function(r) CType(r, DBAgentConfig.AgentRoutingsRow).DestinationConfigId = lDestId AndAlso CType(r, DBAgentConfig.AgentRoutingsRow).TargetConfigId = lDestId) Then
                                            lFilterAddys = {lFilterAddy & "/MELRADEXStatus", lFilterAddy & "/MELRADEXFileJrnl", lFilterAddy & "/FileIOService"}
                                        End If
                                        For Each lFilterAddy In lFilterAddys
                                            Dim lItem As FilterItem = Nothing
                                            If Not listOfFills.TryGetValue(lFilterAddy, lItem) Then
                                                lItem = New FilterItem()
                                                lItem.Filter = New Dispatcher.PrefixEndpointAddressMessageFilter(New EndpointAddress(lFilterAddy))
                                                listOfFills.Add(lFilterAddy, lItem)
                                            End If
                                            ' Under Mono the routing behavior adds its SOAP processing
                                            ' to an endpoint once for each list that holds it, and
                                            ' fails on the second, so each further list gets a copy.
                                            If lFilterAddy <> lFilterAddys(0) Then
                                                ' The copy shares the original's binding and address
                                                ' objects. Because newCfgEndpoint is reassigned, the
                                                ' third list gets a copy of the second, while only
                                                ' the first list holds the cached original.
                                                newCfgEndpoint = New ServiceEndpoint(requestReplContract, newCfgEndpoint.Binding, newCfgEndpoint.Address) With {.Name = newCfgEndpoint.Name}
                                            End If
                                            lItem.FilterEndpoints.Add(newCfgEndpoint)
                                        Next
                                    End If

                                End With
                            Next

                            ' Flushes the last destination group, which the change check inside
                            ' the loop never reaches.
                            If listOfFills IsNot Nothing AndAlso listOfFills.Count > 0 Then
                                Dim aFillItem As FilterItem
                                For Each aFillItem In listOfFills.Values
                                    routingConfig.FilterTable.Add(aFillItem.Filter, aFillItem.FilterEndpoints)
                                Next
                            End If

                            Exit Select
                    End Select
                End With
            Next

            ' The routing behavior is added only after every filter is in the table and before
            ' Open, so the service starts with the complete table.
            m_ServiceHost.Description.Behaviors.Add(New System.ServiceModel.Routing.RoutingBehavior(routingConfig))

            ' If Open throws, m_ServiceHost stays assigned and a later Dispose aborts it.
            m_ServiceHost.Open()

        Catch ex As Exception
            ' The exception is handed to MELRADEX_AssertErrAttach and then rethrown unchanged, so
            ' callers still see construction fail.
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            ' If the push itself threw, MELRADEXProcId is still 0 when it is popped here.
            cMELRADEX.MELRADEX_RoutinePop(MELRADEXProcId)
        End Try
    End Sub

    ''' <summary>
    ''' Only pushes and pops its routine entry and does nothing else, and nothing shown here calls
    ''' it.
    ''' </summary>
    Private Sub LoadRoutingConfig()
        Dim MELRADEXProcId As Integer
        Try

            MELRADEXProcId = cMELRADEX.MELRADEX_RoutinePush("WCFRouting.LoadRoutingConfig", -2)

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(MELRADEXProcId)
        End Try
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean 'To Detect redundant calls

    ''' <summary>
    ''' Cleanup runs only on the first call, only when disposing is True, and only while
    ''' MELRADEXCommon is initialized. The flag is set in every case, so a call with disposing False
    ''' also blocks any later cleanup.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        Dim MELRADEXProcId As Integer

        If Not Me.disposedValue Then
            If disposing Then
                If IsMELRADEXCommonInitialized Then
                    Try
                        MELRADEXProcId = cMELRADEX.MELRADEX_RoutinePush("WCFRouting.Dispose", -2)

                        If m_ServiceHost IsNot Nothing Then
                            ' Abort tears the host down at once instead of waiting for in-flight
                            ' messages as Close would, and it also handles a host whose Open
                            ' failed.
                            m_ServiceHost.Abort()
                        End If
                    Catch ex As Exception
                        ' Failures during teardown are reported rather than rethrown, so the
                        ' Finally block still releases MELRADEXCommon.
                        MELRADEX_AssertNotify(ex, "", "", MsgBoxStyle.Critical)
                    Finally
                        ' The pop has to come before cMELRADEX is disposed and cleared, because it
                        ' calls through that same instance.
                        cMELRADEX.MELRADEX_RoutinePop(MELRADEXProcId)
                        ' Any later use of cMELRADEX after this point sees Nothing.
                        cMELRADEX.Dispose()
                        cMELRADEX = Nothing
                    End Try
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ''' <summary>
    ''' Calls Dispose(True) and then suppresses finalization.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

    ''' <summary>
    ''' Pairs one prefix filter with an ordered endpoint list so that rows sharing a filter address
    ''' add to the same list before it is put in the FilterTable. The list order gives the primary
    ''' endpoint first and the backups after it.
    ''' </summary>
    Private Class FilterItem

        Public Filter As MessageFilter
        Public FilterEndpoints As List(Of ServiceEndpoint) = New List(Of ServiceEndpoint)()

    End Class

End Class
