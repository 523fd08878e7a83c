''' <summary>The calls of an agent's status service to one ComServiceItem, raised as the set's events.</summary>
<ServiceModel.CallbackBehavior(ConcurrencyMode:=ServiceModel.ConcurrencyMode.Multiple, UseSynchronizationContext:=False)>
Friend Class StatusCallback
    Implements IMELRADEXStatusCallback

    ''' <summary>
    ''' The one item whose agent this callback serves; its ComServerGuid is the id each event
    ''' carries, by which the set's Item finds the item again.
    ''' </summary>
    Private ReadOnly m_Item As ComServiceItem

    Friend Sub New(ByVal Item As ComServiceItem)
        m_Item = Item
    End Sub

    ''' <summary>
    ''' Calls may come in on several threads at once, since the callback behavior allows concurrency
    ''' and uses no synchronization context.
    ''' </summary>
    Public Sub CallbackStatusPackages(ByVal StatusPackages() As StatusPackage) Implements IMELRADEXStatusCallback.CallbackStatusPackages
        ' Each callback first records the UTC time of the agent's last message, before the set's
        ' event handlers run.
        m_Item.StatusLastMsgTime = Date.UtcNow
        m_Item.ServiceSet.OnStatusPackages(StatusPackages, m_Item.ComServerGuid)
    End Sub

    Public Sub CallbackObjectChange(ByVal ObjectChange As ObjectChange) Implements IMELRADEXStatusCallback.CallbackObjectChange
        m_Item.StatusLastMsgTime = Date.UtcNow
        m_Item.ServiceSet.OnStatusObjectChange(ObjectChange, m_Item.ComServerGuid)
    End Sub

    Public Sub CallbackCommand(ByVal Command As CommandRequest) Implements IMELRADEXStatusCallback.CallbackCommand
        m_Item.StatusLastMsgTime = Date.UtcNow
        m_Item.ServiceSet.OnStatusCommand(Command, m_Item.ComServerGuid)
    End Sub

    Public Sub CallbackPublisherRequest(ByVal Request As PublisherRequest) Implements IMELRADEXStatusCallback.CallbackPublisherRequest
        m_Item.StatusLastMsgTime = Date.UtcNow
        ' The PublisherRequest event carries no item id, so the request itself is stamped with it.
        Request.ComServiceId = m_Item.ComServerGuid
        m_Item.ServiceSet.OnStatusPublisherRequest(Request)
    End Sub

    Public Function CallbackLicenseUpdate(ByVal ServiceLicenses As LicenseUpdate) As LicenseUpdate Implements IMELRADEXStatusCallback.CallbackLicenseUpdate
        m_Item.StatusLastMsgTime = Date.UtcNow
        ' A fresh LicenseUpdate for the handler to fill; with no handler, the agent gets it back
        ' empty.
        Dim SchedLicenses As New LicenseUpdate
        m_Item.ServiceSet.OnStatusLicenseUpdate(ServiceLicenses, SchedLicenses)
        Return SchedLicenses
    End Function
End Class
