''' <summary>
''' A root of a job that the journal service monitors: its request (path, rules, flags), the volume
''' it lies on and the JournalIO that reads that volume's journal for the job.
''' </summary>
Friend Class RootPath
    Implements IDisposable

    Friend ReadOnly Property Request As ZendaTec.RequestMonitor
    Friend ReadOnly Property Job As Job
    Friend Property JobId As Guid
    Friend Property RootVolume As Volume
    Friend JobVolJournalIO As JournalIO

    Friend Sub New(ByVal Request As ZendaTec.RequestMonitor, ByVal Job As Job)
        Me.Request = Request
        Me.Job = Job
        Me.JobId = Request.JobId
    End Sub

    ''' <summary>The root without its drive, upper case, such as \DATA\ for C:\Data\.</summary>
    Friend ReadOnly Property RootPathUpper As String
        Get
            Return Request.RootPath.Substring(2).ToUpperInvariant
        End Get
    End Property

    ''' <summary>The root without its closing backslash, such as C:\Data for C:\Data\ (C: for C:\).</summary>
    Friend ReadOnly Property FullRootPath As String
        Get
            Return MELRADEXMsgManager4.cMELRADEX.MELRADEX_NoBackslashAtEnd(Request.RootPath)
        End Get
    End Property

    Friend Sub Dispose() Implements IDisposable.Dispose
        RootVolume = Nothing
        JobVolJournalIO = Nothing
    End Sub
End Class
