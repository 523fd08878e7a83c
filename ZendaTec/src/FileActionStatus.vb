Imports System.Runtime.Serialization
''' <summary>
''' The progress of one file copy on a file I/O service, as GetCopyProgress returns it.
''' </summary>
<DataContract>
Public Class FileActionStatus

    <Flags>
    Public Enum FileActionFlags As Integer
        None = &H0
        BUPPR_DB = &H1
        DeltaTransfer = &H2
        HasMoreStatusItems = &H4
        RSTREQ = &H8
        RSTVRFY = &H10
        SignatureCalculated = &H20
    End Enum

    <DataMember(Order:=1)> Public Property RequestId As Guid
    <DataMember(Order:=2)> Public Property FileAction As FileTaskRequest.ActionRequests
    <DataMember(Order:=3)> Public Property Flags As FileActionFlags
    ''' <summary>
    ''' These empty-string initial values hold only for objects made with New. A deserialized item
    ''' whose message lacks them gets Nothing, which ClassSize accepts because Len of Nothing is 0.
    ''' </summary>
    <DataMember(Order:=4)> Public Property SourceRoot As String = ""
    <DataMember(Order:=5)> Public Property DestRoots As String()
    <DataMember(Order:=6)> Public Property SubFolder As String = ""
    <DataMember(Order:=7)> Public Property FileName As String = ""
    <DataMember(Order:=8)> Public Property FileSize As Long
    <DataMember(Order:=9)> Public Property BytesCopied As Long
    ''' <summary>Bytes sent over the network; -2 while the copy waits to start.</summary>
    <DataMember(Order:=10)> Public Property BytesTransmitted As Long
    <DataMember(Order:=11)> Public Property StartTime As Date
    <DataMember(Order:=12)> Public Property LastActionActivityCheck As Date

    ''' <summary>About the bytes the item takes in a reply.</summary>
    Public ReadOnly Property ClassSize As Integer
        Get
            ' This is a rough size: 128 bytes fixed plus 2 per character (UTF-16). For SourceRoot
            ' "C:\Data" (7 characters), SubFolder "" and FileName "a.txt" (5 characters), that is
            ' 128 + 2 * 12 = 152.
            Dim Size As Integer = 128 + 2 * (Len(SourceRoot) + Len(SubFolder) + Len(FileName))
            ' Each destination root adds 2 per character plus 16, so one root "D:\B" adds 24,
            ' making 176 in the example above. An empty array adds 0.
            If DestRoots IsNot Nothing Then Size += DestRoots.Sum(Function(r) 2 * Len(r) + 16)
            Return Size
        End Get
    End Property

    ''' <summary>
    ''' This is a shallow copy: DestRoots stays the same array in both, so changing an element shows
    ''' in both, while assigning a new array to one does not.
    ''' </summary>
    Public Function Clone() As FileActionStatus
        Return DirectCast(MemberwiseClone(), FileActionStatus)
    End Function

    Public Overrides Function ToString() As String
        ' The n0 format groups digits by the current culture, for example 1234567 as "1,234,567"
        ' under English (US).
        Return String.Format("FileActionStatus RequestId={0}, FileAction={1}, Flags={2}, SourceRoot={3}, SubFolder={4}, FileName={5}, FileSize={6:n0}, BytesCopied={7:n0}, BytesTransmitted={8:n0}",
                             RequestId, FileAction, Flags, SourceRoot, SubFolder, FileName, FileSize, BytesCopied, BytesTransmitted)
    End Function
End Class
