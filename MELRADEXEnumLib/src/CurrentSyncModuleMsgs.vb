''' <summary>Message tokens of the scheduler (MELRADEX_MsgToken).</summary>
Public Enum CurrentSyncModuleMsgs As Long
    Schedule_InitializationComplete = 1
End Enum
