Partial Public Class MELRADEXCrypto
    ''' <summary>RSA decryption (OAEP) with a private key in the XML form of an agent's certificate key.</summary>
    Public Class Asymmetric
        Implements IDisposable

        Private ReadOnly m_Rsa As New Security.Cryptography.RSACryptoServiceProvider()

        Public Function Decrypt(Encrypted As Data, PrivateKeyXml As String) As Data
            m_Rsa.FromXmlString(PrivateKeyXml)
            Return New Data(m_Rsa.Decrypt(Encrypted.Bytes, True))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Rsa.Dispose()
        End Sub
    End Class
End Class
