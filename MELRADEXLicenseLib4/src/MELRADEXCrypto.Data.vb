Partial Public Class MELRADEXCrypto
    ''' <summary>A block of bytes the crypto classes take and give, readable as bytes, Base64 or UTF-8 text.</summary>
    Public Class Data
        Public Property Bytes As Byte()

        Public Sub New()
        End Sub

        Public Sub New(Bytes As Byte())
            Me.Bytes = Bytes
        End Sub

        Public Property Base64 As String
            Get
                Return Convert.ToBase64String(Bytes)
            End Get
            Set(value As String)
                Bytes = Convert.FromBase64String(value)
            End Set
        End Property

        Public ReadOnly Property Text As String
            Get
                Return System.Text.Encoding.UTF8.GetString(Bytes)
            End Get
        End Property
    End Class
End Class
