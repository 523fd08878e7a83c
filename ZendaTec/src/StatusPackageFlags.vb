''' <summary>Bits of StatusPackage.Flags about where a package comes from.</summary>
<Flags()> Public Enum StatusPackageFlags As Int32
    FromMFTAgent = &H100
    IsSQLProtect = &H200
End Enum
