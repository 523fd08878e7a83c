' Stand-in for Rebex's log writer, which can't be had here: the clients of this stand-in write each
' command and response they log to the file named, a line each with its time.

Public Enum LogLevel
    Debug
End Enum

Public Class FileLogWriter
    Private ReadOnly m_FileName As String
    Private ReadOnly m_Level As LogLevel

    Public Sub New(ByVal FileName As String, ByVal Level As LogLevel)
        m_FileName = FileName
        m_Level = Level
    End Sub

    Public Sub Write(ByVal Message As String)
        SyncLock Me
            IO.File.AppendAllText(m_FileName, Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & Message & Environment.NewLine)
        End SyncLock
    End Sub
End Class
