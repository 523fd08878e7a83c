Imports System.ServiceModel
''' <summary>
''' The contract of an agent's status service: a program hands it a command for the scheduler or the
''' job it names, and gets back the error of the command, or Nothing.
''' </summary>
<ServiceContract()>
Public Interface IMELRADEXStatus
    <OperationContract()>
    Function SendCommand(ByVal Command As CommandRequest) As DorleTra.MELRADEXExceptionData
End Interface
