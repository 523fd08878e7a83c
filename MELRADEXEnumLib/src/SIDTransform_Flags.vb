Partial Public NotInheritable Class MELRADEXEnums
    ''' <summary>How security identifiers are carried from a source computer or domain to the
    ''' destination when security and accounts are copied or migrated.</summary>
    <Flags>
    Public Enum SIDTransform_Flags
        SIDTransFlag_TransLocalUsers = &H1
        SIDTransFlag_TransLocalGroups = &H2
        SIDTransFlag_KeepBUILTINGroups = &H8
        OverrideSourceServerName = &H200
        OverrideDNSDomainNotInSourceForest = &H400
        OverrideDNSDomainNotInDestForest = &H800
        UseNewOwnerForSystem = &H1000
        IgnoreSecurityError = &H2000
        SourceInheritOnly = &H4000
        SourceInheritDeny = &H8000
        SourceDefaultEnabled = &H10000
    End Enum
End Class
