Namespace Global.MELRADEXMsgManager4
    ''' <summary>Numbers of the messages of the catalogue that the code names (MELRADEX_Msg).</summary>
    Public Enum MELRADEXMsg
        License_ExpirationQuickAccess = 7001
        LockedClientsWithoutProgram_Error = 7002
        TrialExpiredPurchaseFull_Error = 7003
        InstallFullLicense_Request = 7004
        TraceRequestFailed = 7005
    End Enum
End Namespace
