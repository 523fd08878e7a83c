Imports System.ServiceModel
''' <summary>The calls of an agent's status service to its subscribers.</summary>
Public Interface IMELRADEXStatusCallback
    ''' <summary>The latest status of the publishers the subscriber asked for.</summary>
    <OperationContract(IsOneWay:=True)>
    Sub CallbackStatusPackages(ByVal StatusPackages() As StatusPackage)
    <OperationContract(IsOneWay:=True)>
    Sub CallbackObjectChange(ByVal ObjectChange As ObjectChange)
    ''' <summary>A command for the subscriber; it answers with SendCommandCompletion.</summary>
    <OperationContract(IsOneWay:=True)>
    Sub CallbackCommand(ByVal Command As CommandRequest)
    ''' <summary>What the subscribers of a publisher need from it.</summary>
    <OperationContract(IsOneWay:=True)>
    Sub CallbackPublisherRequest(ByVal Request As PublisherRequest)
    ''' <summary>The service's licences; the subscriber answers with its own.</summary>
    <OperationContract()>
    Function CallbackLicenseUpdate(ByVal ServiceLicenses As LicenseUpdate) As LicenseUpdate
End Interface
