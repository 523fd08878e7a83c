''' <summary>Catalogue numbers of the compare messages.</summary>
Public Enum MELRADEX_MsgEnum
    ''' <summary>
    ''' Numbers run without gaps from 6501 to 6519 in the order the names are listed; any new
    ''' message needs a number not already used here.
    ''' </summary>
    CompareNotDone = 6501
    CopyStatus = 6502
    DestFileSmallerThanSource = 6503
    Dest_Offset = 6504
    FailedToReadSourceFileForCompare = 6505
    Offset = 6506
    SourceFileNotCopied = 6507
    SourceFileNotFound = 6508
    SourceFilePath = 6509
    SourceFileSmallerThanDest = 6510
    SourceLength = 6511
    Source_Offset = 6512
    VNXDestLength = 6513
    VNXExpectedDestEOF = 6514
    VNXExpectedSourceEOF = 6515
    VNXSourceDestDataDiffer = 6516
    VNXSourceDestLengthsDiffer = 6517
    VNXSourceDestOffsetsDiffer = 6518
    VNXSparseAreaSkipped = 6519
End Enum
