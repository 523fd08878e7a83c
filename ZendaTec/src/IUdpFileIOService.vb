Imports System.ServiceModel
''' <summary>
''' The file I/O service over UDP: one-way operations only, but for the service's status.
''' </summary>
<ServiceContract()>
Public Interface IUdpFileIOService
    <OperationContract(IsOneWay:=True)>
    Sub UdpFileIORequest(Request As FileTaskRequest)

    <OperationContract(IsOneWay:=True)>
    Sub QueueReceivedRequest(Request As FileTaskRequest)

    <OperationContract(IsOneWay:=True)>
    Sub Browse(Request As BrowseRequest)

    <OperationContract()>
    Function GetServiceStatus(JobId As Guid, ProgramType As Integer, RequestorMachine As String) As IOServiceStatus
End Interface
