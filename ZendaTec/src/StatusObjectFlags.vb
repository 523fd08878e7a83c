''' <summary>Bits of ObjectChange.Flags about the change itself.</summary>
<Flags()> Public Enum StatusObjectFlags As Int32
    ''' <summary>More changes of the same object follow.</summary>
    PartialUpdate = &H100
End Enum
