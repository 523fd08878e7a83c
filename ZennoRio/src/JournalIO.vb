Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' The reading of one volume's change journal for one job: where the job stands in the journal,
''' the overlapped read in progress with its buffers and wait handle, and the job's roots on the
''' volume.
''' </summary>
Friend Class JournalIO
    Implements IDisposable

    ''' <summary>Bytes of journal records one read returns at most.</summary>
    Friend Const BufferSize As Int32 = 65536

    Friend ReadOnly Property Job As Job
    Friend ReadOnly Property Volume As Volume
    Friend Property JournalId As Int64
    ''' <summary>The USN the next read starts at; 0 until the job asks to read.</summary>
    Friend Property NextUSN As Int64
    Friend Property JrnlStopUSN As Int64
    Friend Property JournalEndWasPassed As Boolean
    Friend Property LastUSNReported As Int64
    Friend Property LastEventTimestamp As Int64
    ''' <summary>The journal can no longer be read: the job stops the roots of this volume.</summary>
    Friend Property AbortPath As Boolean
    ''' <summary>A read is in progress; OverlapWaitHandle is set when it completes.</summary>
    Friend Property IOBusy As Boolean
    ''' <summary>The read in progress returns as soon as any record is there, not a full buffer.</summary>
    Friend Property MinBlockRead As Boolean
    Friend ReadOnly Property Roots As New List(Of RootPath)
    Friend ReadOnly Property OverlapWaitHandle As New ManualResetEvent(False)

    ''' <summary>Unmanaged memory of the read: its records, its READ_USN_JOURNAL_DATA and its OVERLAPPED.</summary>
    Friend ReadOnly Buffer As IntPtr = Marshal.AllocHGlobal(BufferSize)
    Friend ReadOnly ReadData As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(MELRADEXEnumLib.WinAPIs.READ_USN_JOURNAL_DATA)))
    Friend ReadOnly Overlapped As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(NativeOverlapped)))

    Friend Sub New(ByVal Job As Job, ByVal Volume As Volume, ByVal JournalId As Int64, ByVal MinBlockRead As Boolean)
        Me.Job = Job
        Me.Volume = Volume
        Me.JournalId = JournalId
        Me.MinBlockRead = MinBlockRead
        Marshal.StructureToPtr(New NativeOverlapped With {.EventHandle = OverlapWaitHandle.SafeWaitHandle.DangerousGetHandle}, Overlapped, False)
    End Sub

    Private disposedValue As Boolean

    Friend Sub Dispose() Implements IDisposable.Dispose
        If disposedValue Then Exit Sub
        disposedValue = True
        ' A read still in progress writes into the buffers: it is cancelled and ended first.
        If IOBusy Then Volume.CancelRead(Me)
        Marshal.FreeHGlobal(Buffer)
        Marshal.FreeHGlobal(ReadData)
        Marshal.FreeHGlobal(Overlapped)
        OverlapWaitHandle.Dispose()
    End Sub
End Class
