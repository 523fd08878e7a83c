''' <summary>What the sync engine asks of an agent besides its file tasks: its names and version, its
''' credentials and volume details, and the lock status the engine owes it.</summary>
Partial Public Class ComServiceItem
    ''' <summary>True when the agent is this computer's.</summary>
    Public ReadOnly Property OnLocalMachine As Boolean
        Get
            Return ComServerNameUpper = DorleTra.MachineName.LocalMachine.ComputerNameUpper
        End Get
    End Property

    ''' <summary>The remote differential compression version the agent needs of its peers.</summary>
    Public ReadOnly Property MinimumRDCVersion As Integer
        Get
            Return RDCVersion
        End Get
    End Property

    ''' <summary>The lock status not yet sent to the agent, and whether it needs the full list.</summary>
    Public Property PendingLockStatus As New List(Of LockStatus)
    Public Property NeedFullLockList As Boolean

    ''' <summary>Hands the credentials the agent uses for its paths to its file I/O service; True when it took them.</summary>
    Public Function FileIOSetCredentials(Credentials As MELRADEXCredentials) As Boolean
        If Not FileIOConnectToService() Then Return False
        Try
            Dim ExData As MELRADEXExceptionData
            SyncLock m_FileIOLock
                ExData = m_FileIOChannel.SetCredentials(Credentials)
            End SyncLock
            If ExData IsNot Nothing Then MELRADEX_AssertErrAttach(ExData.CreateMELRADEXException(m_Set.m_Common), "", "")
            Return ExData Is Nothing
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            Return False
        End Try
    End Function

    ''' <summary>The details of the volume of Data.Path on the agent, with its login; the error of the request comes back in Ex.</summary>
    Public Function GetVolumeInfo(Data As MELRADEXVolumeInfoData, AgentReg1 As String, AgentReg2 As String, ByRef Ex As MELRADEXException) As MELRADEXVolumeInfoData
        Dim Request As New FileTaskRequest With {.FileAction = FileTaskRequest.ActionRequests.GetPathInfo, .VolumeInfo = Data,
                                                 .AgentReg1 = AgentReg1, .AgentReg2 = AgentReg2, .ComServiceAccessName = AccessName}
        Request = FileIOFileTaskRequest(Request, True)
        Ex = Request.ex
        Return If(Request.VolumeInfo, Data)
    End Function

    ''' <summary>Closes the connection to the agent's file I/O service, so that the next request connects
    ''' again; WasConnected tells whether it was connected.</summary>
    Public Sub DropConnections(ByRef WasConnected As Boolean, Optional Abort As Boolean = False)
        SyncLock m_FileIOLock
            WasConnected = _FileIOConnected
            _FileIOConnected = False
            If m_FileIOFactory IsNot Nothing Then
                Try
                    If Abort Then m_FileIOFactory.Abort() Else m_FileIOFactory.Close()
                Catch Failed As Exception
                    m_FileIOFactory.Abort()
                End Try
                m_FileIOFactory = Nothing
            End If
        End SyncLock
    End Sub
End Class
