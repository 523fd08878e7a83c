' Stand-in for the file I/O service's interface to Windows' Volume Shadow Copy Service, which exists only on
' Windows: no snapshot can be taken here, so DoVssSnapshot answers False and the callers open the file itself.

Namespace MELRADEXVss

''' <summary>Takes and tracks the volume snapshots open files are read from.</summary>
Public Class MELRADEXVss
    Implements IDisposable

    ''' <summary>Takes (or reuses) a snapshot of the volume or share; False when none could be had.</summary>
    Public Function DoVssSnapshot(DriveOrShare As String, ForceNewSnapshot As Boolean, ByRef SnapshotPath As String, ByRef SnapshotDateTaken As Date) As Boolean
        Return False
    End Function

    ''' <summary>Notes that a snapshot is still being read, so it is kept.</summary>
    Public Sub SnapshotInUse(SnapshotPath As String)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

End Namespace
