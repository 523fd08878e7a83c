''' <summary>Options of IMELRADEXStatus.GetConfiguration.</summary>
<Flags()> Public Enum GetConfigurationOptions As Int32
    ''' <summary>The whole agent configuration.</summary>
    Everything = 0
    ''' <summary>The primary service configurations of the computers, with their local listen ports.</summary>
    LocalConnection = &H1
End Enum
