Imports MELRADEXEnumLib.MELRADEXEnums
Imports ZendaTec

''' <summary>
''' Shares the AgentConfig collection, so it never runs in parallel with the other tests that write
''' the agent configuration.
''' </summary>
<Collection("AgentConfig")>
Public Class ObleRenTests
    ''' <summary>Hands Packages to the set of Item as the callback of Item's status service does.</summary>
    Private Shared Sub Receive(Item As MELRADEXComServiceSetLib.ComServiceItem, ParamArray Packages() As StatusPackage)
        ' The callback type is not public. It is found by name in the item's assembly and built
        ' through its non-public constructor that takes the item.
        Dim CallbackType As Type = Item.GetType.Assembly.GetType("MELRADEXComServiceSetLib.StatusCallback")
        Dim Callback = CType(Activator.CreateInstance(CallbackType, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {Item}, Nothing), IMELRADEXStatusCallback)
        Callback.CallbackStatusPackages(Packages)
    End Sub

    Private Shared Function Package(DB As Guid, ScheduleId As Integer, Status As JobObjectStatus) As StatusPackage
        ' Every package adds 4 files and 1 folder. StatusMon counts them together as 5 items
        ' added.
        Return New StatusPackage With {.DBGuid = DB, .ScheduleId = ScheduleId, .PublisherMachine = "SCHED1", .Messages = "copying",
            .JobStatus = New JobStatus With {.ScheduleId = ScheduleId, .JobName = "Nightly", .JobStatus = Status, .JobType = SyncObjectTypes.Schedule},
            .JobStatistics = New JobStatistics With {.FilesAdded = 4, .FoldersAdded = 1}}
    End Function

    <Fact>
    Public Sub StatusMonShowsAPublishedJob()
        Dim Common = NewCommon()
        NewConfig(Common)
        Using Mon As New ObleRen.StatusMon(Common)
            Dim DB As Guid = Guid.NewGuid
            ' One Busy package for schedule 12 of a new database.
            Receive(Mon.ServiceSet.FindOrCreateServiceItem("SCHED1", "", MFTEnums.AgentConfig_Flags.ConfigFlag_HasScheduler), Package(DB, 12, JobObjectStatus.Busy))
            Dim Shown = Assert.Single(Mon.JobStatusItems)
            ' ItemsAdded is 4 files plus 1 folder, compared as the Long 5.
            Assert.Equal({DB, "Nightly", "SCHED1", "copying", 5L}, {Shown.DBGuid, Shown.ScheduleName, Shown.SchedulerName, Shown.StatusLine1, Shown.ItemsAdded})
            Assert.Equal("Busy", Shown.JobStatusDisplay)
        End Using
    End Sub

    <Fact>
    Public Sub LaterPackageOfAScheduleChangesItsRowAndOneOfNoScheduleIsNotShown()
        Dim Common = NewCommon()
        NewConfig(Common)
        Using Mon As New ObleRen.StatusMon(Common)
            Dim Item = Mon.ServiceSet.FindOrCreateServiceItem("SCHED1", "", MFTEnums.AgentConfig_Flags.ConfigFlag_HasScheduler)
            Dim DB As Guid = Guid.NewGuid
            Dim Changed As ObleRen.JobStatusItem = Nothing
            ' Keeps the last item raised as changed, so the test can check that the update was
            ' signalled for the row shown.
            AddHandler Mon.StatusItemChanged, Sub(i) Changed = i
            Receive(Item, Package(DB, 12, JobObjectStatus.Busy))
            ' The second batch moves schedule 12 to NotRunning, shown as Job Completed. Its
            ' package with schedule 0 adds no row.
            Receive(Item, Package(DB, 12, JobObjectStatus.NotRunning), Package(DB, 0, JobObjectStatus.Busy))
            Dim Shown = Assert.Single(Mon.JobStatusItems)
            Assert.Same(Shown, Changed)
            Assert.Equal("Job Completed", Shown.JobStatusDisplay)
        End Using
    End Sub

    <Fact>
    Public Sub SchedulerThatCanNotBeReachedIsShownWithAnError()
        Dim Common = NewCommon()
        Dim Port = AddAgent(NewConfig(Common), "SCHED1", FreePort())
        ' Marks the first service config as a scheduler, so AskSchedulersForJobsStatus includes
        ' SCHED1, whose port nothing listens on.
        CType(Port.Table.DataSet, DBAgentConfig).ServiceConfigs(0).AgentOptions = MFTEnums.Server_ServiceConfigsFlags.Scheduler
        ServiceConfig.WriteXMLDatabase()
        Using Mon As New ObleRen.StatusMon(Common)
            Mon.ServiceSet.FindOrCreateServiceItem("SCHED1", "", MFTEnums.AgentConfig_Flags.ConfigFlag_HasScheduler).StatusLastMsgTime = #12/31/2078#
            Mon.AskSchedulersForJobsStatus(Guid.Empty)
            Dim Shown = Assert.Single(Mon.JobStatusItems)
            ' The error row carries the fixed message, including its trailing space, and the
            ' scheduler's name.
            Assert.Equal({"Unable to get status from the Scheduler. The service may not be running. ", "SCHED1"}, {Shown.ErrorMessage, Shown.SchedulerName})
        End Using
    End Sub

    <Fact>
    Public Sub SchedulerErrorTakesThePlaceOfItsJobs()
        Dim Common = NewCommon()
        NewConfig(Common)
        Using Mon As New ObleRen.StatusMon(Common)
            Receive(Mon.ServiceSet.FindOrCreateServiceItem("SCHED1", "", MFTEnums.AgentConfig_Flags.ConfigFlag_HasScheduler), Package(Guid.NewGuid, 12, JobObjectStatus.Busy))
            ' Scheduler names are matched without regard to case. The second message, under the
            ' upper-case name, replaces the first, and together they leave one Error row in place
            ' of the job row.
            Mon.AddSchedulerErrorMessage("sched1", "down")
            Mon.AddSchedulerErrorMessage("SCHED1", "still down")
            Dim Shown = Assert.Single(Mon.JobStatusItems)
            Assert.Equal({"still down", "SCHED1"}, {Shown.ErrorMessage, Shown.SchedulerName})
            Assert.Equal(JobObjectStatus.Error, Shown.JobStatus)
        End Using
    End Sub
End Class
