''' <summary>
''' Sends a LaunchScheduler command to a configured scheduler agent whose port nothing listens on.
''' The command must come back carrying an error in ExData rather than raising an exception.
''' </summary>
<Collection("AgentConfig")>
Public Class MELRADEXComServiceSetLibTests
    <Fact>
    Public Sub CommandToAnAgentThatDoesNotAnswerComesBackWithItsError()
        Dim Common = NewCommon()
        AddAgent(NewConfig(Common), "SCHED1", FreePort())
        ServiceConfig.WriteXMLDatabase()
        Dim Command As New ZendaTec.CommandRequest With {.CommandType = ZendaTec.CommandRequest.CommandTypes.LaunchScheduler}
        Call New MELRADEXComServiceSetLib.ComServiceSet(Common).FindOrCreateServiceItem("SCHED1", "", MFTEnums.AgentConfig_Flags.Scheduler).StatusSendCommand(Command)
        Assert.NotNull(Command.ExData)
    End Sub
End Class
