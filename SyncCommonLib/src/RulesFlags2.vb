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
        ShareRuleFlag_RetainMigratedFiles = &H40
        ShareRuleFlag_UpdateExisting = &H80
        ShareRuleFlag_ForceChangePwdAtNextLogin = &H100
        'Bits &H40 to &H200 are RuleItem.Flags2Enum's and RuleItem.RuleFlagsEnum's.
        MigrateSharesRuleFlag = &H400
        EncryptDestFlag = &H800
        DecryptDestFlag = &H1000
        EncryptDestFlagUseVolSetting = &H2000
        MigrateSharesDeleteRuleFlag = &H4000
        eIgnoreHiddenSystemOnFolders = &H8000
        eExcludeAttr = &H10000
        eIgnoreCompressedAttr = &H20000
    End Enum

    'Further bits of RelationRules.Flags2 that the copy request of a file tests.
    Public Const RuleFlags2BackupRead As Integer = &H40000
    Public Const SecurityIncludeACL As Integer = &H80000
    Public Const SecurityExcludeDACL As Integer = &H100000
    Public Const SecurityIncludeAtts As Integer = &H200000
End Class
