Option Explicit On

''' <summary>The product's shared enumerations.</summary>
Public NotInheritable Class MELRADEXEnums
    <Flags>
    Public Enum TokenPrivileges
        None = 0
    End Enum

    ''' <summary>Shows a 64-bit key whose high 16 bits hold a hub id as "hub:key".</summary>
    Public Shared Function DisplayKeyWithHubId(Key As Long) As String
        Return String.Format("{0}:{1:n0}", Key >> 48, Key And &HFFFFFFFFFFFFL)
    End Function
End Class
