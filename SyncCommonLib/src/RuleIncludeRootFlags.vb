Partial Public Class SyncCommon
    ''' <summary>Bits of RelationRulePaths.Flags: how a rule takes in a root.</summary>
    <Flags>
    Public Enum RuleIncludeRootFlags
        IncludeAsDestination = &H1
        ReplicaOfSource = &H2
    End Enum
End Class
