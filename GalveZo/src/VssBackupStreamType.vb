''' <summary>Bits of a block's stream type: the block is a sparse region of the file (STREAM_SPARSE_ATTRIBUTE).</summary>
<Flags>
Public Enum VssBackupStreamType
    STREAM_SPARSE_BLOCK = &H8
End Enum
