Partial Public Class SyncCommon
    ''' <summary>Values of RelationRulePaths.Action besides the plain ones (4 a root the rule includes,
    ''' 5 a replica of the source): the SQL Server protection steps.</summary>
    Public Enum RuleActionTypes
        SQLUpdate = 6
        SQLBackupConfig = 7
        SQLUpdateNoRestart = 8
    End Enum
End Class
