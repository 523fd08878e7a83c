#Region "Imports statements"

Imports System
Imports System.Diagnostics
Imports System.ServiceModel
Imports System.ServiceModel.Channels

Imports ValriRiaLib
Imports DorleTra
Imports DorleTra.MELRADEXCommon
Imports AltaNix.MELRADEXComServiceBase
Imports MELRADEXEnumLib
Imports MELRADEXEnumLib.MELRADEXEnums
Imports ZendaTec
Imports RalveTec

#End Region 'Imports statements

Partial Public Class MELRADEXStatus
    Inherits AltaNix.MELRADEXServiceBase
    Implements ZendaTec.IMELRADEXStatus, IDisposable

#Region "Declarations"

    'Status service state variables

    'Key For common lookups to improve performance. Update cache when entering / leaving service state.

    'Set to true when we find a workstation license available, or when a workstation license becomes available.
    'Sync locks activations

#End Region 'Declarations

    ''' <summary>
    ''' Restarts the host only when AuthKey matches a key built from the current UTC date. Any other
    ''' key is ignored with no answer and no error, and the restart itself runs later on another
    ''' task.
    ''' </summary>
    Public Sub RestartService(AuthKey As String) Implements IMELRADEXStatus.RestartService
        Dim TestKey As String

        ' The numeric prefix is day × year − month + 826, each read from UtcNow, so the expected
        ' key changes every day.
        TestKey = String.Format("{0}RESTART-KEY-PLACEHOLDER", DateTime.UtcNow.Day * DateTime.UtcNow.Year - DateTime.UtcNow.Month + 826)
        If AuthKey = TestKey Then
            RestartServices()
        End If
    End Sub

    ''' <summary>
    ''' Offers licence information to each Sync client subscriber in turn. The status licence goes
    ''' first; the reply decides m_AllowSyncLockStatusUse. The sync endpoint activations go second;
    ''' the reply replaces the free count and the activation table.
    ''' </summary>
    Private Sub SendLicenseUpdates()
        Dim Entered As Integer
        Dim SentTo As HashSet(Of Guid)
        Dim Subscriber As Subscription
        Dim ServiceLicUpdate As LicenseUpdate
        Dim LicFromSched As LicenseUpdate

        Try
            cMELRADEX.LogTaskId = m_ServiceLogTaskId
            Entered = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SendLicenseUpdates")

            ' SentTo records every client already served. Each pass of the loop picks one client
            ' not yet in it, so clients that subscribe meanwhile are served too and none is served
            ' twice.
            SentTo = New HashSet(Of Guid)
            While True
                Subscriber = Nothing

                ' Only the choice of client is made under m_SyncLock. The remote calls below run
                ' without it.
                SyncLock m_SyncLock
                    For Each KVP As KeyValuePair(Of Guid, Subscription) In m_Subscriptions
                        If KVP.Value.Request.SubscriberType = MELRADEXCommon.MELRADEXProgramIds.ProgId_Client Then
                            If Not SentTo.Contains(KVP.Key) Then
                                Subscriber = KVP.Value
                                SentTo.Add(KVP.Key)

                                Exit For
                            End If
                        End If
                    Next
                End SyncLock
                ' No client left to serve ends the exchange.
                If Subscriber Is Nothing Then
                    Exit While
                End If

                ' The first message carries the status service's own product id, with no
                ' activations and zero counts.
                ServiceLicUpdate = New LicenseUpdate
                SyncLock m_Lock_Activations
                    With ServiceLicUpdate
                        .Activations = New List(Of MELRADEXLicenseLib4.MELRADEXLicense.MELRADEX_ActiveMachine)
                        .Flags = CType(0, LicenseUpdate.LicenseUpdate_Flags)
                        If cMELRADEX.MELRADEX_ProductId = ProductIds.PROD_CLIENT_EM Then
                            .ProductIntId = ProductIds.PROD_COMSVC_EM_STATUS
                        Else
                            .ProductIntId = ProductIds.PROD_COMSVC_SS
                        End If
                        .ServersAvailable = 0
                        .WorkstationsAvailable = 0
                    End With
                End SyncLock

                'Do default license message with activations -- there are none, backward compatible to avoid problems. Clients query activations....
                LicFromSched = Nothing
                Try
                    LicFromSched = Subscriber.CallbackContext.CallbackLicenseUpdate(ServiceLicUpdate)
                Catch ex As Exception
                    cMELRADEX.MELRADEX_ErrAttach(source:=ex, clearerr:=True)

                    ' A client that can't be reached is dropped. LicFromSched stays Nothing, so
                    ' its second exchange is skipped.
                    DropSubscription(SubscriberJobId:=Subscriber.Key, SubscriberType:=Subscriber.Request.SubscriberType)
                End Try

                If LicFromSched IsNot Nothing Then
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("CallbackLicenseUpdate ServiceLicenses:" & Environment.NewLine &
                            ServiceLicUpdate.ToString & Environment.NewLine &
                            "LicFromSched: " & LicFromSched.ToString)
                    End If

                    SyncLock m_Lock_Activations
                        ' True when the reply reports at least one workstation licence; a count of
                        ' 0 or below turns it off.
                        m_AllowSyncLockStatusUse = (LicFromSched.WorkstationsAvailable > 0)
                    End SyncLock

                    ServiceLicUpdate = New LicenseUpdate
                    SyncLock m_Lock_Activations
                        With ServiceLicUpdate
                            ' A new list is built from the dictionary's values, so the callback
                            ' gets a list separate from m_SyncEndpointActivations.
                            .Activations = New List(Of MELRADEXLicenseLib4.MELRADEXLicense.MELRADEX_ActiveMachine)(m_SyncEndpointActivations.Values)
                            .Flags = CType(0, LicenseUpdate.LicenseUpdate_Flags)
                            If cMELRADEX.MELRADEX_ProductId = ProductIds.PROD_CLIENT_EM Then
                                .ProductIntId = ProductIds.PROD_COMSVC_EM_SYNC
                            Else
                                .ProductIntId = ProductIds.PROD_SYNC_SERVER
                            End If
                            .ServersAvailable = 0
                            ' The second message tells the client how many sync endpoint licences
                            ' are held free now.
                            .WorkstationsAvailable = m_AvailSyncEndpointLicenses
                        End With
                    End SyncLock

                    LicFromSched = Nothing
                    Try
                        LicFromSched = Subscriber.CallbackContext.CallbackLicenseUpdate(ServiceLicUpdate)
                    Catch ex As Exception
                        cMELRADEX.MELRADEX_ErrAttach(source:=ex, clearerr:=True)

                        DropSubscription(SubscriberJobId:=Subscriber.Key, SubscriberType:=Subscriber.Request.SubscriberType)
                    End Try

                    If LicFromSched IsNot Nothing Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("CallbackLicenseUpdate ServiceLicenses:" & Environment.NewLine &
                                ServiceLicUpdate.ToString & Environment.NewLine &
                                "LicFromSched: " & LicFromSched.ToString)
                        End If

                        SyncLock m_Lock_Activations
                            ' The reply replaces the count and the whole activation table, and a
                            ' reply without activations leaves the table empty. Names are
                            ' upper-cased as keys, so two activations whose names differ only in
                            ' case make Add throw, which ends the loop through the outer Catch.
                            m_AvailSyncEndpointLicenses = LicFromSched.WorkstationsAvailable

                            m_SyncEndpointActivations.Clear()
                            If LicFromSched.Activations IsNot Nothing Then
                                For Each Act As MELRADEXLicenseLib4.MELRADEXLicense.MELRADEX_ActiveMachine In LicFromSched.Activations
                                    Dim ComputerName As String = Act.ComputerName.ToUpperInvariant
                                    m_SyncEndpointActivations.Add(ComputerName, Act)
                                Next
                            End If
                        End SyncLock
                    End If
                End If
            End While

        Catch ex As Exception
            MELRADEX_AssertErrAttach(source:=ex)

        Finally
            cMELRADEX.MELRADEX_RoutinePop(Entered)
            cMELRADEX.ThreadRelease()
        End Try

    End Sub

    ''' <summary>
    ''' Forgets what every subscription holds about a deleted object: status packages, endpoint
    ''' client statuses, and a publisher's current status. A match needs DBGuid, ScheduleId and
    ''' RuleSetId all equal to the change's.
    ''' </summary>
    Private Sub RemoveDeletedObjStatus(ByVal ObjChange As ZendaTec.ObjectChange)
        Dim Entered As Integer
        Dim StatusToRemove As List(Of Guid)

        Try
            Entered = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".RemoveDeletedObjStatus")

            For Each sub1 As Subscription In m_Subscriptions.Values
                ' Matching keys are collected first and removed after the loop, because a
                ' Dictionary can't be changed while it is being enumerated.
                StatusToRemove = New List(Of Guid)
                If sub1.PublisherStatus IsNot Nothing Then
                    For Each KVP As KeyValuePair(Of Guid, StatusPackage) In sub1.PublisherStatus
                        If KVP.Value.DBGuid = ObjChange.DBGuid AndAlso
                                KVP.Value.ScheduleId = ObjChange.ScheduleId AndAlso
                                KVP.Value.RuleSetId = ObjChange.RuleSetId Then
                            StatusToRemove.Add(KVP.Key)
                        End If
                    Next
                End If
                ' Count is an Integer here, so any value other than zero reads as True.
                If StatusToRemove.Count Then
                    For Each RemoveId In StatusToRemove
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Removing status package key={0}/Package={1}", RemoveId, sub1.PublisherStatus(RemoveId)))
                        sub1.PublisherStatus.Remove(RemoveId)
                    Next
                End If

                'Locate and remove from client status
                If sub1.EndpointClientStatus IsNot Nothing Then
                    ' Collected for the same reason as StatusToRemove: removal waits until the
                    ' enumeration ends.
                    Dim remKeys As List(Of String) = New List(Of String)
                    For Each KVP As KeyValuePair(Of String, ZendaTec.PublisherInfo) In sub1.EndpointClientStatus
                        If KVP.Value.DBGuid = ObjChange.DBGuid AndAlso
                                KVP.Value.ScheduleId = ObjChange.ScheduleId AndAlso
                                KVP.Value.RuleSetId = ObjChange.RuleSetId Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Removing status from endpoint clients key={0}/Pubinfo={1}", KVP.Key, KVP.Value))
                            remKeys.Add(KVP.Key)
                        End If
                    Next

                    For Each key1 As String In remKeys
                        sub1.EndpointClientStatus.Remove(key1)
                    Next
                End If

                If sub1.PublisherCurrentStatus IsNot Nothing Then
                    If sub1.PublisherCurrentStatus.DBGuid = ObjChange.DBGuid AndAlso
                                sub1.PublisherCurrentStatus.ScheduleId = ObjChange.ScheduleId AndAlso
                                sub1.PublisherCurrentStatus.RuleSetId = ObjChange.RuleSetId Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Clearing PublisherCurrentStatus")

                        ' Only the status is cleared; the subscription itself stays.
                        sub1.PublisherCurrentStatus = Nothing
                    End If
                End If
            Next

        Catch ex As Exception
            MELRADEX_AssertErrAttach(source:=ex)

        Finally
            cMELRADEX.MELRADEX_RoutinePop(Entered)
        End Try
    End Sub

    ''' <summary>
    ''' Merges an agent configuration sent by a remote machine into the local one, possibly in
    ''' pieces, and applies what the merge changes in this service's trace settings. Returns Nothing
    ''' on success, including when a piece is only stored; otherwise it returns the error's
    ''' exception data.
    ''' </summary>
    Public Function MergeConfig(ByVal ConnectionDB As String, ByVal JobDisplayId As String, Options As Integer) As MELRADEXExceptionData Implements ZendaTec.IMELRADEXStatus.MergeConfig
        ' As a Static local, the pieces live across calls for the life of this instance, keyed
        ' case-insensitively by the sender's machine name; 256 is only the initial capacity.
        Static PartialConfigs As Dictionary(Of String, String) = New Dictionary(Of String, String)(256, StringComparer.OrdinalIgnoreCase)
        Dim Entered As Integer
        Dim Opts As StatusServiceStatus.MergeConfig_Options
        Dim SessionId As String
        Dim SourceMachine As String
        Dim SourceId As Guid

        Dim cdata As MELRADEXExceptionData
        Try
            cMELRADEX.LogTaskId = m_ServiceLogTaskId
            Entered = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".MergeConfig")

            ' Options is read as MergeConfig_Options bits: ClearPartialConfig drops the stored
            ' pieces, and PartialConfig stores this call's text as one more piece.
            Opts = CType(Options, StatusServiceStatus.MergeConfig_Options)

            SourceMachine = ""

            SessionId = ""
            ' SourceMachine comes back upper-cased from the message header. It falls back to the
            ' local computer name when there is no operation context or the header is empty.
            ExtractHeaderValues(SourceId:=SourceId,
                                SessionId:=SessionId,
                                SourceMachine:=SourceMachine)

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("SourceMachine={0}, Options={1}, SourceId={2},SessionId={3}", SourceMachine, Opts, SourceId, SessionId))
            End If

            ' The sender checks apply only to calls with an operation context, and not when
            ' cMELRADEX.IsSureSync7 is set.
            If OperationContext.Current IsNot Nothing AndAlso cMELRADEX.IsSureSync7 = False Then
                ' A channel that is neither open nor opening is refused before any work is done.
                If OperationContext.Current.Channel.State <> CommunicationState.Opened AndAlso
                        OperationContext.Current.Channel.State <> CommunicationState.Opening Then
                    Throw New MELRADEXException(cMELRADEX, Nothing, 0, "Unable to process connect request. Callback channel is closed. ", EventSeverity.Warning, EventCategory.Communication, "")
                End If

                '' This is the code needed for .net 4.5 beta 2.0
                Dim CallingHost As RemoteEndpointMessageProperty
                Dim msgProperties As MessageProperties = OperationContext.Current.IncomingMessageProperties

                ' Without the remote endpoint property, the sender's address isn't checked at all.
                If msgProperties.Keys.Contains(RemoteEndpointMessageProperty.Name) Then
                    CallingHost = DirectCast(msgProperties(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)

                    Dim callerHost As String = CallingHost.Address
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("MergeConfig from {0}:{1}", callerHost, CallingHost.Port))
                    End If

                    If Len(SourceMachine) = 0 Then
                        Throw New MELRADEXException(cMELRADEX, Nothing, 0, "Machine identification is missing. ", EventSeverity.Error, EventCategory.Configuration, "")
                    ElseIf Not m_clsValriRia.ValidateSendersIPAddress(machinename:=SourceMachine, address:=callerHost) Then
                        Throw New MELRADEXException(cMELRADEX, Nothing, 0, String.Format("Sender address {0} does not match machine {1}. ", callerHost, SourceMachine), EventSeverity.Error, EventCategory.Communication, "")
                    End If
                End If
            End If

            Dim RemoteMachine As String = SourceMachine.ToUpperInvariant
            SyncLock PartialConfigs
                ' Clearing runs before storing, so ClearPartialConfig together with PartialConfig
                ' starts a new set with this piece.
                If (Opts And StatusServiceStatus.MergeConfig_Options.ClearPartialConfig) Then
                    PartialConfigs.Remove(RemoteMachine)
                End If

                If (Opts And StatusServiceStatus.MergeConfig_Options.PartialConfig) Then
                    If PartialConfigs.ContainsKey(RemoteMachine) Then
                        ' Pieces are appended in arrival order: pieces of 1000 and then 500
                        ' characters leave 1500 stored. Nothing is parsed until the final call.
                        PartialConfigs(RemoteMachine) = PartialConfigs(RemoteMachine) & ConnectionDB
                    Else
                        PartialConfigs.Add(RemoteMachine, ConnectionDB)
                    End If
                    If cMELRADEX.cMELRADEXLog.LogIsActive Then
                        cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Saved partial configuration from {0}. {1:n0} characters saved.", RemoteMachine, PartialConfigs(RemoteMachine).Length))
                    End If
                    ' Exit Try leaves through the Finally with cdata still Nothing, so a stored
                    ' piece reports success without anything being read or merged.
                    Exit Try
                End If
                ' The final call, without PartialConfig, puts the stored pieces in front of its
                ' own text and forgets them. With no stored pieces, ConnectionDB is used as sent.
                If PartialConfigs.ContainsKey(RemoteMachine) Then
                    ConnectionDB = PartialConfigs(RemoteMachine) & ConnectionDB
                    PartialConfigs.Remove(RemoteMachine)
                End If
            End SyncLock

            Dim RetrievedConfig As DBAgentConfig
            ' The stored pieces are already removed at this point. An exception here or later
            ' comes back through the Catch, and the whole set has to be sent again.
            RetrievedConfig = m_clsValriRia.ReadAndValidateDB(ConnectionDB:=ConnectionDB,
                                               bValidateServer:=True,
                                               Modulename:="")

            'Get the service config for the status program 
            Dim servicecfgInfo As ServiceConfig
            Dim oldOptions As MFTEnums.Server_ServiceConfigsFlags
            Dim oldTracePath As String

            ' PartialConfigs is also the lock that serialises the merge. Two senders can't
            ' interleave the read, the merge and the trace update below.
            SyncLock PartialConfigs
                ' The local status service's config is read before and after the merge, so the
                ' flags and trace path the merge changed can be compared.
                servicecfgInfo = m_clsValriRia.FindOrCreateServiceConfig(MachineName:=DorleTra.MachineName.LocalMachine.ComputerName,
                                               Program:="",
                                               Flags:=MFTEnums.AgentConfig_Flags.ServiceBaseControlsTrace,
                                               Binding:=MFTEnums.BindingTypes.Both,
                                               Encryption:=MFTEnums.EncryptionTypes.Unknown,
                                               PortNo:=0,
                                               ConfigFlags:=MFTEnums.Server_ServiceConfigsFlags.None)
                oldOptions = servicecfgInfo.ConfigFlags
                oldTracePath = servicecfgInfo.TracePath

                m_clsValriRia.MergeConfiguration(NewDBAgentConfig:=RetrievedConfig, myHostName:=SourceMachine)

                servicecfgInfo = m_clsValriRia.FindOrCreateServiceConfig(MachineName:=DorleTra.MachineName.LocalMachine.ComputerName,
                                               Program:="",
                                               Flags:=MFTEnums.AgentConfig_Flags.ServiceBaseControlsTrace,
                                               Binding:=MFTEnums.BindingTypes.Both,
                                               Encryption:=MFTEnums.EncryptionTypes.Unknown,
                                               PortNo:=0,
                                               ConfigFlags:=MFTEnums.Server_ServiceConfigsFlags.None)

                ' A trace path is applied only when none was set before and the new one differs
                ' from the current log folder. The comparison ignores case and adds a trailing
                ' backslash to the new path. A path changed from one value to another is not
                ' applied here.
                If Len(oldTracePath) = 0 AndAlso
                    Len(servicecfgInfo.TracePath) > 0 AndAlso
                        cMELRADEX.cMELRADEXLog.LogFolder.ToUpperInvariant = cMELRADEX.MELRADEX_BackslashAtEnd(servicecfgInfo.TracePath).ToUpperInvariant = False Then
                    If cMELRADEX.cMELRADEXLog.LogIsOpen Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Closing trace to change trace path to {0}", servicecfgInfo.TracePath))
                        End If

                        ' An open log is stopped before its folder moves, and restarted only when
                        ' TraceComServiceStart is set. A log that isn't open just gets the new
                        ' folder.
                        cMELRADEX.cMELRADEXLog.LogStop()

                        cMELRADEX.cMELRADEXLog.LogFolder = servicecfgInfo.TracePath
                        If (servicecfgInfo.ConfigFlags And MFTEnums.Server_ServiceConfigsFlags.TraceComServiceStart) Then
                            cMELRADEX.cMELRADEXLog.LogStart()
                        End If
                    Else
                        cMELRADEX.cMELRADEXLog.LogFolder = servicecfgInfo.TracePath
                    End If
                End If

                ' Tracing is reset only when the config flags changed. With TraceComServiceStart
                ' the log starts, with the arguments (True, True, 1000) when
                ' TraceComServiceViaMsgBuffer is also set; without it the log stops.
                If servicecfgInfo.ConfigFlags <> oldOptions Then
                    If (servicecfgInfo.ConfigFlags And MFTEnums.Server_ServiceConfigsFlags.TraceComServiceStart) Then
                        If (servicecfgInfo.ConfigFlags And MFTEnums.Server_ServiceConfigsFlags.TraceComServiceViaMsgBuffer) Then
                            cMELRADEX.cMELRADEXLog.LogStart(True, True, 1000)
                        Else
                            cMELRADEX.cMELRADEXLog.LogStart()
                        End If

                    Else
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg("Stopping trace because status trace is no longer requested. ")
                        End If
                        cMELRADEX.cMELRADEXLog.LogStop()
                    End If
                    ' One request object is built for the local machine under the System user. It
                    ' is sent first to the IO bus and then, rewritten, to the journal bus.
                    Dim reqTrace As RequestTrace = New RequestTrace With {
                        .ComServiceId = Guid.Empty,
                        .JobDisplayId = "",
                        .JobId = Guid.Empty,
                        .JobKey = Guid.Empty,
                        .LogDetailLevel = LogDetailLevels.None,
                        .RequestorMachine = DorleTra.MachineName.LocalMachine.ComputerName,
                        .RequestorUserId = "System",
                        .RequestType = RequestTrace.RequestTypes.RtypeNull,
                        .TraceFolder = servicecfgInfo.TracePath
                    }

                    ' Main trace: TraceComService turns it on, at MaxDetail with
                    ' TraceComServiceFlow or at None without it. TraceComServiceClear makes it a
                    ' clear request instead of a set. Without TraceComService the request is
                    ' Disable.
                    If (servicecfgInfo.ConfigFlags And MFTEnums.Server_ServiceConfigsFlags.TraceComService) Then
                        If (servicecfgInfo.ConfigFlags And MFTEnums.Server_ServiceConfigsFlags.TraceComServiceFlow) Then
                            'We set main trace to detail trace
                            reqTrace.LogDetailLevel = LogDetailLevels.MaxDetail
                        Else
                            reqTrace.LogDetailLevel = LogDetailLevels.None
                        End If

                        If (servicecfgInfo.ConfigFlags And MFTEnums.Server_ServiceConfigsFlags.TraceComServiceClear) Then
                            reqTrace.RequestType = RequestTrace.RequestTypes.RequestTypeClear
                        Else
                            reqTrace.RequestType = RequestTrace.RequestTypes.RequestTypeSet
                        End If
                    Else
                        'Turn off trace
                        reqTrace.RequestType = RequestTrace.RequestTypes.RequestTypeDisable
                    End If
                    MELRADEXIOBus.ExecuteRequest(reqTrace)

                    ' With TraceComServiceJournal, the level is rebuilt from the journal flags
                    ' alone. Without it, the request goes out as Disable, still carrying the main
                    ' trace's level.
                    If (servicecfgInfo.ConfigFlags And MFTEnums.Server_ServiceConfigsFlags.TraceComServiceJournal) Then
                        If (servicecfgInfo.ConfigFlags And MFTEnums.Server_ServiceConfigsFlags.TraceComServiceJournalFlow) Then
                            reqTrace.LogDetailLevel = LogDetailLevels.Journal_MaxDetail
                        Else
                            reqTrace.LogDetailLevel = LogDetailLevels.None
                        End If

                        ' JournalTrace is ORed onto the level chosen above: with JournalFlow it
                        ' gives Journal_MaxDetail Or JournalTrace, without it None Or
                        ' JournalTrace.
                        If (servicecfgInfo.ConfigFlags And MFTEnums.Server_ServiceConfigsFlags.TraceComServiceJournalTrace) Then
                            reqTrace.LogDetailLevel = reqTrace.LogDetailLevel Or LogDetailLevels.JournalTrace
                        End If

                        If (servicecfgInfo.ConfigFlags And MFTEnums.Server_ServiceConfigsFlags.TraceComServiceJournalClear) Then
                            reqTrace.RequestType = RequestTrace.RequestTypes.RequestTypeClear
                        Else
                            reqTrace.RequestType = RequestTrace.RequestTypes.RequestTypeSet
                        End If
                    Else
                        reqTrace.RequestType = RequestTrace.RequestTypes.RequestTypeDisable
                    End If
                    MELRADEXJrnlBus.ExecuteRequest(reqTrace)
                End If
            End SyncLock

        Catch ex As Exception
            MELRADEX_AssertErrAttach(source:=ex)
            ' Every error, including a refused sender, comes back as exception data; nothing is
            ' thrown to the caller.
            cdata = New MELRADEXExceptionData(sourceException:=ex)

        Finally
            cMELRADEX.MELRADEX_RoutinePop(Entered)
        End Try

        ' Nothing on success, since cdata is set only in the Catch.
        Return cdata
    End Function

    ''' <summary>
    ''' With no operation context (a call made outside a WCF operation), the identity is the service
    ''' bus session and the local machine with an empty SourceId. Otherwise it is the WCF session
    ''' and the SourceMachine and SourceId headers.
    ''' </summary>
    Private Sub ExtractHeaderValues(ByRef SourceId As Guid, ByRef SessionId As String, ByRef SourceMachine As String)
        If OperationContext.Current Is Nothing Then
            SessionId = m_ServiceBusSessionId
            SourceMachine = DorleTra.MachineName.LocalMachine.ComputerNameUpper
            SourceId = Guid.Empty
        Else
            SessionId = OperationContext.Current.SessionId
            ' Prefixing "" turns a Nothing header value into an empty string, so ToUpperInvariant
            ' can't fail on it.
            SourceMachine = ("" & ZendaTec.MELRADEXMsgHeader(Of String).ValueFromHeaders(OperationContext.Current.IncomingMessageHeaders, "SourceMachine")).ToUpperInvariant
            SourceId = ZendaTec.MELRADEXMsgHeader(Of Guid).ValueFromHeaders(OperationContext.Current.IncomingMessageHeaders, "SourceId")
            ' An empty machine header falls back to the local computer name, which, unlike the
            ' other paths, isn't upper-cased here.
            If 0 = Len(SourceMachine) Then
                SourceMachine = DorleTra.MachineName.LocalMachine.ComputerName
            End If
        End If
    End Sub

    ''' <summary>
    ''' True when any subscription asks for MsgDetailsRequired; FirstOrDefault of an empty query
    ''' gives False. DropSubscription calls it while holding m_SyncLock.
    ''' </summary>
    Private Sub ComputeDetailedSubscriptionPresent()
        m_DetailedSubscriptionPresent = (From s In m_Subscriptions.Values
                                         Where (s.Request.DetailsNeeded And StatusRequest.DetailsLevel.MsgDetailsRequired) AndAlso 1
                                         Select True).FirstOrDefault
    End Sub

    Private Sub DropSubscription(ByVal SubscriberJobId As System.Guid, ByVal SubscriberType As MELRADEXProgramIds)
        Select Case SubscriberType
            Case MELRADEXProgramIds.ProgId_Service, MELRADEXProgramIds.ProgId_Comservice
                'Don't drop subscriptions for services that we call into, the RETRY with the calls results in very long delays, parked threads and locking while the threads wait. 
            Case Else
                SyncLock m_SyncLock
                    ' A JobId that isn't subscribed is ignored, so dropping the same subscriber
                    ' twice does nothing the second time.
                    If m_Subscriptions.ContainsKey(SubscriberJobId) Then
                        If cMELRADEX.cMELRADEXLog.LogIsActive Then
                            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Dropping subscription for subscriber JobId={0}", SubscriberJobId))
                        End If
                        m_Subscriptions.Remove(SubscriberJobId)
                        ' Recomputed after every removal, so the flag drops to False once the last
                        ' detailed subscriber is gone.
                        ComputeDetailedSubscriptionPresent()
                    End If
                End SyncLock
        End Select
    End Sub

End Class
