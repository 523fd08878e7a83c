Imports System.ServiceModel
''' <summary>
''' The contract of an agent's status service: programs subscribe to the status of the jobs and
''' schedulers of the agent, publish their own, and hand commands to the scheduler or job they name;
''' the service calls the subscribers back through IMELRADEXStatusCallback.
''' </summary>
<ServiceContract(CallbackContract:=GetType(IMELRADEXStatusCallback))>
Public Interface IMELRADEXStatus
    ''' <summary>Hands Command to the subscriber it names and returns it completed; the error of the command, or Nothing.</summary>
    <OperationContract()>
    Function SendCommand(ByRef Command As CommandRequest) As DorleTra.MELRADEXExceptionData
    <OperationContract()>
    Function Subscribe(ByVal Request As SubscribeRequest) As DorleTra.MELRADEXExceptionData
    <OperationContract()>
    Function Publish(ByVal PublisherInfo As PublisherInfo) As DorleTra.MELRADEXExceptionData
    ''' <summary>The answer of a subscriber to a command the service handed it.</summary>
    <OperationContract()>
    Function SendCommandCompletion(ByVal Command As CommandRequest) As DorleTra.MELRADEXExceptionData
    <OperationContract()>
    Function TraceRequest(ByVal Request As RequestTrace) As DorleTra.MELRADEXExceptionData
    <OperationContract()>
    Function MergeConfig(ByVal ConnectionDB As String, ByVal JobDisplayId As String, ByVal Options As Integer) As DorleTra.MELRADEXExceptionData
    <OperationContract()>
    Function GetConfiguration(ByVal Options As Integer) As String
    <OperationContract()>
    Function SendConfiguration(ByVal Config As String) As DorleTra.MELRADEXExceptionData
    <OperationContract()>
    Function GetCurrentUserSecurityGroups(ByRef Groups As String) As DorleTra.MELRADEXExceptionData
    <OperationContract()>
    Sub RestartService(ByVal AuthKey As String)
    <OperationContract()>
    Function GetServiceStatus() As StatusServiceStatus
End Interface
