''' <summary>The agent-service program as its service start runs it, on this computer's agent configuration.</summary>
<Collection("AgentConfig")>
Public Class MELRADEXComServiceTests
    <Fact>
    Public Sub StatusFileIOAndJournalServicesEachAnswerAtTheirAddress()
        Dim Common = NewCommon()
        AddAgent(NewConfig(Common), MachineName.LocalMachine.ComputerName, FreePort())
        ServiceConfig.WriteXMLDatabase()
        Dim Program As New MELRADEXComService.MELRADEXComService
        ' OnStart and OnStop are non-public instance methods, so they are called through
        ' reflection on one program object.
        Dim Run = Sub(Name As String, Args As Object()) GetType(MELRADEXComService.MELRADEXComService).GetMethod(Name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Program, Args)
        ' Started with an empty argument list. The Finally block calls OnStop even when a check
        ' fails.
        Run("OnStart", {New String() {}})
        Try
            Dim Agent = New MELRADEXComServiceSetLib.ComServiceSet(Common).LocalServiceItem
            Dim StatusError, FileIOError, JrnlError As MELRADEXException, Port As ConnectionConfig = Nothing
            Agent.StatusTestConnection(Guid.Empty, StatusError, Port)
            Agent.FileIOTestConnection(Guid.Empty, FileIOError, Port, Guid.Empty, "")
            Agent.JrnlTestConnection(Guid.Empty, JrnlError, Port)
            ' Each test connection reports failure through its out parameter. Mapping Nothing to
            ' an empty string makes three successes equal three empty strings, and any message
            ' that does appear shows in the failure.
            Assert.Equal({"", "", ""}, {StatusError, FileIOError, JrnlError}.Select(Function(e) If(e Is Nothing, "", e.Message)))
        Finally
            Run("OnStop", {})
        End Try
    End Sub
End Class
