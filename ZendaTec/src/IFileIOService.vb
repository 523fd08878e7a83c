Imports System.ServiceModel
''' <summary>
''' The contract of an agent's file I/O service. A program connects first (ConnectToService), on a
''' duplex channel whose callback is IFileIOCallback, and then queues its file task requests; each
''' comes back completed through the callback. The WithReply forms of the one-way operations only
''' confirm that the service took the message.
''' </summary>
<ServiceContract(CallbackContract:=GetType(IFileIOCallback))>
Public Interface IFileIOService
    <OperationContract()>
    Function ConnectToService(Type As Integer, AccessName As String, JobId As Guid, JobDisplayId As String, ClientData As FileIOConnectData) As FileIOConnectData

    <OperationContract()>
    Function SetCredentials(Credentials As MELRADEXCredentials) As DorleTra.MELRADEXExceptionData

    <OperationContract()>
    Function GetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String) As IOServiceStatus

    ''' <summary>Queues a file task request; the completed request comes back through the callback.</summary>
    <OperationContract(IsOneWay:=True)>
    Sub QueueReceivedRequest(Request As FileTaskRequest)

    ''' <summary>Another agent's service hands back a request this service sent it.</summary>
    <OperationContract(IsOneWay:=True)>
    Sub FileIOResponseViaService(Request As FileTaskRequest)

    <OperationContract()>
    Function FileIOResponseViaServiceWithReply(Request As FileTaskRequest) As FileTaskRequestReply

    <OperationContract(IsOneWay:=True)>
    Sub SendConnectionStatus(ConnectionStatus As ConnectionStatus)

    <OperationContract()>
    Function SendConnectionStatusWithReply(ConnectionStatus As ConnectionStatus) As ConnectionStatus

    ''' <summary>Keeps the copy block task TaskId of another agent alive.</summary>
    <OperationContract(IsOneWay:=True)>
    Sub PingCopyBlockTask(TaskId As Guid)

    <OperationContract()>
    Function GetCopyProgress(CopyProgressRequest As CopyProgressRequest) As FileActionStatus()

    <OperationContract()>
    Function BrowseWithReply(BrowseRequest As BrowseRequest) As FileTaskRequestReply
End Interface
