Option Explicit On

''' <summary>Writes the lines of a trace file, flushing each so a crash loses nothing.</summary>
Public Class LogWriter
    Implements IDisposable

    Private m_Writer As IO.StreamWriter

    Public Sub New(Path As String)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Path))
        m_Writer = New IO.StreamWriter(New IO.FileStream(Path, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.ReadWrite), Text.Encoding.UTF8)
        m_Writer.AutoFlush = True
    End Sub

    Public Sub WriteLine(Line As String)
        m_Writer.WriteLine(Line)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Writer IsNot Nothing Then m_Writer.Dispose()
        m_Writer = Nothing
    End Sub
End Class
