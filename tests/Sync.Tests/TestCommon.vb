' NewCommon sets the program-wide common object cMELRADEX, so test classes take turns.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A common object for tests, with a trace folder of its own.</summary>
Module TestCommon
    Function NewCommon() As MELRADEXCommon
        Dim Common As New MELRADEXCommon("SyncTest", MELRADEXCommon.ProductIds.Undefined, "1.0.0", "1.0.0.0", False, MELRADEXCommon.MELRADEXProgramIds.SyncCmd)
        MELRADEXMsgManager4.cMELRADEX = Common
        Return Common
    End Function

    Function NewFolder() As String
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "synctest-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(Folder)
        Return Folder & IO.Path.DirectorySeparatorChar
    End Function
End Module
