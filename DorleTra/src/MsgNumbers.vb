Namespace Global.MELRADEXMsgManager4
    Partial Public Module MELRADEXMsgManager4
        ''' <summary>Numbers of the messages of the catalogue that the sync engine names.</summary>
        Public Enum MsgNumbers
            ''' <summary>As a negative trace level: a routine whose assertions are traced.</summary>
            AssertPresent = 2
            Msg419_GenericJobError = 419
            Msg3550_CannotFindPathSpecified = 3550
            Msg3551_PathSpecifiedNotFound = 3551
            Msg4503_JobCancelingDueToInsufficientPaths = 4503
            Msg6704_FolderScanChangeRestoredPaths = 6704
            SecurityError = 7001
            NoSecurityChangeOnSkip = 7002
            NoSecurityChangeOnException = 7003
            ExceptionOpeningFolder = 7004
            MELRADEX_Msg_Unable_To_Process = 7005
            MELRADEX_Msg_Unable_To_Create = 7006
            MELRADEX_Msg_Path = 7007
            MELRADEX_Msg_Win2K_Required_For_Encryption = 7008
        End Enum
    End Module
End Namespace
