Imports System.Runtime.Serialization
''' <summary>
''' The journal service's reply to a QueryJournal request: the state of the volume's change
''' journal, or the error that kept it from being read.
''' </summary>
<DataContract>
Public Class ResponseQueryJournal
    <DataMember(Order:=1)> Public Property RequestId As Guid
    <DataMember(Order:=2)> Public Property JobId As Guid
    <DataMember(Order:=3)> Public Property ComServiceId As Guid
    <DataMember(Order:=4)> Public Property RelationId As Int32
    <DataMember(Order:=5)> Public Property RootIndex As Int32
    <DataMember(Order:=6)> Public Property VolumeId As Int64
    <DataMember(Order:=7)> Public Property JournalId As Int64
    ''' <summary>The first USN still in the journal.</summary>
    <DataMember(Order:=8)> Public Property FirstUSN As Int64
    ''' <summary>The USN the next record will get.</summary>
    <DataMember(Order:=9)> Public Property USNCurrentEnd As Int64
    ''' <summary>Bytes of records in the journal (USNCurrentEnd less FirstUSN).</summary>
    <DataMember(Order:=10)> Public Property JournalSize As Int64
    <DataMember(Order:=11)> Public Property MaximumSize As Int64
    ''' <summary>The age of the first record; zero when it could not be read.</summary>
    <DataMember(Order:=12)> Public Property AgeOldest As TimeSpan
    <DataMember(Order:=13)> Public Property ExData As DorleTra.MELRADEXExceptionData

    Public Function Clone() As ResponseQueryJournal
        Return CType(Me.MemberwiseClone, ResponseQueryJournal)
    End Function

    Public Overrides Function ToString() As String
        Dim Text As String = String.Format("ResponseQueryJournal RequestId={0}, JobId={1}, ComServiceId={2}, RelationId={3}, RootIndex={4}, VolumeId={5}, JournalId=0x{6:x}, FirstUSN=0x{7:x}, USNCurrentEnd=0x{8:x}, JournalSize={9:n0}, MaximumSize={10:n0}, AgeOldest={11}",
                                           RequestId, JobId, ComServiceId, RelationId, RootIndex, MELRADEXEnumLib.MELRADEXEnums.DisplayKeyWithHubId(VolumeId), JournalId, FirstUSN, USNCurrentEnd, JournalSize, MaximumSize, AgeOldest)
        If ExData IsNot Nothing Then Text &= vbCrLf & ExData.ToString(2)
        Return Text
    End Function
End Class
