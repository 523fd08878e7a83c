''' <summary>
''' Connection flags a forwarded request is checked for. No part sets them: they have no bit of
''' their own while the request's 64 flags are all named.
''' </summary>
Public Enum OpenConnection_Flags As Long
    SourceServiceRequest = &H0
End Enum
