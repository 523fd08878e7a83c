''' <summary>The actions of one rule method: its direction and what it does when only the source,
''' only the destination or both have the file, when both differ, and when a copy was deleted.</summary>
Friend Class RuleDefinition
    Enum SyncDirections
        eSrcToDest
        eMulti
        eDestOnly
    End Enum
    Enum DoToTypes
        eNone
        eSrc
        eDest
    End Enum
    Enum DoIfTypes
        ifNone
        ifAnyDeleted
        ifSrcOlder
        ifSrcNewer
        ifSizeDiff
        ifSrcSame
        ifStamp
        ifMismatch
        ifMultiChange
    End Enum
    ''' <summary>Bits of RelationRules.Flags that change how a rule method applies.</summary>
    <Flags>
    Enum RuleDefFlags
        OnlyFilesWithDiffs = &H100
    End Enum
    ''' <summary>The cases where source and destination both have the file.</summary>
    Structure BothExistActions
        Dim SrcOlder As RuleActions
        Dim SrcNewer As RuleActions
        Dim SizeDiff As RuleActions
        Dim SrcSame As RuleActions
        Dim AttrDiff As RuleActions
        Dim CaseDiff As RuleActions
        Dim DatesDiff As RuleActions
    End Structure

    Friend Direction As SyncDirections
    Friend DoIfDstExists As Boolean
    Friend DoIfBothExist As Boolean
    Friend DoIfNoDst As Boolean
    Friend DoIfNoSrc As Boolean
    Friend DstExists As RuleActions
    Friend AnyDeleted As RuleActions
    Friend NoDst As RuleActions
    Friend NoSrc As RuleActions
    Friend BothExist As BothExistActions
End Class
