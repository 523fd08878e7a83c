Partial Public Class MELRADEXCrypto
    ''' <summary>A hash computed block by block over a file's data.</summary>
    Public Class Hash
        Implements IDisposable

        ''' <summary>The hash algorithms; Legacy is what older agents compute (MD5), WindowsXP what that system has (SHA-1).</summary>
        Public Enum Provider
            ''' <summary>
            ''' The non-Managed members use the platform's factory methods, and the Managed ones the
            ''' managed classes. MurmurHash2Managed selects the non-cryptographic hash below.
            ''' </summary>
            MD5 = 1
            SHA1 = 2
            SHA256 = 3
            SHA512 = 4
            SHA1Managed = 5
            SHA256Managed = 6
            MurmurHash2Managed = 7
            Legacy = MD5
            WindowsXP = SHA1
            ''' <summary>
            ''' Each alias shares its target's value, so the constructor treats Legacy as MD5,
            ''' WindowsXP as SHA1 and HighestSupported as SHA512.
            ''' </summary>
            HighestSupported = SHA512
        End Enum

        Private ReadOnly m_Algorithm As Security.Cryptography.HashAlgorithm

        Public Sub New(HashProvider As Provider)
            ' SHA512 has no Case of its own, so it and any value outside the enum, such as 0 or 8,
            ' fall to Case Else.
            Select Case HashProvider
                Case Provider.MD5 : m_Algorithm = Security.Cryptography.MD5.Create()
                Case Provider.SHA1 : m_Algorithm = Security.Cryptography.SHA1.Create()
                Case Provider.SHA1Managed : m_Algorithm = New Security.Cryptography.SHA1Managed()
                Case Provider.SHA256 : m_Algorithm = Security.Cryptography.SHA256.Create()
                Case Provider.SHA256Managed : m_Algorithm = New Security.Cryptography.SHA256Managed()
                Case Provider.MurmurHash2Managed : m_Algorithm = New MurmurHash2()
                Case Else : m_Algorithm = Security.Cryptography.SHA512.Create()
            End Select
        End Sub

        Public Sub CalculateBlock(Buffer As Byte(), Offset As Integer, Count As Integer)
            ' Passing Nothing as the output buffer feeds the bytes into the running hash without
            ' copying them; CalculateFinalBlock must follow once, after the last of these calls.
            m_Algorithm.TransformBlock(Buffer, Offset, Count, Nothing, 0)
        End Sub

        Public Sub CalculateFinalBlock(Buffer As Byte(), Offset As Integer, Count As Integer)
            m_Algorithm.TransformFinalBlock(Buffer, Offset, Count)
        End Sub

        ''' <summary>The hash, once CalculateFinalBlock has run.</summary>
        Public ReadOnly Property Value As Data
            Get
                ' The size follows the algorithm: 4 bytes for MurmurHash2, 16 for MD5, 20 for
                ' SHA-1, 32 for SHA-256 and 64 for SHA-512.
                Return New Data(m_Algorithm.Hash)
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Algorithm.Dispose()
        End Sub

        ''' <summary>32-bit MurmurHash2 in its incremental form (MurmurHash2A), seed 0.</summary>
        Private Class MurmurHash2
            Inherits Security.Cryptography.HashAlgorithm

            ''' <summary>
            ''' Each product is widened to 64 bits and masked back to 32, so multiplication wraps
            ''' instead of overflowing a UInteger.
            ''' </summary>
            Private Const M As UInteger = &H5BD1E995UI
            Private m_Hash As UInteger
            ''' <summary>
            ''' m_Tail gathers up to three pending bytes between calls, and m_TailCount says how
            ''' many. Any split of the input into blocks therefore hashes the same.
            ''' </summary>
            Private m_Tail As UInteger
            Private m_TailCount As Integer
            Private m_Size As UInteger

            Public Sub New()
                ' HashSizeValue is in bits, so the result is 4 bytes.
                HashSizeValue = 32
            End Sub

            Public Overrides Sub Initialize()
                m_Hash = 0 : m_Tail = 0 : m_TailCount = 0 : m_Size = 0
            End Sub

            Private Shared Sub Mix(ByRef H As UInteger, K As UInteger)
                ' K is multiplied, xored with itself shifted right 24, multiplied again, and then
                ' folded into H after H's own multiply.
                K = CUInt((CULng(K) * M) And &HFFFFFFFFUL)
                K = K Xor (K >> 24)
                K = CUInt((CULng(K) * M) And &HFFFFFFFFUL)
                H = CUInt((CULng(H) * M) And &HFFFFFFFFUL) Xor K
            End Sub

            Protected Overrides Sub HashCore(Array As Byte(), Start As Integer, Size As Integer)
                ' The byte count wraps at 2^32, just as the 32-bit length would.
                m_Size = CUInt((m_Size + CULng(Size)) And &HFFFFFFFFUL)
                For i As Integer = Start To Start + Size - 1
                    ' Bytes enter least significant first, so 01 02 03 04 form &H04030201, mixed
                    ' once the fourth arrives. Five bytes leave the fifth waiting with m_TailCount
                    ' 1.
                    m_Tail = m_Tail Or (CUInt(Array(i)) << (8 * m_TailCount))
                    m_TailCount += 1
                    If m_TailCount = 4 Then
                        Mix(m_Hash, m_Tail)
                        m_Tail = 0 : m_TailCount = 0
                    End If
                Next
            End Sub

            Protected Overrides Function HashFinal() As Byte()
                ' The tail is mixed even when it holds no bytes, as 0. The total length follows,
                ' then the final shifts and multiply.
                Mix(m_Hash, m_Tail)
                Mix(m_Hash, m_Size)
                m_Hash = m_Hash Xor (m_Hash >> 13)
                m_Hash = CUInt((CULng(m_Hash) * M) And &HFFFFFFFFUL)
                m_Hash = m_Hash Xor (m_Hash >> 15)
                ' BitConverter writes the four bytes in the machine's byte order.
                Return BitConverter.GetBytes(m_Hash)
            End Function
        End Class
    End Class
End Class
