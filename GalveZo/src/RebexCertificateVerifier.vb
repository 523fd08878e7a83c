''' <summary>Checks the certificate of an FTPS server: any error in it refuses the server unless the profile ignores certificate errors.</summary>
Friend Class RebexCertificateVerifier
    Implements Rebex.Net.ICertificateVerifier

    Private ReadOnly m_Common As DorleTra.MELRADEXCommon

    ''' <summary>True when the profile accepts a server whose certificate has errors.</summary>
    Public ReadOnly Property IgnoreCertificateErrors As Boolean

    Public Sub New(ByVal Common As DorleTra.MELRADEXCommon, ByVal IgnoreCertificateErrors As Boolean)
        m_Common = Common
        Me.IgnoreCertificateErrors = IgnoreCertificateErrors
    End Sub
End Class
