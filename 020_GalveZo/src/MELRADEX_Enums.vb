''' <summary>The message numbers, event severities and categories and trace levels the copy block task names.</summary>
Public Class MELRADEX_Enums
    Public Enum MELRADEXMsg_Enum
        Msg5787_WriteBlkTimeOut = 5787
    End Enum

    Public Enum MELRADEX_EventSeverity
        Warn = DorleTra.MELRADEXCommon.EventSeverity.Warning
        Err = DorleTra.MELRADEXCommon.EventSeverity.Error
    End Enum

    Public Enum MELRADEX_EventCategory
        Copy_File = DorleTra.MELRADEXCommon.EventCategory.RequestCopy
        Dest_File_Exists = DorleTra.MELRADEXCommon.EventCategory.DestErr
        File_IO_Error = DorleTra.MELRADEXCommon.EventCategory.FileIOError
        File_IO_Error_No_Retry = DorleTra.MELRADEXCommon.EventCategory.IOError
        File_Not_Writable = DorleTra.MELRADEXCommon.EventCategory.WriteFails
    End Enum

    Public Enum MELRADEX_TraceFlags
        EnterExit = 1
    End Enum
End Class
