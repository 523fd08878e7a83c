Imports System.Configuration
Imports System.Security.Cryptography.X509Certificates
Imports DorleTra
Imports MELRADEXThrottleLib
Imports MELRADEXEnumLib
Imports ValriRiaLib
Imports MELRADEXLicenseLib4

Public MustInherit Class MELRADEXServiceBase
    'Declare variables global to class
    Protected ModuleName As String = "MELRADEXServiceBase"

    Protected m_clsMELRADEX As MELRADEXCommon
    Protected WithEvents m_ServiceHost As ServiceModel.ServiceHost

    Dim m_MaxMessageSize As Integer
    Private _ServiceName As String
    Public ReadOnly Property ServiceName As String
        Get
            Return _ServiceName
        End Get
    End Property
    Private _ServiceConfig As ServiceConfig
    Public ReadOnly Property ServiceConfig As ServiceConfig
        Get
            Return _ServiceConfig
        End Get
    End Property

    Public ReadOnly Property MaxMessageSize As Integer
        Get
            Return m_MaxMessageSize
        End Get
    End Property

    Public ReadOnly Property ServiceHost As ServiceModel.ServiceHost
        Get
            Return m_ServiceHost
        End Get
    End Property

    ''' <summary>
    ''' MASTER routine for creating and opening the service host, and configuring its endpoints. 
    ''' </summary>
    ''' <param name="ServiceContractType"></param>
    ''' <param name="ServiceName"></param>
    ''' <param name="clsValriRia">Configuration class.</param>
    ''' <param name="Extension">Extensions, Default=Nothing.</param>
    ''' <param name="MaxMessageSize">Max size of message which can be exchanged with the the instance of the service host.
    '''    Default=0(Determine from context)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function StartService(ByVal ServiceContractType As Type, ByVal ServiceName As String, _
                                 ByVal clsValriRia As ValriRiaLib.ValriRia, _
                                 Optional ByVal Extension As ServiceModel.IExtension(Of System.ServiceModel.ServiceHostBase) = Nothing, _
                                 Optional ByVal MaxMessageSize As Integer = 0, _
                                 Optional ByVal UdpServiceContractType As Type = Nothing) As ServiceModel.ServiceHost

        Dim objHost As ServiceModel.ServiceHost = Nothing
        Dim Index As Integer

        Try
            Dim Routine As String = ModuleName & ".StartService"
            Index = m_clsMELRADEX.MELRADEX_RoutinePush(Routine, -2)

            _ServiceName = ServiceName
            Dim ComputerRole As MFTEnums.AgentConfig_Flags = MFTEnums.AgentConfig_Flags.SQM_Server
            Dim BindingType As MFTEnums.BindingTypes = MFTEnums.BindingTypes.tcp
            Dim EncryptionType As MFTEnums.EncryptionTypes = MFTEnums.EncryptionTypes.Default

            ' Initialize the server-side configuration for this service instance.
            _ServiceConfig = clsValriRia.FindOrCreateServiceConfig(MachineName.LocalMachine.ComputerName, "", ComputerRole, BindingType, EncryptionType, 0)

            ' Initialize the maxmessagesize for this service instance if not specified by the caller.
            If MaxMessageSize = 0 Then
                If ServiceName.EndsWith("FileIOService") Then
                    MaxMessageSize = clsValriRia.DefaultIOMaxBuffSize
                Else
                    MaxMessageSize = clsValriRia.DefaultMaxBuffSize
                End If
            End If

            ' Save the service parameters for use by other closures.
            m_MaxMessageSize = MaxMessageSize

            ' Spew
            m_clsMELRADEX.cMELRADEXLog.InsertMsg(String.Format("ServiceName={0}, MaxMessageSize={1:n0}", ServiceName, MaxMessageSize), True, True)

            If Len(ServiceConfig.TracePath) > 0 AndAlso Len(m_clsMELRADEX.cMELRADEXLog.LogFolder) = 0 Then
                m_clsMELRADEX.cMELRADEXLog.LogFolder = ServiceConfig.TracePath
            End If

            ' Optionally enable logging when we establish the connection.  
            If ServiceName.EndsWith("FileIOService") Then
                ' Enable logging as defined by the configuration if nothing specified by the client.
                If (ServiceConfig.ConfigFlags And MFTEnums.Server_ServiceConfigsFlags.TraceSQMFileIOService) Then
                    m_clsMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
                ElseIf (ServiceConfig.ConfigFlags And MFTEnums.Server_ServiceConfigsFlags.TraceSQMFileIOService_Verbose) Then
                    m_clsMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
                End If

            ElseIf ServiceName.EndsWith("MELRADEXStatus") Then
                ' Enable logging as defined by the configuration if nothing specified by the client.
                If (ServiceConfig.ConfigFlags And MFTEnums.Server_ServiceConfigsFlags.TraceMELRADEXStatusService) Then
                    m_clsMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
                ElseIf (ServiceConfig.ConfigFlags And MFTEnums.Server_ServiceConfigsFlags.TraceMELRADEXStatusService_Verbose) Then
                    m_clsMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
                End If

            ElseIf ServiceName.EndsWith("MELRADEXFileJrnl") Then
                If (ServiceConfig.ConfigFlags And MFTEnums.Server_ServiceConfigsFlags.TraceMELRADEXFileJrnl) Then
                    m_clsMELRADEX.cMELRADEXLog.LogStart(True, True, 0)
                ElseIf (ServiceConfig.ConfigFlags And MFTEnums.Server_ServiceConfigsFlags.TraceMELRADEXFileJrnl_Verbose) Then
                    m_clsMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
                End If

            End If

            ' Create the service host 
            m_ServiceHost = New ServiceModel.ServiceHost(Me, ServiceConfig.BaseAddresses(ServiceName, m_clsMELRADEX.DebugMode))

            Dim throttle As New ServiceModel.Description.ServiceThrottlingBehavior()
            With throttle
                .MaxConcurrentCalls = 5000
                .MaxConcurrentInstances = 1000
                .MaxConcurrentSessions = 10000
            End With
            ' Add a throttle behaviour so that limits can be modified in the future.
            ' It is strongly recommened to keep these values.  They dramatically affect throughput and reliability of this service.
            m_ServiceHost.Description.Behaviors.Add(throttle)

            ' Add defensive debug code to connect to any service host on the local machine, even if it's not
            ' specifically addressed to this machine.
            If m_clsMELRADEX.DebugMode Then
                Dim debugServiceBehavior As System.ServiceModel.Description.ServiceDebugBehavior = m_ServiceHost.Description.Behaviors.Find(Of System.ServiceModel.Description.ServiceDebugBehavior)()
                If debugServiceBehavior Is Nothing Then
                    debugServiceBehavior = New System.ServiceModel.Description.ServiceDebugBehavior()
                    debugServiceBehavior.IncludeExceptionDetailInFaults = True
                    m_ServiceHost.Description.Behaviors.Add(debugServiceBehavior)
                Else
                    debugServiceBehavior.IncludeExceptionDetailInFaults = True
                End If

                Dim metadata As New System.ServiceModel.Description.ServiceMetadataBehavior()
                metadata.HttpGetEnabled = True
                m_ServiceHost.Description.Behaviors.Add(metadata)
                If m_clsMELRADEX.cMELRADEXLog.LogIsActive Then
                    m_clsMELRADEX.cMELRADEXLog.InsertMsg("Adding endpoint for metadata exchange at http://localhost:8000/" & ServiceName & "/mex", True, True)
                End If
                m_ServiceHost.AddServiceEndpoint(GetType(System.ServiceModel.Description.IMetadataExchange), ServiceModel.Description.MetadataExchangeBindings.CreateMexHttpBinding(), "http://localhost:8000/" & ServiceName & "/mex")
            End If


            ' Control the purge time of the ServiceSecurityAuditBehavior.  Then add the modified behavior.
            Dim auditBehavior As New System.ServiceModel.Description.ServiceSecurityAuditBehavior
            auditBehavior.AuditLogLocation = System.ServiceModel.AuditLogLocation.Application
            auditBehavior.MessageAuthenticationAuditLevel = System.ServiceModel.AuditLevel.Failure
            auditBehavior.ServiceAuthorizationAuditLevel = System.ServiceModel.AuditLevel.Failure
            auditBehavior.SuppressAuditFailure = True

            m_ServiceHost.Description.Behaviors.Remove(Of ServiceModel.Description.ServiceSecurityAuditBehavior)()
            m_ServiceHost.Description.Behaviors.Add(auditBehavior)

            Dim lngLastError As Integer = 0
            Dim strLocalSID As String = m_clsMELRADEX.MELRADEX_GetLocalComputerSID(lngLastError)
            If String.IsNullOrEmpty(strLocalSID) AndAlso m_clsMELRADEX.cMELRADEXLog.LogIsActive Then
                m_clsMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Error obtaining local machine SID - {0}", lngLastError), True, True)
            End If
            If m_clsMELRADEX.cMELRADEXLog.LogIsActive Then
                m_clsMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Local machine SID is: {0}", strLocalSID), True, True)
            End If

            Dim bAddEndpointForDiscovery As Boolean = False
            Dim bUseSSL As Boolean = False

            ' Only READ servers and SUSA (status) servers support discovery at this time. 
            If ServiceName.EndsWith("FileIOService") Then
                ' Add endpoing for discovery really only applies to tuples that specify TCP, UDP. 
                ' There are two dimensions to consider: (A) generic support provided by tuple configuration,
                ' and (B) servers needing to provide discovery for a specific client.
                ' We always perform (A) for READ servers, and for clients that need to discover and connect to 
                ' this server by NAMEOF(READ).UnresolvedName = UdpDiscovery.
                ' In a cluster, we (will also soon) always perform (A) for our NODE maintenance tasks. 

                ' THIS implements step (A). 
                For Each cc As ConnectionConfig In ServiceConfig.ListenPorts
                    If cc.Flags And MFTEnums.AgentConfig_Flags.DiscoverableInterface Then
                        bAddEndpointForDiscovery = True
                        Exit For
                    End If
                Next
            End If

            ' Class used in the endpoint address hash table. 
            Dim clsEndpoint As ConnectionConfig = Nothing

            For Each clsEndpoint In ServiceConfig.ListenPorts
                Dim clsEndpointWrkng As ConnectionConfig = clsEndpoint

                ' Skip the UDP endpoints unless starting the UdpFileIOService.
                If clsEndpoint.BindingType = MFTEnums.BindingTypes.Udp AndAlso Not ServiceName.EndsWith("FileIOService") Then
                    Continue For
                End If

                If clsEndpoint.BindingType = MFTEnums.BindingTypes.HttpsS OrElse _
                   clsEndpoint.BindingType = MFTEnums.BindingTypes.tcp OrElse _
                   clsEndpoint.BindingType = MFTEnums.BindingTypes.namedpipe OrElse _
                   clsEndpoint.BindingType = MFTEnums.BindingTypes.[New] OrElse _
                   clsEndpoint.BindingType = MFTEnums.BindingTypes.Udp Then

                    ' Get the appropriate EncryptionType. 
                    Dim Encryption As MFTEnums.EncryptionTypes = clsEndpointWrkng.EncryptionType
                    Dim EndpointMaxMessageSize As Integer = MaxMessageSize

                    ' Get the encryption value. 
                    If clsEndpoint.BindingType = MFTEnums.BindingTypes.Udp Then
                        Encryption = MFTEnums.EncryptionTypes.MaxValue
                        EndpointMaxMessageSize = 65507
                    ElseIf Encryption = MFTEnums.EncryptionTypes.Default Then
                        Encryption = ConnectionConfig.DefaultEncryptionType
                    End If

                    ' Support self-signed certificates for SSL. 
                    If Encryption = MFTEnums.EncryptionTypes.SSL Then
                        bUseSSL = True
                    End If

                    ' Register a specific contract name with this endpoint in order to support bindings which specify encryption types.
                    Dim strTmpServiceName As String = ServiceName
                    If clsEndpointWrkng.BindingType = MFTEnums.BindingTypes.Udp Then
                        strTmpServiceName = clsValriRia.ServiceName_UdpFileIOService
                    End If

                    Select Case m_clsMELRADEX.MELRADEX_ProductId
                        Case MELRADEXCommon.ProductIds.MELRADEXCK_Client, _
                             MELRADEXCommon.ProductIds.MELRADEXCK_Server, _
                             MELRADEXCommon.ProductIds.MELRADEXCK_DeskTool, _
                             MELRADEXCommon.ProductIds.MELRADEXCK_WinService, _
                             MELRADEXCommon.ProductIds.MELRADEXCK_ScheduleService

                        Case Else
                            strTmpServiceName &= CInt(Encryption).ToString
                    End Select


                    For Each ua As Uri In clsEndpointWrkng.BaseAddrList()
                        If m_clsMELRADEX.cMELRADEXLog.LogIsActive Then
                            m_clsMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Creating Endpoint: {0}", ua.ToString & strTmpServiceName) & vbCrLf & clsEndpointWrkng.ToString, True, True)
                        End If

                        Dim binding As ServiceModel.Channels.Binding = clsValriRia.CreateBinding(clsEndpointWrkng.BindingType, _
                                                                                                     Encryption, EndpointMaxMessageSize, _
                                                                                                     True, clsEndpointWrkng.TimeoutSeconds)

                        ' Spew every element in this binding for debug if logging is active. 
                        If clsEndpoint.BindingType <> MFTEnums.BindingTypes.HttpsS Then
                            Dim bindingEx As New ServiceModel.Channels.CustomBinding(binding)

                            If m_clsMELRADEX.cMELRADEXLog.LogIsActive Then
                                For Each be As ServiceModel.Channels.BindingElement In bindingEx.Elements
                                    m_clsMELRADEX.cMELRADEXLog.InsertMsg(String.Format("BindingElement Endpoint={0}, Type={1}, IsMessageEncodingBindingElement={2}", _
                                                                             ua.ToString & strTmpServiceName, be.GetType.ToString, TypeOf be Is ServiceModel.Channels.MessageEncodingBindingElement), True, True)
                                Next
                            End If

                            ' Insert throttle buffers into the stack so that we can monitor throughput of busy sockets. 
                            clsValriRia.UpdateBinding(bindingEx, clsEndpoint.BindingType)

                            For i As Integer = 0 To bindingEx.Elements.Count - 1
                                If TypeOf (bindingEx.Elements(i)) Is ServiceModel.Channels.MessageEncodingBindingElement Then
                                    Dim CountingEncoderBEle As New CountingEncoderBindingElement(m_clsMELRADEX, CType(bindingEx.Elements(i), System.ServiceModel.Channels.MessageEncodingBindingElement), ua.Authority, strTmpServiceName)
                                    bindingEx.Elements(i) = CountingEncoderBEle
                                    binding = bindingEx
                                    Exit For
                                End If
                            Next
                        ElseIf m_clsMELRADEX.cMELRADEXLog.LogIsActive Then
                            Dim bindingEx As New ServiceModel.Channels.CustomBinding(binding)

                            For Each be As ServiceModel.Channels.BindingElement In bindingEx.Elements
                                m_clsMELRADEX.cMELRADEXLog.InsertMsg(String.Format("BindingElement Endpoint={0}, Type={1}, IsMessageEncodingBindingElement={2}", _
                                                                         ua.ToString & strTmpServiceName, be.GetType.ToString, TypeOf be Is ServiceModel.Channels.MessageEncodingBindingElement), True, True)
                            Next
                        End If

                        If clsEndpointWrkng.BindingType <> MFTEnums.BindingTypes.Udp Then
                            Dim serviceEndpoint As ServiceModel.Description.ServiceEndpoint = m_ServiceHost.AddServiceEndpoint(ServiceContractType, binding, ua.ToString & strTmpServiceName)

                            If clsEndpointWrkng.BindingType = MFTEnums.BindingTypes.HttpsS Then
                                ' Add the discoverable flag to this endpoint's config if any listenport is discoverable. 
                                For Each clsListenPort As ConnectionConfig In ServiceConfig.ListenPorts
                                    If clsListenPort.Flags And MFTEnums.AgentConfig_Flags.DiscoverableInterface Then
                                        clsEndpointWrkng.Flags = clsEndpointWrkng.Flags Or MFTEnums.AgentConfig_Flags.DiscoverableInterface
                                        Exit For
                                    End If
                                Next
                            End If

                            'Add extensions for service discovery

                            'cnextVersion should allow us to add fields when needed that can be ignored by older 
                            'listeners
                            If bAddEndpointForDiscovery Then
                                Dim cnextVersion As New XElement("root")
                                cnextVersion.Add(New XElement("LocalMachineSid", strLocalSID))
                                cnextVersion.Add(New XElement("ComServerName", MachineName.LocalMachine.ComputerName))
                                cnextVersion.Add(New XElement("AccessName", ua.DnsSafeHost))
                                cnextVersion.Add(New XElement("BindingType", CInt(clsEndpointWrkng.BindingType).ToString))
                                cnextVersion.Add(New XElement("Port", clsEndpointWrkng.PortResolved.ToString))
                                cnextVersion.Add(New XElement("EncryptionType", CInt(clsEndpointWrkng.EncryptionTypeResolved).ToString))
                                cnextVersion.Add(New XElement("ServiceConfigFlags", CInt(ServiceConfig.ConfigFlags).ToString))
                                cnextVersion.Add(New XElement("AssemblyVersion", m_clsMELRADEX.AssemblyVersion))
                                cnextVersion.Add(New XElement("ProductId", CInt(m_clsMELRADEX.MELRADEX_ProductId).ToString))
                                cnextVersion.Add(New XElement("AgentConfigFlags", CInt(clsEndpointWrkng.Flags).ToString))

                                Dim bhv As New ServiceModel.Discovery.EndpointDiscoveryBehavior
                                bhv.Extensions.Add(cnextVersion)
                                bhv.Scopes.Add(New Uri("http://MELRADEXServiceBase." & MachineName.LocalMachine.ComputerName))

                                ' Only enable discovery when configuration dictates this is necessary. 
                                If (clsEndpointWrkng.Flags And MFTEnums.AgentConfig_Flags.DiscoverableInterface) OrElse clsEndpointWrkng.BindingType = MFTEnums.BindingTypes.HttpsS Then
                                    bhv.Enabled = True
                                    serviceEndpoint.Behaviors.Add(bhv)
                                    If m_clsMELRADEX.cMELRADEXLog.LogIsActive Then
                                        m_clsMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Added discovery behavior for AccessName={0}, BindingType={1}, Port={2}, EncryptionType={3}", ua.DnsSafeHost, clsEndpointWrkng.BindingType, clsEndpointWrkng.PortResolved, clsEndpointWrkng.EncryptionTypeResolved), True, True)
                                    End If
                                Else
                                    bhv.Enabled = False
                                    serviceEndpoint.Behaviors.Add(bhv)
                                    If m_clsMELRADEX.cMELRADEXLog.LogIsActive Then
                                        m_clsMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Disabling discovery behavior for AccessName={0}, BindingType={1}, Port={2}, EncryptionType={3}", ua.DnsSafeHost, clsEndpointWrkng.BindingType, clsEndpointWrkng.PortResolved, clsEndpointWrkng.EncryptionTypeResolved), True, True)
                                    End If

                                End If

                            End If
                        Else
                            ' binding is already encrypted for UDP.
                            m_ServiceHost.AddServiceEndpoint(UdpServiceContractType, binding, ua.ToString & strTmpServiceName)
                        End If


                    Next
                End If
                clsEndpointWrkng = Nothing


            Next

            m_ServiceHost.Credentials.WindowsAuthentication.AllowAnonymousLogons = True
            ' Do NOT INCLUDE redundant WINDOWS GROUPS when windows authentication is used. This removes the well-known ANONYMOUS groups, etc.
            ' At this time, a problem exists on the server-side where it cannot negotiate a custom token as the client intends to do; this removes that limitation.
            m_ServiceHost.Credentials.WindowsAuthentication.IncludeWindowsGroups = False

            ' Add certificate for SSL if requested. 
            If bUseSSL Then
                Dim strIdentityName As String = "SureSyncSSL"
                Dim ssl_cert As X509Certificate2 = CertificateCreator.FindCert(StoreLocation.LocalMachine, String.Format("CN={0}, O=BravaDor", strIdentityName), X509FindType.FindBySubjectDistinguishedName)

                ' Indicate that we expect certificates issued for this service will be in the Local Machine certificate store. 
                If ssl_cert Is Nothing Then
                    ssl_cert = CertificateCreator.CreateSelfSignCertificate(New X500DistinguishedName(String.Format("CN={0}, O=BravaDor", strIdentityName)), _
                                                                            Date.UtcNow.AddMinutes(-5), Date.UtcNow.AddYears(1), CertificateCreator.CertStoreLocations.LocalMachine, _
                                                                            String.Format("BravaDor SSL", strIdentityName))
                End If
                m_ServiceHost.Credentials.ServiceCertificate.Certificate = ssl_cert

                ' Set validation mode to allow self-signed certificates. 
                m_ServiceHost.Credentials.IssuedTokenAuthentication.CertificateValidationMode = System.ServiceModel.Security.X509CertificateValidationMode.None
                m_ServiceHost.Credentials.IssuedTokenAuthentication.RevocationMode = X509RevocationMode.NoCheck
                m_ServiceHost.Credentials.IssuedTokenAuthentication.TrustedStoreLocation = StoreLocation.LocalMachine
                m_clsMELRADEX.cMELRADEXLog.InsertMsg("Credentials.ServiceCertificate.Certificate set for IdentityName=" & strIdentityName, True, True)
            End If


            If bAddEndpointForDiscovery Then

                If m_clsMELRADEX.cMELRADEXLog.LogIsActive Then
                    m_clsMELRADEX.cMELRADEXLog.InsertMsg("Adding discovery behavior to host.", True, True)
                End If
                'This makes the service discoverable over UDP
                Dim b As New ServiceModel.Discovery.ServiceDiscoveryBehavior()
                m_ServiceHost.Description.Behaviors.Add(b)
                b.AnnouncementEndpoints.Add(New ServiceModel.Discovery.UdpAnnouncementEndpoint())
                ServiceHost.Description.Endpoints.Add(New ServiceModel.Discovery.UdpDiscoveryEndpoint())
            End If

            If Not (Extension Is Nothing) Then
                m_ServiceHost.Extensions.Add(Extension)
            End If

            If Type.GetType("Mono.Runtime") IsNot Nothing Then AdaptHostToMono()

            m_ServiceHost.Open() 'Start the service

            objHost = m_ServiceHost

        Catch ex As Exception
            m_clsMELRADEX.MELRADEX_DebugNotify(ex, "", vbCritical)
            Throw
        Finally
            m_clsMELRADEX.MELRADEX_RoutinePop(Index)
        End Try

        Return objHost
    End Function

    ''' <summary>Under Mono, whose ServiceSecurityAuditBehavior can't validate (not implemented) and whose
    ''' net.tcp framing takes only its own binary encoder, the host opens without the audit and the counting encoder.
    ''' Its net.tcp opens a listener per endpoint, so two service hosts of one process can't share a port: there the
    ''' file I/O service listens one port above the listen port, the change journal service two.</summary>
    Private Sub AdaptHostToMono()
        m_ServiceHost.Description.Behaviors.Remove(Of ServiceModel.Description.ServiceSecurityAuditBehavior)()
        Dim PortOffset As Integer = If(ServiceName.EndsWith("FileIOService"), 1, If(ServiceName.EndsWith("MELRADEXFileJrnl"), 2, 0))
        For Each Endpoint As ServiceModel.Description.ServiceEndpoint In m_ServiceHost.Description.Endpoints
            If PortOffset > 0 AndAlso Endpoint.Address.Uri.Scheme = "net.tcp" Then
                Endpoint.ListenUri = New UriBuilder(Endpoint.Address.Uri) With {.Port = Endpoint.Address.Uri.Port + PortOffset}.Uri
                Endpoint.Address = New ServiceModel.EndpointAddress(Endpoint.ListenUri)
            End If
            Dim Binding = TryCast(Endpoint.Binding, CustomBinding)
            If Binding Is Nothing Then Continue For
            For i As Integer = 0 To Binding.Elements.Count - 1
                If TypeOf Binding.Elements(i) Is CountingEncoderBindingElement Then Binding.Elements(i) = New BinaryMessageEncodingBindingElement
            Next
        Next
    End Sub

    Protected Sub EnablePerformanceCounters()
        Dim Index As Integer
        Try

            Dim Routine As String = ModuleName & ".EnablePerformanceCounters"
            Index = m_clsMELRADEX.MELRADEX_RoutinePush(Routine, -2)
            Dim config As System.Configuration.Configuration = System.Configuration.ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
            Dim scg As ServiceModel.Configuration.ServiceModelSectionGroup = ServiceModel.Configuration.ServiceModelSectionGroup.GetSectionGroup(config)
            scg.Diagnostic.PerformanceCounters = ServiceModel.Diagnostics.PerformanceCounterScope.ServiceOnly
            config.Save()
        Catch ex As Exception
            m_clsMELRADEX.MELRADEX_DebugNotify("Performance Counters may be corrupted. ", vbCritical, True)
        Finally
            m_clsMELRADEX.MELRADEX_RoutinePop(Index)
        End Try
    End Sub

    ' NOTE that event handlers that attach DIRECTLY to WCF service hosts 
    '   used to be employed, causing a lot of confusion due to THREADING ISSUES.
    ' Now, these event handlers are used only for spewing info to the log. 
    Private Sub m_ServiceHost_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_ServiceHost.Closed
        m_clsMELRADEX.LogTaskId = ServiceName
        m_clsMELRADEX.cMELRADEXLog.InsertMsg("m_ServiceHost_Closed", True, True)
    End Sub

    Private Sub m_ServiceHost_Closing(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_ServiceHost.Closing
        m_clsMELRADEX.LogTaskId = ServiceName
        m_clsMELRADEX.cMELRADEXLog.InsertMsg("m_ServiceHost_Closing", True, True)
    End Sub

    Private Sub m_ServiceHost_Faulted(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_ServiceHost.Faulted
        m_clsMELRADEX.LogTaskId = ServiceName
        Dim objException As New MELRADEXException(m_clsMELRADEX, True, Nothing, 0, "m_ServiceHost_Faulted ServiceName=" & ServiceName)
        m_clsMELRADEX.MELRADEX_DebugNotify(objException, "", vbCritical)
    End Sub

    Private Sub m_ServiceHost_Opened(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_ServiceHost.Opened
        m_clsMELRADEX.LogTaskId = ServiceName
        m_clsMELRADEX.cMELRADEXLog.InsertMsg("m_ServiceHost_Opened", True, True)
    End Sub

    Private Sub m_ServiceHost_Opening(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_ServiceHost.Opening
        m_clsMELRADEX.LogTaskId = ServiceName
        m_clsMELRADEX.cMELRADEXLog.InsertMsg("m_ServiceHost_Opening", True, True)
    End Sub

    Private Sub m_ServiceHost_UnknownMessageReceived(sender As Object, e As System.ServiceModel.UnknownMessageReceivedEventArgs) Handles m_ServiceHost.UnknownMessageReceived
        m_clsMELRADEX.LogTaskId = ServiceName
        m_clsMELRADEX.cMELRADEXLog.InsertMsg("m_ServiceHost_UnknownMessageReceived " & e.Message.ToString, True, True)
        If sender IsNot Nothing Then
            m_clsMELRADEX.cMELRADEXLog.InsertMsg("sender.GetType=" & sender.GetType.ToString, True, True)
        End If
    End Sub

    Protected Shared _ServerCert As X509Certificate2

    Protected Shared ReadOnly Property ServerCert As X509Certificate2
        Get
            Return _ServerCert
        End Get
    End Property

    Protected Shared Property ServerCertPrivateKey As String

    Protected Shared Property ServerCertPublicKey As String

    Public Shared Sub CreateCert(clsMELRADEX As MELRADEXCommon)
        Dim Index As Integer
        Try

            Dim Routine As String = "MELRADEXServiceBase.CreateCert"
            Index = clsMELRADEX.MELRADEX_RoutinePush(Routine, -2)

            Dim strIdentityName As String = "SureSyncSSL"

            ' Get the public key to provide to remote SSL-based clients and services.  
            For iCount As Integer = 1 To 3
                ' Indicate that we expect certificates issued for this service will be in the Local Machine certificate store. 
                _ServerCert = CertificateCreator.FindCert(StoreLocation.LocalMachine, String.Format("CN={0}, O=BravaDor", strIdentityName), X509FindType.FindBySubjectDistinguishedName)
                If _ServerCert Is Nothing Then
                    _ServerCert = CertificateCreator.CreateSelfSignCertificate(New X500DistinguishedName(String.Format("CN={0}, O=BravaDor", strIdentityName)), _
                                                                            Date.UtcNow.AddMinutes(-5), Date.UtcNow.AddYears(1), CertificateCreator.CertStoreLocations.LocalMachine, _
                                                                            String.Format("BravaDor SSL", strIdentityName))
                End If

                Dim bDeleteCert As Boolean = False
                Dim bWaitForKey As Boolean = False
                Try
                    ' Get the private key for use by machine-machine activation
                    ' There can be a delay after creating the key because the operation is performed on a worker thread. 
                    If (ServerCert.PrivateKey Is Nothing) AndAlso (iCount = 1) Then
                        bWaitForKey = True
                        clsMELRADEX.MELRADEX_Sleep(2000, False)
                        Continue For
                    Else
                        ' Get the internal parameters as XML.  Pass TRUE, since we want the private and public keys. 
                        ServerCertPrivateKey = ServerCert.PrivateKey.ToXmlString(True)
                        ' Get the PUBLIC key in string form, since this is what we expose to remote customers
                        ServerCertPublicKey = ServerCert.PublicKey.Key.ToXmlString(False)
                        ' Exit the retry loop
                        Exit For
                    End If

                Catch ex As Exception
                    ' An exception might have been thrown if RSA-CAPI=32 attributes do not exist on the certificate store; and doublecheck that everything is set correctly with respect to the certificate store database.
                    ' Tell messagemanager that we throw this one away. 
                    MELRADEX_AssertErrAttach(ex, "", "")
                    ' Reset more strictly the value of these parameters.
                    ServerCertPrivateKey = ""
                    If iCount > 2 Then
                        bDeleteCert = True
                        Throw
                    End If
                Finally
                    If (_ServerCert IsNot Nothing) AndAlso (bDeleteCert = False) AndAlso (bWaitForKey = False) Then
                        If Len(ServerCertPrivateKey) = 0 OrElse Len(ServerCertPublicKey) = 0 Then
                            If iCount > 2 Then
                                ' This will abort the machine link. 
                                Throw New ApplicationException("Unable to create required SureSyncSSL certificate. ")
                            Else
                                ' If this iteration was unable to create the required SSL certificate key, get rid of the deadwood cert. 
                                Try
                                    Dim store As New X509Store(StoreName.My, StoreLocation.LocalMachine)
                                    Try
                                        store.Open(OpenFlags.ReadWrite Or OpenFlags.OpenExistingOnly)
                                        store.Remove(ServerCert)
                                    Finally
                                        store.Close()
                                    End Try
                                Catch ex2 As Exception
                                    MELRADEX_AssertErrAttach(ex2, "Unable to delete problem certificate. ", "")
                                End Try
                                ' Forget about this cert, it's broken... 
                                _ServerCert = Nothing
                            End If
                        End If
                    End If
                End Try

            Next


        Catch ex As Exception
            clsMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, , , ex, "")
            Throw
        Finally
            clsMELRADEX.MELRADEX_RoutinePop(Index)
        End Try

    End Sub

End Class
