Partial Public Class SyncCommon
    ''' <summary>Bits of RelationRules.Flags2: how a migration rule names the users, groups and shares it makes.</summary>
    <Flags>
    Public Enum RulesFlags2
        RuleQual_UseUserPrefix = &H1
        RuleQual_UseUserSuffix = &H2
        RuleQual_UseGroupPrefix = &H4
        RuleQual_UseGroupSuffix = &H8
        RuleQual_UseSharePrefix = &H10
        RuleQual_UseShareSuffix = &H20
    End Enum
End Class
