Partial Public Class SyncCommon
    ''' <summary>Bits of RelationRules.Flags: the qualifiers of a rule.</summary>
    <Flags>
    Public Enum RulesFlags
        ''' <summary>
        ''' Each member is one bit, so a rule's Flags holds any mix of them, combined with Or and
        ''' tested with And; the bits run from &amp;H1 up to &amp;H800000 with &amp;H100 left out.
        ''' </summary>
        RuleQual_Recursive = &H1
        RuleQual_ExtAttr = &H2
        RuleQual_IncludePermissions = &H4
        RuleQual_IncludeOwner = &H8
        RuleQual_IncludeAuditing = &H10
        RuleQual_ProcessSecDataStreams = &H20
        RuleQual_ArchIgnoreReadErr = &H40
        RuleQual_ArchGenerationLimit = &H80
        'Bit &H100 is RuleDefinition.RuleDefFlags.OnlyFilesWithDiffs.
        CopySecurityToArchive = &H200
        CopyFolderSecurityToArchive = &H400
        CopyFolderSecurityFromArchive = &H800
        CopySecurityFromArchive = &H1000
        CopySecurityFromUnix = &H2000
        AllowDeltaFileTransfer = &H4000
        AllowLocalCopy = &H8000
        HoldRuleApply = &H10000
        eExFoldSubDirs = &H20000
        eNewerSize = &H40000
        eLargerOnly = &H80000
        eExForceAttr = &H100000
        DeleteSource = &H200000
        ArchiveSource = &H400000
        CopyNTFSEncryption = &H800000
    End Enum

    'Further bits of RelationRules.Flags that the copy request of a file tests.
    Public Const RuleFlagIncludeNTFSAccessPermissions As Integer = RulesFlags.RuleQual_IncludePermissions
    ''' <summary>
    ''' These constants continue above the enum's top bit &amp;H800000, from &amp;H1000000 upward,
    ''' so they share one Flags value with the enum members without overlapping them.
    ''' </summary>
    Public Const RuleFlagAlwaysExclusive As Integer = &H1000000
    Public Const RuleFlagForceExclusiveOpen As Integer = &H2000000
    Public Const RuleFlagCloseDelAfterOpen As Integer = &H4000000
    Public Const RuleFlagLockFileDuringCopy As Integer = &H8000000
    Public Const RuleFlagKeepAccessDate As Integer = &H10000000
    Public Const RuleFlagKeepModifyDate As Integer = &H20000000
    Public Const RuleFlagKeepCreateDate As Integer = &H40000000
    ''' <summary>
    ''' As an Integer literal &amp;H80000000 is the sign bit, value -2147483648; the next bit,
    ''' &amp;H100000000, no longer fits an Integer, so it is a Long and a Flags value carrying it
    ''' needs 64 bits.
    ''' </summary>
    Public Const RuleFlagsDisableDelta As Integer = &H80000000
    Public Const RuleFlagsForceDeltaProcessing As Long = &H100000000L
End Class
