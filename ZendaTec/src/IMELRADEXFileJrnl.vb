Imports System.ServiceModel
''' <summary>
''' The contract of an agent's journal service: a job queues requests to monitor its roots through
''' the change journals of their volumes and exchanges lock lists; the service answers through
''' IMELRADEXFileJrnlCallback.
''' </summary>
<ServiceContract(CallbackContract:=GetType(IMELRADEXFileJrnlCallback))>
Public Interface IMELRADEXFileJrnl
    ''' <summary>Queues the request to the job of its JobKey; the reply comes as a callback.</summary>
    <OperationContract()>
    Function QueueRequest(ByVal Request As RequestMonitor) As DorleTra.MELRADEXExceptionData

    <OperationContract()>
    Function ExecuteRequest(ByVal Request As RequestTrace) As DorleTra.MELRADEXExceptionData

    <OperationContract(IsOneWay:=True)>
    Sub ExchangeLockLists(ByVal JobLockList As LockList)

    <OperationContract()>
    Function ExchangeLockListsWithReply(ByVal LockList As LockList) As String

    <OperationContract()>
    Function GetServiceStatus(ByVal JobId As Guid, ByVal ProgramType As Integer, ByVal RequestorMachine As String,
                              ByVal ClientVersionString As String, ByVal ClientFlags As Integer) As JrnlServiceStatus
End Interface
