''' <summary>The client's options among the flags of this computer's service configuration (ServiceConfig.Flags).</summary>
<Flags()> Public Enum ClientServiceFlags
    None = 0
    ''' <summary>The endpoint program runs as an administrator: it starts an elevated copy of itself.</summary>
    RunAsAdmin = &H40
End Enum
