Namespace Global.MELRADEXMsgManager4
    ''' <summary>Catalogue messages named in the code; MELRADEX_Msg gives their text.</summary>
    Public Enum MELRADEXMSG_E
        IDS_SCHED_NO_DEFAULT_PRIORITY
        IDS_SCHED_NUM_TASKS_CHECKED_FAILED
        IDS_SCHED_NEW_PRIORITY_NAME_PREFIX
    End Enum
End Namespace
