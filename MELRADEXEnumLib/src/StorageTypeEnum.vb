Partial Public NotInheritable Class MELRADEXEnums
    ''' <summary>Where a path's files are kept.</summary>
    Public Enum StorageTypeEnum As Integer
        StorageType_FileServer = 0
        StorageType_Pillar = 1
    End Enum
End Class
