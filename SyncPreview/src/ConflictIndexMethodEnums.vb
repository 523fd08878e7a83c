''' <summary>The method of a relation's rule (RelationRules.Method) as the preview names it.</summary>
Public Enum ConflictIndexMethodEnums
    NotSelected = 0
    PartnerWin
    MultiMirror
    LastAccess
    Archive
    LargerSize
    MELRADEXSchedule
    SubFolderRelation
    CaptureChanges
    SourceOnly
    MultiMaster
    MostRecent
    Migrate
    MigrateToDestExcept
    ChangeTracking
    NewerFile
End Enum
