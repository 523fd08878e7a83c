Namespace Global.MELRADEXMsgManager4
    Partial Public Module MELRADEXMsgManager4
        ''' <summary>Trace levels of a routine entered with MELRADEX_RoutinePush.</summary>
        Public Enum MELRADEXRoutinePriorities
            MinPriority = -2
            Assert = -2
            Internal = -2
            ProfileLevel12 = MinPriority
            EnteringExitingSubroutine = MinPriority
            GroupId_cMELRADEX = MinPriority
        End Enum

        ''' <summary>What the trace records of a routine entered with MELRADEX_RoutinePush.</summary>
        Public Enum MsgTypes
            Routine_Entry_Only = -2
        End Enum
    End Module
End Namespace
