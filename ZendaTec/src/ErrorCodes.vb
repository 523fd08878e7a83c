''' <summary>Numbers of the catalogue's messages on a folder whose file history could not be read.</summary>
Public Enum ErrorCodes
    eInvFileProcFailed = 7010
    eInvFileProcFailed1 = 7011
End Enum
