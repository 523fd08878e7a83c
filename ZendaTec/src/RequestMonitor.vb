Imports System.Runtime.Serialization
''' <summary>
''' A request of a job to an agent's journal service: monitor a root through its volume's change
''' journal, read, query, pause or resize the journal, or end the job.
''' </summary>
<DataContract>
Public Class RequestMonitor
    Public Enum RequestTypes As Int32
        ''' <summary>Start (or refresh) the monitor of RootPath with Rules.</summary>
        StartMonitor = 1
        StopMonitor = 2
        ''' <summary>Read the journal from StartUSN (0 keeps the current place) up to StopUSN.</summary>
        ReadJournal = 3
        ''' <summary>Reply with the state of RootPath's journal (CallbackQueryJournal).</summary>
        QueryJournal = 4
        PauseJournal = 5
        ''' <summary>Make RootPath's journal MaxJournalSize bytes large.</summary>
        ResizeJournal = 6
        ''' <summary>Stop the roots of RelationId.</summary>
        JobEnd = 7
        ''' <summary>End the job.</summary>
        JobAbort = 8
        AgentServiceVolumesQuery = 9
        MonitorStart = StartMonitor
        Mount = StartMonitor
        Unmount = JobAbort
        ReadJournalChanges = ReadJournal
        CreateChangeJournal = ResizeJournal
        StopJournaling = JobAbort
    End Enum

    <Flags> Public Enum RequestFlags As Int32
        None = 0
        ''' <summary>With a new JobId, a job of the same JobKey is replaced.</summary>
        ForceRepeat = &H1
        ''' <summary>The job tracks the locks of open files.</summary>
        KernelMode = &H2
        ''' <summary>A closed file is reported as deleted, without its owner.</summary>
        DoNotReturnLocks = &H4
        ''' <summary>Opens and data changes of open files are returned too.</summary>
        MonitorOpens = &H8
        ''' <summary>Changes of security are returned, with the file's security descriptor.</summary>
        MonitorSecurity = &H10
        ''' <summary>Roots of other JobIds of this job are stopped.</summary>
        MoveOtherRoots = &H20
        MonitorFRNs = &H40
        ''' <summary>Reading stops at the journal's end as it is now.</summary>
        MoveJournal = &H80
        AllowInSyncLocks = &H100
        CollectExcludedList = &H200
        WantsGotAccess = &H400
        RemoveExtraneous = &H800
        AdvancedLocking = KernelMode
        ''' <summary>The reply to a query tells the age of the journal's oldest record.</summary>
        ReturnAgeLimit = &H1000
        ''' <summary>The service keeps the files it reads in a table of file ids rather than a list.</summary>
        UseFileIdTable = &H2000
    End Enum

    <DataMember(Order:=1)> Public Property RequestId As Guid
    <DataMember(Order:=2)> Public Property RequestType As RequestTypes
    <DataMember(Order:=3)> Public Property Flags As RequestFlags
    ''' <summary>The job's key at the agent; one Job serves each key.</summary>
    <DataMember(Order:=4)> Public Property JobKey As Guid
    <DataMember(Order:=5)> Public Property JobId As Guid
    <DataMember(Order:=6)> Public Property JobDisplayId As String
    <DataMember(Order:=7)> Public Property ComServiceId As Guid
    ''' <summary>The client's version as MELRADEXCommon.BytesToInt of its four parts.</summary>
    <DataMember(Order:=8)> Public Property ClientVersion As Int32
    <DataMember(Order:=9)> Public Property RelationId As Int32
    <DataMember(Order:=10)> Public Property RootIndex As Int32
    <DataMember(Order:=11)> Public Property VolumeId As Int64
    ''' <summary>A folder with drive letter and trailing backslash, such as C:\Data\.</summary>
    <DataMember(Order:=12)> Public Property RootPath As String
    <DataMember(Order:=13)> Public Property Rules As MonitorRule()
    ''' <summary>The journal the USNs belong to; 0 takes the volume's current journal.</summary>
    <DataMember(Order:=14)> Public Property StartJournalId As Int64
    <DataMember(Order:=15)> Public Property StartUSN As Int64
    <DataMember(Order:=16)> Public Property StopUSN As Int64
    <DataMember(Order:=17)> Public Property MaxJournalSize As Int64

    ''' <summary>JobKey|VolumeId when VolumeId is set, otherwise JobKey|RelationId|RootIndex.</summary>
    Public ReadOnly Property RootKey As String
        Get
            If VolumeId <> 0 Then Return JobKey.ToString & "|" & VolumeId.ToString
            Return JobKey.ToString & "|" & RelationId.ToString & "|" & RootIndex.ToString
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return String.Format("RequestMonitor RequestType={0}, Flags={1}, RequestId={2}, JobKey={3}, JobId={4}, JobDisplayId={5}, ComServiceId={6}, RelationId={7}, RootIndex={8}, VolumeId={9}, RootPath={10}, Rules={11}, StartJournalId=0x{12:x}, StartUSN=0x{13:x}, StopUSN=0x{14:x}",
                             RequestType, Flags, RequestId, JobKey, JobId, JobDisplayId, ComServiceId, RelationId, RootIndex, MELRADEXEnumLib.MELRADEXEnums.DisplayKeyWithHubId(VolumeId), RootPath,
                             If(Rules Is Nothing, 0, Rules.Length), StartJournalId, StartUSN, StopUSN)
    End Function
End Class
