Option Explicit On

''' <summary>The product's shared enumerations.</summary>
Public NotInheritable Class MELRADEXEnums
    <Flags>
    Public Enum TokenPrivileges
        None = 0
    End Enum
End Class
