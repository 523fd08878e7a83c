Partial Public NotInheritable Class MELRADEXEnums
    ''' <summary>What CreateFile does with a file that exists, or does not.</summary>
    Public Enum CreationFlags As Integer
        OPEN_EXISTING = 3
    End Enum
End Class
