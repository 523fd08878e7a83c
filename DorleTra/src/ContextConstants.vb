''' <summary>The levels MELRADEX_RoutinePush takes besides a number.</summary>
Public Enum ContextConstants As Integer
    ''' <summary>No context of its own: the routine is traced as by default.</summary>
    MELRADEX_ContextNone = -2
End Enum
