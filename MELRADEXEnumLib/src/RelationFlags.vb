Partial Public NotInheritable Class MFTEnums
    ''' <summary>Bits of JobsRelations.Flags and RelationRoots.Flags.</summary>
    <Flags>
    Public Enum RelationFlags
        FirstTimeUse = &H1
        FirstUse = FirstTimeUse
        UntrimmedFile = &H2
        ComputeRsyncDeltas = &H4
        NoBackupUntilChange = &H8
        HasProfiles = &H10
        SQLDBProtectionJob = &H20
        ForceForRescan = &H40
        LPJobPending = &H80
    End Enum
End Class
