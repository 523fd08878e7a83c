''' <summary>What a connection test reports besides the connection itself.</summary>
<Flags>
Public Enum TestConnection_Options
    None = 0
End Enum
