Partial Public Class SyncCommon
    ''' <summary>Reasons of a monitored change (FileTaskRequest.MonReason) beside the change journal's reason bits.</summary>
    <Flags>
    Public Enum MonitorReasons
        ''' <summary>A folder created on one root only.</summary>
        SingleLocFolderCreate = &H40000000
    End Enum
End Class
