Partial Public Class MELRADEXLicense
    ''' <summary>Bits of MELRADEX_ActiveMachine.Flags.</summary>
    <Flags()> Public Enum Activations_Flags As Int32
        None = 0
        ''' <summary>The activation comes from a temporary licence.</summary>
        TempLicenseApplied = &H1
    End Enum
End Class
