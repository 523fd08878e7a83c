Imports System.Runtime.Serialization

''' <summary>
''' One entry of a folder listing: a file or folder as a find in the folder reports it. Times are FILETIMEs (UTC).
''' </summary>
<DataContract>
Public Class MELRADEXFindDataMember
    <DataMember(Order:=1)> Public Property FileName As String
    <DataMember(Order:=2)> Public Property dwFileAttributes As MELRADEXEnumLib.WinAPIs.FileAttributes
    <DataMember(Order:=3)> Public Property ftCreationTime As Long
    <DataMember(Order:=4)> Public Property ftLastAccessTime As Long
    <DataMember(Order:=5)> Public Property ftLastWriteTime As Long
    <DataMember(Order:=6)> Public Property FileSize As Long
    ''' <summary>The entry's security descriptor (binary form), when the listing asked for it.</summary>
    <DataMember(Order:=7)> Public Property Security As Byte()
    ''' <summary>The Windows error of reading the descriptor; 0 when it was read.</summary>
    <DataMember(Order:=8)> Public Property SecurityError As Integer

    ''' <summary>The creation time (UTC), as the recovery checks compare it.</summary>
    Public ReadOnly Property Created As Date
        Get
            Return Date.FromFileTimeUtc(ftCreationTime)
        End Get
    End Property

    ''' <summary>The bytes the entry takes on the wire, to size the blocks of a listing.</summary>
    Public ReadOnly Property ClassSize As Integer
        Get
            Return 64 + 2 * Len(FileName)
        End Get
    End Property
End Class
