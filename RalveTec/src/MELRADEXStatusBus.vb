''' <summary>
''' The status service's link to a subscriber in the same process: a subscription made without a
''' WCF call is answered through CallbackStatus.
''' </summary>
Public NotInheritable Class MELRADEXStatusBus
    Public Shared Property CallbackStatus As ZendaTec.IMELRADEXStatusCallback
End Class
