''' <summary>Numbers of the catalogue's messages on a folder whose file history could not be read.</summary>
Public Enum ErrorCodes
    eInvFileProcFailed4 = 7012
    eMsgHasBeenAutoCorrected4 = 7013
End Enum
