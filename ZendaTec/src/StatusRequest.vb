''' <summary>The levels of detail a subscriber of the status service asks for.</summary>
Public Class StatusRequest
    <Flags()> Public Enum DetailsLevel As Int32
        ''' <summary>The subscriber needs the detailed status of the jobs.</summary>
        MsgDetailsRequired = SubscribeRequest.StatusDetailFlags.Diagnostics
    End Enum
End Class
