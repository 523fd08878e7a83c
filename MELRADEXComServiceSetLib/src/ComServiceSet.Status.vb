''' <summary>
''' The status side of the set: the events of the agents' status services, raised as their calls
''' come back to the ComServiceItems (ComServiceId names the item), and the job this program is to
''' them.
''' </summary>
Partial Public Class ComServiceSet
    Public Event StatusPackages(ByVal StatusPackages() As StatusPackage, ByVal ComServiceId As Guid)
    Public Event StatusObjectChange(ByVal ObjectChange As ObjectChange, ByVal ComServiceId As Guid)
    ''' <summary>A command for this program; it answers with the item's StatusSendCommandCompletion.</summary>
    Public Event StatusCommand(ByVal CommandRequest As CommandRequest, ByVal ComServiceId As Guid)
    ''' <summary>The status service's licences; the handler fills SchedLicenses, the answer.</summary>
    Public Event StatusLicenseUpdate(ByVal ServiceLicenses As LicenseUpdate, ByVal SchedLicenses As LicenseUpdate)
    Public Event StatusPublisherRequest(ByVal StatusNeedChangeInfo As PublisherRequest)
    ''' <summary>The first connection to an agent's status service.</summary>
    Public Event ConnectionEstablished(ByVal ServiceItem As ComServiceItem)
    Public Event ConnectionLost(ByVal ServiceItem As ComServiceItem, ByVal exMELRADEX As MELRADEXException, ByVal ServiceName As String)
    ''' <summary>A connection made again after ConnectionLost.</summary>
    Public Event ConnectionRecovered(ByVal ServiceItem As ComServiceItem, ByVal ServiceName As String)
    ''' <summary>An agent found on the network rather than in the configuration.</summary>
    Public Event AgentDiscovered(ByVal ServiceItem As ComServiceItem)

    ''' <summary>The job this program is to the status services: subscriber and publisher key.</summary>
    Public Property JobId As Guid = Guid.NewGuid
    Public Property JobDisplayId As String = ""

    ''' <summary>The item whose ComServerGuid is ComServiceId, or Nothing.</summary>
    Public ReadOnly Property Item(ByVal ComServiceId As Guid) As ComServiceItem
        Get
            Dim Found As ComServiceItem = Nothing
            TryGetValue(ComServiceId, Found)
            Return Found
        End Get
    End Property

    Public Function TryGetValue(ByVal ComServiceId As Guid, ByRef ServiceItem As ComServiceItem) As Boolean
        SyncLock m_Items
            ServiceItem = m_Items.Values.FirstOrDefault(Function(i) i.ComServerGuid = ComServiceId)
        End SyncLock
        Return ServiceItem IsNot Nothing
    End Function

    Public ReadOnly Property Values As List(Of ComServiceItem)
        Get
            SyncLock m_Items
                Return m_Items.Values.ToList
            End SyncLock
        End Get
    End Property

    Friend Sub OnStatusPackages(ByVal Packages() As StatusPackage, ByVal ComServiceId As Guid)
        RaiseEvent StatusPackages(Packages, ComServiceId)
    End Sub

    Friend Sub OnStatusObjectChange(ByVal Change As ObjectChange, ByVal ComServiceId As Guid)
        RaiseEvent StatusObjectChange(Change, ComServiceId)
    End Sub

    Friend Sub OnStatusCommand(ByVal Command As CommandRequest, ByVal ComServiceId As Guid)
        RaiseEvent StatusCommand(Command, ComServiceId)
    End Sub

    Friend Sub OnStatusLicenseUpdate(ByVal ServiceLicenses As LicenseUpdate, ByVal SchedLicenses As LicenseUpdate)
        RaiseEvent StatusLicenseUpdate(ServiceLicenses, SchedLicenses)
    End Sub

    Friend Sub OnStatusPublisherRequest(ByVal Request As PublisherRequest)
        RaiseEvent StatusPublisherRequest(Request)
    End Sub

    Friend Sub OnConnection(ByVal ServiceItem As ComServiceItem, ByVal Recovered As Boolean)
        If Recovered Then
            RaiseEvent ConnectionRecovered(ServiceItem, ValriRiaLib.ServiceConfig.ServiceName_StatusService)
        Else
            RaiseEvent ConnectionEstablished(ServiceItem)
        End If
    End Sub

    Friend Sub OnConnectionLost(ByVal ServiceItem As ComServiceItem, ByVal exMELRADEX As MELRADEXException)
        RaiseEvent ConnectionLost(ServiceItem, exMELRADEX, ValriRiaLib.ServiceConfig.ServiceName_StatusService)
    End Sub
End Class
