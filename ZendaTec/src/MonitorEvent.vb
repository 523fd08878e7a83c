Imports System.Runtime.Serialization
''' <summary>
''' One change of a monitored root, from a record of the volume's change journal, or a marker of
''' the journal service (checkpoint, end of journal, scan, error). Subfolder is relative to the
''' root, with leading and trailing backslash.
''' </summary>
<DataContract>
Public Class MonitorEvent
    <Flags> Public Enum EventFlags As Int32
        None = 0
        ''' <summary>The journal has been read up to the request's StopUSN.</summary>
        EndOfJournal = &H1
        ''' <summary>No change: NextUSN tells how far the journal has been read.</summary>
        Checkpoint = &H2
        ''' <summary>The folder (FileName "*") is to be scanned.</summary>
        CheckFolder = &H4
        SpecifyFolder = &H8
        ''' <summary>The journal could not be read (MELRADEXEx tells why); the roots are to be scanned.</summary>
        JrnlError_Driver = &H10000
        ''' <summary>Records were lost from the journal before they were read.</summary>
        JrnlOverflow = &H20000
    End Enum

    <DataMember(Order:=1)> Public Property USN As Int64
    ''' <summary>The USN to read from after this event.</summary>
    <DataMember(Order:=2)> Public Property NextUSN As Int64
    <DataMember(Order:=3)> Public Property USN_ReasonCode As MELRADEXEnumLib.MELRADEXEnums.USN_ReasonCodes
    <DataMember(Order:=4)> Public Property Flags As EventFlags
    <DataMember(Order:=5)> Public Property FRN As FRN
    <DataMember(Order:=6)> Public Property RelationId As Int32
    <DataMember(Order:=7)> Public Property RootIndex As Int32
    ''' <summary>The one-based index of the rule that let the event pass; 0 for none.</summary>
    <DataMember(Order:=8)> Public Property RuleIndex As Int32
    <DataMember(Order:=9)> Public Property VolumeId As Int64
    <DataMember(Order:=10)> Public Property Subfolder As String
    <DataMember(Order:=11)> Public Property FileName As String
    <DataMember(Order:=12)> Public Property FileAttributes As MELRADEXEnumLib.WinAPIs.FileAttributes
    ''' <summary>The time of the record, as a Windows file time (UTC).</summary>
    <DataMember(Order:=13)> Public Property EventTimestamp As Int64
    ''' <summary>Who has the file open, when its lock is tracked.</summary>
    <DataMember(Order:=14)> Public Property AccessedBy As String
    <DataMember(Order:=15)> Public Property FileCreationDate As DateTime
    <DataMember(Order:=16)> Public Property ModificationDate As DateTime
    <DataMember(Order:=17)> Public Property FileSize As Int64
    ''' <summary>The file's security descriptor (self-relative), when security is monitored.</summary>
    <DataMember(Order:=18)> Public Property Security As Byte()
    <DataMember(Order:=19)> Public Property MELRADEXEx As DorleTra.MELRADEXExceptionData

    ''' <summary>A copy for one root: its relation, root index, subfolder and rule.</summary>
    Public Function Clone(ByVal RelationId As Int32, ByVal RootIndex As Int32, ByVal Subfolder As String, Optional ByVal RuleIndex As Int32 = 0) As MonitorEvent
        Dim NewEvent As MonitorEvent = CType(Me.MemberwiseClone, MonitorEvent)
        NewEvent.RelationId = RelationId
        NewEvent.RootIndex = RootIndex
        NewEvent.Subfolder = Subfolder
        NewEvent.RuleIndex = RuleIndex
        Return NewEvent
    End Function

    ''' <summary>
    ''' A size estimate that decides how many events fit in one ResponseMonitorEvents: a fixed 120
    ''' bytes, two bytes per character of the strings plus two, and the security descriptor.
    ''' </summary>
    Public ReadOnly Property ClassSize As Int32
        Get
            Dim Size As Int32 = 120
            Size += (Len(Subfolder) + 1) << 1
            Size += (Len(FileName) + 1) << 1
            Size += (Len(AccessedBy) + 1) << 1
            If Security IsNot Nothing Then Size += Security.Length
            If MELRADEXEx IsNot Nothing Then Size += (Len(MELRADEXEx.Message) + Len(MELRADEXEx.StackTrace) + Len(MELRADEXEx.InnerExceptionText) + 32) << 1
            Return Size
        End Get
    End Property

    Public Overrides Function ToString() As String
        Dim Text As String = String.Format("MonitorEvent USN=0x{0:x}, NextUSN=0x{1:x}, USN_ReasonCode={2}, Flags={3}, RelationId={4}, RootIndex={5}, RuleIndex={6}, VolumeId={7}, FileAttributes={8}, AccessedBy={9}",
                                           USN, NextUSN, USN_ReasonCode, Flags, RelationId, RootIndex, RuleIndex, MELRADEXEnumLib.MELRADEXEnums.DisplayKeyWithHubId(VolumeId), FileAttributes, AccessedBy) &
                             vbCrLf & "Path=" & Subfolder & FileName
        If MELRADEXEx IsNot Nothing Then Text &= vbCrLf & MELRADEXEx.ToString(2)
        Return Text
    End Function
End Class
