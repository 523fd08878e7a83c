Option Explicit On

''' <summary>Finds a certificate in a store of this machine, or makes a self-signed one and keeps it there.</summary>
Public NotInheritable Class CertificateCreator
    Public Enum CertStoreLocations
        CurrentUser = StoreLocation.CurrentUser
        LocalMachine = StoreLocation.LocalMachine
    End Enum

    ''' <summary>The first certificate of the personal store at Location that FindValue finds, or Nothing.</summary>
    Public Shared Function FindCert(Location As StoreLocation, FindValue As String, FindType As X509FindType) As X509Certificate2
        Dim Store As New X509Store(StoreName.My, Location)
        Try
            Store.Open(OpenFlags.ReadOnly)
            Dim Found As X509Certificate2Collection = Store.Certificates.Find(FindType, FindValue, False)
            Return If(Found.Count = 0, Nothing, Found(0))
        Finally
            Store.Close()
        End Try
    End Function

    ''' <summary>Makes a self-signed certificate of Subject with an exportable RSA key, valid from
    ''' NotBefore to NotAfter, and adds it to the personal store at Location.</summary>
    Public Shared Function CreateSelfSignCertificate(Subject As X500DistinguishedName, NotBefore As Date, NotAfter As Date,
                                                     Location As CertStoreLocations, FriendlyName As String) As X509Certificate2
        Dim Cert As X509Certificate2
        Using Key As RSA = RSA.Create(2048)
            Dim Request As New CertificateRequest(Subject, Key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            Request.CertificateExtensions.Add(New X509EnhancedKeyUsageExtension(New OidCollection From {New Oid("1.3.6.1.5.5.7.3.1")}, False))
            Using Made As X509Certificate2 = Request.CreateSelfSigned(NotBefore, NotAfter)
                Dim KeySet As X509KeyStorageFlags = X509KeyStorageFlags.PersistKeySet Or X509KeyStorageFlags.Exportable Or
                    If(Location = CertStoreLocations.LocalMachine, X509KeyStorageFlags.MachineKeySet, X509KeyStorageFlags.UserKeySet)
                Cert = New X509Certificate2(Made.Export(X509ContentType.Pfx), CStr(Nothing), KeySet)
            End Using
        End Using
        Cert.FriendlyName = FriendlyName
        Dim Store As New X509Store(StoreName.My, CType(Location, StoreLocation))
        Try
            Store.Open(OpenFlags.ReadWrite)
            Store.Add(Cert)
        Finally
            Store.Close()
        End Try
        Return Cert
    End Function
End Class
