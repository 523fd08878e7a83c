''' <summary>The level a routine is entered at on the routine stack (MELRADEXCommon.MELRADEX_RoutinePush).</summary>
Public Enum EnterExitOptions
    ''' <summary>Entered for the debug trace.</summary>
    DoDebug = -2
End Enum
