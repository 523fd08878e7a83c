Imports MELRADEXEnumLib.MELRADEXEnums
Imports SyncStatusD.Globals
Imports ZendaTec

''' <summary>The status window's logic that runs without its window: the job of its switches followed
''' through the status service, and the cancel-job dialog's answer sent to that job.</summary>
<Collection("AgentConfig")>
Public Class SyncStatusDTests
    <Fact>
    Public Sub StatusWindowKeepsTheStatusOfTheJobOfItsSwitchesAndSendsItTheCancelAnswer()
        Dim Common = NewCommon()
        Using LormeVioTests.StartStatus(Common)
            ' The job as the engine runs it, its set's job the /6 that the preview hands on.
            Dim Job As New MELRADEXComServiceSetLib.ComServiceSet(Common)
            Dim Received As New Concurrent.BlockingCollection(Of CommandRequest)
            AddHandler Job.StatusCommand, Sub(Command, ComServiceId)
                                              Received.Add(Command)
                                              Job.Item(ComServiceId).StatusSendCommandCompletion(Command)
                                          End Sub
            Assert.True(Job.LocalServiceItem.StatusConnectToService())
            ProcessCommandLine({"/XP", "/RDocs", "/T", "/6" & Job.JobId.ToString, "/20", "/30", "/47"})
            Assert.True(FollowJob())
            Job.LocalServiceItem.StatusPublish(New PublisherInfo With {.JobId = Job.JobId, .Messages = "Copying",
                .JobStatus = New JobStatus With {.RelationId = 7, .JobType = SyncObjectTypes.Schedule}, .StatusChange = PublisherInfo.StatusChangeFlags.Msgs Or PublisherInfo.StatusChangeFlags.JobInfo})
            Dim WaitUntil As Date = Date.UtcNow.AddSeconds(10)
            Do Until g_CurrentStatus.Messages = "Copying" OrElse Date.UtcNow > WaitUntil
                Threading.Thread.Sleep(50)
            Loop
            Assert.Equal("Copying", g_CurrentStatus.Messages)
            Assert.Equal(7, g_CurrentStatus.JobStatus.RelationId)
            ' Without Nolocks in its package, the job may keep locks.
            Assert.True(g_UsesLocking)

            ' Skip the step, keeping the locks: the engine cancels the relation of that step and keeps its locks.
            Assert.Null(SendCancelJob(SyncCancelChoices.CancelSkipStep, True).ExData)
            Dim Cancel As CommandRequest = Nothing
            Assert.True(Received.TryTake(Cancel, 10000))
            Assert.Equal(CommandRequest.CommandTypes.CancelJob, Cancel.CommandType)
            Assert.Equal(7, Cancel.RelationId)
            Assert.Equal(CommandRequest.CommandFlags.LeaveLocksInPlace, Cancel.Flags)
        End Using
    End Sub

    <Fact>
    Public Sub StatusConnectionSwitchesNameTheServiceAndTheWholeJobIsCancelledUnlessTheAnswerIsToGoOn()
        Dim Port As Integer = FreePort()
        Using LormeVioTests.StartStatus(NewCommon(), Port)
            ProcessCommandLine({"/XP", "/SNightly", "/6" & Guid.NewGuid.ToString, "/5" & CInt(MFTEnums.BindingTypes.tcp) & "!" & CInt(MFTEnums.EncryptionTypes.None) & "!" & Port & "!STATUS2", "/8STATUS2", "/9localhost"})
            Assert.Equal("STATUS2", StatusServer.ComServerNameUpper)
            Assert.Null(SendCancelJob(SyncCancelChoices.IgnoreRequest, True))
            ' The service at the port of /5, reached by the name of /9, answers that no such job runs.
            Dim Sent = SendCancelJob(SyncCancelChoices.CancelSkipJob, False)
            Assert.Equal({0, CInt(CommandRequest.CommandFlags.None)}, {Sent.RelationId, CInt(Sent.Flags)})
            Assert.Contains("No job or scheduler", Sent.ExData.Message)
        End Using
    End Sub
End Class
