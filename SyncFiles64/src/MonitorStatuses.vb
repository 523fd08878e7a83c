''' <summary>Values of Schedules.Status that the engine sets and tests: W waiting for its next run,
''' H on hold, R due to run, I to be made ready again after a change, C changed.</summary>
Friend NotInheritable Class MonitorStatuses
    Public Const Waiting As String = "W"
    Public Const Hold As String = "H"
    Public Const WaitingToExecute As String = "R"
    Public Const Initializing As String = "I"
    Public Const Modified As String = "C"
End Class
