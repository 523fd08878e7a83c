Imports System.Runtime.InteropServices

''' <summary>
''' The RDC signatures of one recursion level of a file, kept in memory: the seed's as they are generated, or
''' the source's as they arrive. Read back from FilePosition by the comparator.
''' </summary>
Friend Class DeltaSignatureItem
    Implements IDisposable

    Private ReadOnly m_Data As IO.MemoryStream

    Public ReadOnly Property Level As Integer

    ''' <param name="ExpectedSize">How many bytes the level is expected to take, to size the store.</param>
    Public Sub New(Level As Integer, ExpectedSize As Long, ParentTask As FileTask)
        Me.Level = Level
        m_Data = New IO.MemoryStream(CInt(Math.Min(Math.Max(ExpectedSize, 0), 16 * 1024 * 1024)))
    End Sub

    ''' <summary>The bytes the level holds.</summary>
    Public ReadOnly Property FileSize As Long
        Get
            Return m_Data.Length
        End Get
    End Property

    Public Property FilePosition As Long
        Get
            Return m_Data.Position
        End Get
        Set(value As Long)
            m_Data.Position = value
        End Set
    End Property

    Public Sub Write(Buffer As Byte(), Offset As Integer, Count As Integer, ByRef BytesWritten As Integer)
        m_Data.Write(Buffer, Offset, Count)
        BytesWritten = Count
    End Sub

    ''' <summary>Writes Count bytes from unmanaged memory, as the RDC generator hands them out.</summary>
    Public Sub Write(Data As IntPtr, Count As Integer, ByRef BytesWritten As Integer)
        Dim Bytes(Count - 1) As Byte
        Marshal.Copy(Data, Bytes, 0, Count)
        Write(Bytes, 0, Count, BytesWritten)
    End Sub

    Public Function Read(Buffer As Byte(), Offset As Integer, Count As Integer) As Integer
        Return m_Data.Read(Buffer, Offset, Count)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Data.Dispose()
    End Sub
End Class
