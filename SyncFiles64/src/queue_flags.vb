''' <summary>Bits of Queue.Flags.</summary>
<Flags>
Friend Enum queue_flags
    ''' <summary>The queued copy is of part of a file.</summary>
    is_partial_copy = &H1
End Enum
