<Assembly: Runtime.CompilerServices.InternalsVisibleTo("Sync.Tests")>
''' <summary>
''' The status display's shared state: the status of the job it shows, the theme and the answers of
''' the cancel-job dialog; the job is followed through its status service.
''' </summary>
Friend Module Globals

    ''' <summary>What the user chose in the cancel-job dialog.</summary>
    Friend Enum SyncCancelChoices
        IgnoreRequest = 0
        CancelSkipStep = 1
        CancelSkipJob = 2
    End Enum

    Friend g_CurrentStatus As New ZendaTec.StatusPackage With {.JobStatus = New ZendaTec.JobStatus}
    Friend g_WPFThemes As MELRADEXWPFLib.WPFTheme
    ''' <summary>True when the job locks the files it works on.</summary>
    Friend g_UsesLocking As Boolean
    Friend WithEvents ServiceSet As MELRADEXComServiceSetLib.ComServiceSet
    ''' <summary>The status service the job's status comes from and its commands go to.</summary>
    Friend StatusServer As MELRADEXComServiceSetLib.ComServiceItem
    ''' <summary>The job shown (/6), already running: the preview started it and accepted its preview.</summary>
    Friend g_JobIdForJob As Guid

    ''' <summary>
    ''' Reads the switches the preview starts this program with: /6 the job, /5 /8 /9 the status
    ''' connection (binding!encryption!port!computer, the computer, its access name), this computer's
    ''' status service unless all three are given. The others name the job to the engine, which runs it.
    ''' </summary>
    Friend Sub ProcessCommandLine(Args() As String)
        Dim Connection As String = "", Computer As String = "", AccessName As String = ""
        For Each Arg As String In Args
            Select Case UCase(Left(Arg, 2))
                Case "/6" : g_JobIdForJob = New Guid(Mid(Arg, 3))
                Case "/5" : Connection = Mid(Arg, 3)
                Case "/8" : Computer = Mid(Arg, 3)
                Case "/9" : AccessName = Mid(Arg, 3)
            End Select
        Next
        ServiceSet = New MELRADEXComServiceSetLib.ComServiceSet(cMELRADEX)
        If Len(Connection) = 0 OrElse Len(Computer) = 0 OrElse Len(AccessName) = 0 Then
            StatusServer = ServiceSet.LocalServiceItem
        Else
            Dim Parts() As String = Connection.Split("!"c)
            ValriRiaLib.ServiceConfig.FindOrCreateServiceConfig(Computer, , , CType(CInt(Parts(0)), MELRADEXEnumLib.MFTEnums.BindingTypes),
                                                                CType(CInt(Parts(1)), MELRADEXEnumLib.MFTEnums.EncryptionTypes), CInt(Parts(2)))
            StatusServer = ServiceSet.FindOrCreateServiceItem(Computer, AccessName, MELRADEXEnumLib.MFTEnums.AgentConfig_Flags.ForceExtSecHint)
        End If
    End Sub

    ''' <summary>Connects to the status service and subscribes for the job's status; False, with the error shown, when it can't.</summary>
    Friend Function FollowJob() As Boolean
        Dim exStatus As MELRADEXException = Nothing
        If Not StatusServer.StatusConnectToService(exStatus) Then
            cMELRADEX.MELRADEX_DebugNotify(exStatus.Message, MsgBoxStyle.Exclamation, True)
            Return False
        End If
        StatusServer.StatusSubscribe(New ZendaTec.SubscribeRequest With {.JobId = g_JobIdForJob,
            .DetailsNeeded = ZendaTec.SubscribeRequest.StatusDetailFlags.JobIdItem Or ZendaTec.SubscribeRequest.StatusDetailFlags.JobName})
        Return True
    End Function

    ''' <summary>Keeps the latest status package of the job; a package without the job's status keeps the one before.</summary>
    Private Sub ServiceSet_StatusPackages(ByVal StatusPackages() As ZendaTec.StatusPackage, ByVal ComServiceId As Guid) Handles ServiceSet.StatusPackages
        For Each Package As ZendaTec.StatusPackage In StatusPackages
            If Package.JobStatus Is Nothing Then Package.JobStatus = g_CurrentStatus.JobStatus
            g_CurrentStatus = Package
        Next
        g_UsesLocking = (g_CurrentStatus.Flags And ZendaTec.StatusPackage.StatusPkg_Flags.Nolocks) = 0
    End Sub

    ''' <summary>
    ''' Sends the cancel-job dialog's answer to the job as the CancelJob command the engine reads: the
    ''' current step's relation, or the whole job (RelationId 0), its locks kept when asked. Nothing is
    ''' sent for IgnoreRequest. Returns the command with the answer in its ExData.
    ''' </summary>
    Friend Function SendCancelJob(Choice As SyncCancelChoices, PreserveLocks As Boolean) As ZendaTec.CommandRequest
        If Choice = SyncCancelChoices.IgnoreRequest Then Return Nothing
        Dim Command As New ZendaTec.CommandRequest With {.CommandType = ZendaTec.CommandRequest.CommandTypes.CancelJob, .JobId = g_JobIdForJob, .DBGuid = g_CurrentStatus.DBGuid,
            .RelationId = If(Choice = SyncCancelChoices.CancelSkipStep, g_CurrentStatus.JobStatus.RelationId, 0),
            .Flags = If(PreserveLocks, ZendaTec.CommandRequest.CommandFlags.LeaveLocksInPlace, ZendaTec.CommandRequest.CommandFlags.None)}
        StatusServer.StatusSendCommand(Command)
        Return Command
    End Function

End Module
