Option Explicit On

''' <summary>The product's shared enumerations.</summary>
Public NotInheritable Class MELRADEXEnums
End Class
