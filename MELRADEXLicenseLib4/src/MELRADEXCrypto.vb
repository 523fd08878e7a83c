''' <summary>The product's cryptography helpers.</summary>
Partial Public Class MELRADEXCrypto
    ''' <summary>Reversible encryption of stored credentials (registers, passwords, server names): the value is kept as "*6" and Base64 of IV and AES cipher text.</summary>
    Public Class Symmetric
        ''' <summary>Key numbers callers name: 1 for a login, 2 for a password, 3 for a server name.</summary>
        Public Enum MidKey As Integer
            Custom = 2
        End Enum

        Private Const Marker As String = "*6"

        Private Shared Function KeyFor(KeyId As Integer) As Security.Cryptography.Aes
            Dim A = Security.Cryptography.Aes.Create()
            Using H = Security.Cryptography.SHA256.Create()
                A.Key = H.ComputeHash(Text.Encoding.UTF8.GetBytes("MELRADEXLicenseLib4.Symmetric." & KeyId))
            End Using
            Return A
        End Function

        ''' <summary>Encodes Value under key KeyId. A value starting with "*" is already encoded and comes back as given.</summary>
        Public Shared Function TranslateTo(Value As String, Optional KeyId As Integer = 1) As String
            If Left(Value, 1) = "*" Then Return Value
            Using A = KeyFor(KeyId)
                A.GenerateIV()
                Dim Plain = Text.Encoding.UTF8.GetBytes(If(Value, ""))
                Dim Cipher = A.CreateEncryptor().TransformFinalBlock(Plain, 0, Plain.Length)
                Return Marker & Convert.ToBase64String(A.IV.Concat(Cipher).ToArray())
            End Using
        End Function

        ''' <summary>Decodes a value TranslateTo made under key KeyId. Any other value comes back as given.</summary>
        Public Shared Function TranslateFrom(Value As String, Optional KeyId As Integer = 1) As String
            If Left(Value, 2) <> Marker Then Return Value
            Dim Data = Convert.FromBase64String(Value.Substring(2))
            Using A = KeyFor(KeyId)
                A.IV = Data.Take(16).ToArray()
                Return Text.Encoding.UTF8.GetString(A.CreateDecryptor().TransformFinalBlock(Data, 16, Data.Length - 16))
            End Using
        End Function
    End Class
End Class
