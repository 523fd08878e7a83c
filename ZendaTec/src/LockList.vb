Imports System.Runtime.Serialization
''' <summary>
''' Lock states of the files of a job, exchanged between the job and an agent's journal service.
''' A job sends its lists in blocks numbered from 0, which the service takes in that order.
''' </summary>
<DataContract>
Public Class LockList
    <Flags> Public Enum LockList_Flags As Int32
        None = 0
        ''' <summary>The list holds every lock of the sender: the receiver drops those it had from it before.</summary>
        IsFullList = &H1
        ''' <summary>The sender lacks locks of the receiver: the receiver's next list is to be full.</summary>
        ListTruncated = &H2
    End Enum

    <DataMember(Order:=1)> Public Property JobKey As Guid
    <DataMember(Order:=2)> Public Property ComServiceId As Guid
    <DataMember(Order:=3)> Public Property Flags As LockList_Flags
    <DataMember(Order:=4)> Public Property BlockNumber As Int64
    <DataMember(Order:=5)> Public Property ClientVersion As Int32
    <DataMember(Order:=6)> Public Property Locks As List(Of LockStatus) = New List(Of LockStatus)

    ''' <summary>
    ''' Moves locks from the start of Locks into a new list of Dest until their estimated size
    ''' reaches MaxSize; at least one lock moves while any is left.
    ''' </summary>
    Public Sub MoveLockStatus(ByVal Dest As LockList, ByVal MaxSize As Int32)
        Dim Size As Int32 = 64
        Dim Count As Int32 = 0
        Do While Count < Locks.Count
            Dim Lock As LockStatus = Locks(Count)
            Dim LockSize As Int32 = 96 + ((Len(Lock.FileName) + Len(Lock.Folder) + Len(Lock.LockOwner) + Len(Lock.ComputerName) + Len(Lock.LockingServiceSID) + 5) << 1)
            If Lock.BlockedUsers IsNot Nothing Then
                For Each User As String In Lock.BlockedUsers
                    LockSize += (Len(User) + 1) << 1
                Next
            End If
            If Count > 0 AndAlso Size + LockSize > MaxSize Then Exit Do
            Size += LockSize
            Count += 1
        Loop
        Dest.Locks = Locks.GetRange(0, Count)
        Locks.RemoveRange(0, Count)
    End Sub

    Public Overrides Function ToString() As String
        Dim Text As New System.Text.StringBuilder
        Text.AppendFormat("LockList JobKey={0}, ComServiceId={1}, Flags={2}, BlockNumber={3:n0}, ClientVersion={4}, Locks={5:n0}",
                          JobKey, ComServiceId, Flags, BlockNumber, ClientVersion, If(Locks Is Nothing, 0, Locks.Count))
        If Locks IsNot Nothing Then
            For Each Lock As LockStatus In Locks
                Text.Append(vbCrLf).Append(Lock.ToString)
            Next
        End If
        Return Text.ToString
    End Function
End Class
