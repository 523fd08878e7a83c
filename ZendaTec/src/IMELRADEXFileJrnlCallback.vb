Imports System.ServiceModel
''' <summary>
''' The client side of the journal service: the events of a job's roots, the replies to its
''' requests and the lock lists of the agent. The calls WithReply wait for the client; clients
''' older than 7.2.2010.21 get the one-way calls.
''' </summary>
Public Interface IMELRADEXFileJrnlCallback
    ''' <summary>Returns whether the service is to read more of the journal.</summary>
    <OperationContract()>
    Function CallbackMonitorEvents(ByVal Response As ResponseMonitorEvents) As Boolean

    <OperationContract(IsOneWay:=True)>
    Sub CallbackResponse(ByVal Response As ResponseToRequest)

    <OperationContract()>
    Function CallbackResponseWithReply(ByVal Response As ResponseToRequest) As String

    <OperationContract(IsOneWay:=True)>
    Sub CallbackQueryJournal(ByVal Response As ResponseQueryJournal)

    <OperationContract()>
    Function CallbackQueryJournalWithReply(ByVal Response As ResponseQueryJournal) As String

    <OperationContract(IsOneWay:=True)>
    Sub CallbackLockList(ByVal LockList As LockList)

    <OperationContract()>
    Function CallbackLockListWithReply(ByVal LockList As LockList) As String
End Interface
