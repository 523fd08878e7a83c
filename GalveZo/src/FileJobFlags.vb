''' <summary>
''' Job flags a file task reads from its request. No part sets them: they have no bit of their
''' own while the request's 64 flags are all named.
''' </summary>
Public Enum FileJobFlags As Long
    NoDataBlockEncrypt = &H0
End Enum
