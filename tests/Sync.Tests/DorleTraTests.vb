''' <summary>
''' Tests of MELRADEXLog's trace files, of MELRADEXException and the common object's error slots, of
''' message text, and of the routine stack. Each test that writes files uses a fresh folder from
''' NewFolder. TraceText joins every file found there, so the checks do not depend on the file name
''' or file count the log picks. Where a trace must be complete before it is read, the log is
''' stopped or its owner disposed first.
''' </summary>
Public Class DorleTraTests
    ''' <summary>
    ''' Joins the text of every file in Folder with line feeds, so a check can find a line wherever
    ''' the log put it.
    ''' </summary>
    Private Shared Function TraceText(Folder As String) As String
        Return String.Join(vbLf, IO.Directory.GetFiles(Folder).Select(Function(f) IO.File.ReadAllText(f)))
    End Function

    <Fact>
    Public Sub LogWritesItsLinesToTheTraceFile()
        Dim Folder = NewFolder()
        Using Log As New MELRADEXLog(NewCommon(), Folder, "Trace", ".log")
            Assert.True(Log.LogStart())
            Log.InsertMsg("first line")
            Log.InsertMsg("second line")
            ' The trace is stopped before the Using ends and before the folder is read, so both
            ' lines are on disk.
            Log.LogStop()
        End Using
        Dim Text = TraceText(Folder)
        Assert.Contains("first line", Text)
        Assert.True(Text.IndexOf("first line") < Text.IndexOf("second line"))
    End Sub

    <Fact>
    Public Sub WrapTraceHoldsLinesUntilDumped()
        Dim Folder = NewFolder()
        Using Log As New MELRADEXLog(NewCommon(), Folder, "Wrap", ".log")
            ' With these arguments the lines go to a wrap buffer rather than to disk. The test
            ' expects the oldest of the three lines below to be gone from the dump and the newest
            ' to be kept.
            Assert.True(Log.LogStart(True, True, True, 3))
            Log.InsertMsg("dropped")
            Log.InsertMsg("kept one")
            Log.InsertMsg("kept two")
            ' Nothing may be on disk until DumpWrapTrace writes the buffer out.
            Assert.Empty(IO.Directory.GetFiles(Folder))
            Log.DumpWrapTrace()
        End Using
        Dim Text = TraceText(Folder)
        Assert.Contains("kept two", Text)
        Assert.DoesNotContain("dropped", Text)
    End Sub

    <Fact>
    Public Sub ExceptionCarriesItsNumberAndLogsThroughTheCommonObject()
        Dim Folder = NewFolder()
        Dim Common = NewCommon()
        ' The common object's own log is pointed at Folder and started, so the exception built
        ' below logs its text into this folder.
        Common.cMELRADEXLog.LogFolder = Folder
        Common.cMELRADEXLog.LogStart()
        Dim Ex As New MELRADEXException(Common, MELRADEXCommon.EventSeverity.Critical, MELRADEXCommon.EventCategory.DiskIntensive, "disk gone", 1234, "")
        ' A wrapped exception gets the number of its own type, not of its base type; a negative number adds the text of its Windows error.
        Assert.Equal({1029, 1036, 1044, 1057}, New Exception() {New ArgumentNullException("x"), New DivideByZeroException, New ObjectDisposedException("x"), New NoNullAllowedException}.
                     Select(Function(e) New MELRADEXException(Common, e).ErrNumber))
        ' The -5 exception must carry the text that DecodeAPIError gives for 5: the number without
        ' its sign selects the Windows error.
        Assert.Contains(MELRADEXCommon.DecodeAPIError(5), New MELRADEXException(Common, "denied", -5).Message)
        ' The folder is read only after Common is disposed; the exception keeps its own number,
        ' severity and category afterwards.
        Common.Dispose()
        Assert.Equal(1234, Ex.ErrNumber)
        Assert.Equal(MELRADEXCommon.EventSeverity.Critical, Ex.EventSeverity)
        Assert.Equal(MELRADEXCommon.EventCategory.DiskIntensive, Ex.EventCategory)
        Assert.Contains("disk gone", TraceText(Folder))
    End Sub

    <Fact>
    Public Sub ErrAttachKeepsTheLastErrorUntilCleared()
        Dim Common = NewCommon()
        ' With 0 as the number, the number comes from the exception. An
        ' UnauthorizedAccessException gives -5, the negative form a Windows error takes in the
        ' exception test above.
        Common.MELRADEX_ErrAttach(0, "no access", True, False, -1, False, MELRADEXCommon.EventSeverity.None, MELRADEXCommon.EventCategory.None, New UnauthorizedAccessException())
        Assert.Equal(-5, Common.MELRADEXErr_Number)
        Assert.Contains("no access", Common.MELRADEXErr_Description)
        ' After ErrClear the number reads 0 again.
        Common.MELRADEX_ErrClear()
        Assert.Equal(0, Common.MELRADEXErr_Number)
    End Sub

    <Fact>
    Public Sub MessageGivesItsNumberAndArguments()
        ' MELRADEX_Msg gives "Message" and the number, then each argument after a space: 12, "a",
        ' 3 becomes "Message 12 a 3".
        Assert.Equal("Message 4107", MELRADEXMsgManager4.MELRADEX_Msg(4107))
        Assert.Equal("Message 12 a 3", MELRADEXMsgManager4.MELRADEX_Msg(12, "a", 3))
    End Sub

    <Fact>
    Public Sub RoutinePopReturnsToTheDepthOfItsPush()
        Dim Common = NewCommon()
        ' The value Push returns is the depth that a Pop with it restores. After three pushes,
        ' Pop(Outer) removes everything pushed after it in one call and leaves StackEntries equal
        ' to Outer.
        Dim Outer = Common.MELRADEX_RoutinePush("Outer", -2)
        Common.MELRADEX_RoutinePush("Inner", -2)
        Common.MELRADEX_RoutinePush("Innermost", -2)
        Common.MELRADEX_RoutinePop(Outer)
        Assert.Equal(Outer, Common.MELRADEX_StackEntries)
    End Sub
End Class
