''' <summary>Catalogue numbers of the connection messages.</summary>
Public Enum MsgNbr
    ''' <summary>
    ''' Each name repeats its own number, so a changed value needs its name changed too.
    ''' </summary>
    msg5777_ConnectionDropped = 5777
    msg5778_WaitAndRetryLater = 5778
    msg5779_WaitLaterAgain = 5779
    msg5780_WaitAndTryAgain = 5780
    msg5782_NotConnectedToLocalAgent = 5782
    msg5793_SendAborted = 5793
    msg5794_SendFailedNoConnectedService = 5794
End Enum
