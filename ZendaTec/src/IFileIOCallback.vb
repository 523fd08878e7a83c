Imports System.ServiceModel
''' <summary>
''' What a file I/O service sends back to the program that connected to it: completed file task
''' requests, browse results and connection test results.
''' </summary>
<ServiceContract()>
Public Interface IFileIOCallback
    ''' <summary>A request the program queued, completed.</summary>
    <OperationContract(IsOneWay:=True)>
    Sub FileIOResponse(Request As FileTaskRequest)

    <OperationContract(IsOneWay:=True)>
    Sub BrowseResponse(Request As BrowseRequest)

    <OperationContract(IsOneWay:=True)>
    Sub CallbackConnectionStatus(ConnectionStatus As ConnectionStatus)
End Interface
