''' <summary>The message numbers, event severities and categories and trace levels the copy block task names.</summary>
Public Class MELRADEX_Enums
    Public Enum MELRADEXMsg_Enum
        Msg5787_WriteBlkTimeOut = 5787
    End Enum

    ''' <summary>Event severities under the copy block task's names.</summary>
    Public NotInheritable Class MELRADEX_EventSeverity
        Public Const Warn As DorleTra.MELRADEXCommon.EventSeverity = DorleTra.MELRADEXCommon.EventSeverity.Warning
        Public Const Err As DorleTra.MELRADEXCommon.EventSeverity = DorleTra.MELRADEXCommon.EventSeverity.Error
    End Class

    ''' <summary>Event categories under the copy block task's names.</summary>
    Public NotInheritable Class MELRADEX_EventCategory
        Public Const Copy_File As DorleTra.MELRADEXCommon.EventCategory = DorleTra.MELRADEXCommon.EventCategory.RequestCopy
        Public Const Dest_File_Exists As DorleTra.MELRADEXCommon.EventCategory = DorleTra.MELRADEXCommon.EventCategory.DestErr
        Public Const File_IO_Error As DorleTra.MELRADEXCommon.EventCategory = DorleTra.MELRADEXCommon.EventCategory.FileIOError
        Public Const File_IO_Error_No_Retry As DorleTra.MELRADEXCommon.EventCategory = DorleTra.MELRADEXCommon.EventCategory.IOError
        Public Const File_Not_Writable As DorleTra.MELRADEXCommon.EventCategory = DorleTra.MELRADEXCommon.EventCategory.WriteFails
    End Class

    Public Enum MELRADEX_TraceFlags
        EnterExit = 1
    End Enum
End Class
