Partial Public Class SyncCommon
    ''' <summary>Bits of RelationRules.Flags: the qualifiers of a rule.</summary>
    <Flags>
    Public Enum RulesFlags
        RuleQual_Recursive = &H1
        RuleQual_ExtAttr = &H2
        RuleQual_IncludePermissions = &H4
        RuleQual_IncludeOwner = &H8
        RuleQual_IncludeAuditing = &H10
        RuleQual_ProcessSecDataStreams = &H20
        RuleQual_ArchIgnoreReadErr = &H40
        RuleQual_ArchGenerationLimit = &H80
    End Enum
End Class
