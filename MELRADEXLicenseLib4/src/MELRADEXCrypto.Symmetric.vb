Partial Public Class MELRADEXCrypto
    Partial Public Class Symmetric
        Implements IDisposable

        Private ReadOnly m_Aes As Security.Cryptography.Aes = Security.Cryptography.Aes.Create()

        ''' <summary>A cipher for data blocks. KeyType names the algorithm the sender chose (AES is the one this build has); Key must be set before use.</summary>
        Public Sub New(KeyType As Integer, Managed As Boolean)
        End Sub

        ''' <summary>The symmetric key, as the agent's GetSymKey decrypts it.</summary>
        Public WriteOnly Property Key As Data
            Set(value As Data)
                m_Aes.Key = value.Bytes
            End Set
        End Property

        ''' <summary>AES of the block under a new IV, returned as IV and cipher text.</summary>
        Public Function Encrypt(Plain As Data) As Data
            m_Aes.GenerateIV()
            Dim Cipher = m_Aes.CreateEncryptor().TransformFinalBlock(Plain.Bytes, 0, Plain.Bytes.Length)
            Return New Data(m_Aes.IV.Concat(Cipher).ToArray())
        End Function

        Public Function Decrypt(Encrypted As Data) As Data
            Dim IV = Encrypted.Bytes.Take(16).ToArray()
            Return New Data(m_Aes.CreateDecryptor(m_Aes.Key, IV).TransformFinalBlock(Encrypted.Bytes, 16, Encrypted.Bytes.Length - 16))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Aes.Dispose()
        End Sub
    End Class
End Class
