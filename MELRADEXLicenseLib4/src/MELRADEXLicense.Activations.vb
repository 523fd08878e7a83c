Partial Public Class MELRADEXLicense
    Partial Public Class MELRADEX_LicenseSummary
        ''' <summary>The computers holding one of the product's seats, by their key; Nothing until one does.</summary>
        Public ActiveMachines As Dictionary(Of String, MELRADEX_ActiveMachine)
    End Class
End Class
