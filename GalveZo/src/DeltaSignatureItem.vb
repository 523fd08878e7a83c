Imports System.IO.MemoryMappedFiles
Imports System.Runtime.InteropServices

''' <summary>
''' The RDC signatures of one recursion level of a file, kept in a memory-mapped block the size the level is
''' expected to take: the seed's as they are generated, or the source's as they arrive. Read back from
''' FilePosition by the comparator, or through a view of part of it.
''' </summary>
Friend Class DeltaSignatureItem
    Implements IDisposable

    Private ReadOnly m_Map As MemoryMappedFile
    Private ReadOnly m_Stream As MemoryMappedViewStream
    Private m_FileSize As Long

    Public ReadOnly Property Level As Integer
    ''' <summary>True once the last signature of the level has been written.</summary>
    Public ReadOnly Property EOF As Boolean

    ''' <param name="ExpectedSize">How many bytes the level is expected to take: the size of the block.</param>
    Public Sub New(Level As Integer, ExpectedSize As Long, ParentTask As FileTask)
        Me.Level = Level
        m_Map = MemoryMappedFile.CreateNew(Nothing, Math.Max(ExpectedSize, 4096))
        m_Stream = m_Map.CreateViewStream()
    End Sub

    ''' <summary>The bytes the level holds.</summary>
    Public ReadOnly Property FileSize As Long
        Get
            Return m_FileSize
        End Get
    End Property

    Public Property FilePosition As Long
        Get
            Return m_Stream.Position
        End Get
        Set(value As Long)
            m_Stream.Position = value
        End Set
    End Property

    Public Sub Write(Buffer As Byte(), Offset As Integer, Count As Integer, ByRef BytesWritten As Integer)
        m_Stream.Write(Buffer, Offset, Count)
        m_FileSize = Math.Max(m_FileSize, m_Stream.Position)
        BytesWritten = Count
    End Sub

    ''' <summary>Writes Count bytes from unmanaged memory, as the RDC generator hands them out.</summary>
    Public Sub Write(Data As IntPtr, Count As Integer, ByRef BytesWritten As Integer)
        Dim Bytes(Count - 1) As Byte
        Marshal.Copy(Data, Bytes, 0, Count)
        Write(Bytes, 0, Count, BytesWritten)
    End Sub

    Public Function Read(Buffer As Byte(), Offset As Integer, Count As Integer) As Integer
        Return m_Stream.Read(Buffer, Offset, CInt(Math.Max(0, Math.Min(Count, m_FileSize - m_Stream.Position))))
    End Function

    Public Sub MarkEOF()
        _EOF = True
    End Sub

    ''' <summary>A view of Count bytes from Offset (to the end of the level when Count is 0).</summary>
    Public Function GetReadView(Offset As Long, Count As Long) As MemoryMappedViewStream
        Return m_Map.CreateViewStream(Offset, If(Count = 0, m_FileSize - Offset, Count), MemoryMappedFileAccess.Read)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Stream.Dispose()
        m_Map.Dispose()
    End Sub
End Class
