Imports System.Runtime.Serialization
''' <summary>A file action of a job in progress or in its queue, as its status shows it.</summary>
<DataContract>
Public Class FileActionStatus
    <DataMember(Order:=1)> Public Property RequestId As Guid
    <DataMember(Order:=2)> Public Property FileName As String = ""
    <DataMember(Order:=3)> Public Property SubFolder As String = ""
    ''' <summary>"[computer]path" of the source root.</summary>
    <DataMember(Order:=4)> Public Property SourceRoot As String = ""
    <DataMember(Order:=5)> Public Property DestRoots As String()
    <DataMember(Order:=6)> Public Property FileSize As Int64
    <DataMember(Order:=7)> Public Property BytesCopied As Int64
    ''' <summary>Bytes sent so far; negative while the action has not started.</summary>
    <DataMember(Order:=8)> Public Property BytesTransmitted As Int64
    <DataMember(Order:=9)> Public Property StartTime As Date
    <DataMember(Order:=10)> Public Property Flags As FileActionFlags
    Public Property LastActionActivityCheck As Date

    Public Function Clone() As FileActionStatus
        Return CType(MemberwiseClone(), FileActionStatus)
    End Function

    <Flags()> Public Enum FileActionFlags As Int32
        None = 0
        HasMoreStatusItems = &H1
        DeltaTransfer = &H2
        SignatureCalculated = &H4
        ACT_FILTER_RECURSIVE = &H8
        BUPPR_DB = &H10
        RSTREQ = &H20
        RSTVRFY = &H40
    End Enum
End Class
