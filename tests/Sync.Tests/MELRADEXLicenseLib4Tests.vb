Imports MELRADEXLicenseLib4

Public Class MELRADEXLicenseLib4Tests
    <Fact>
    Public Sub SymmetricRoundTripsAValueAndLeavesAnEncodedOneAlone()
        ' The stored form starts with *6 and hides the text, and key 2 reads it back. Already
        ' stored values, like the *7 one, pass through unchanged both ways.
        Dim Stored = MELRADEXCrypto.Symmetric.TranslateTo("p@ss wörd", MELRADEXCrypto.Symmetric.MidKey.Custom)
        Assert.StartsWith("*6", Stored)
        Assert.DoesNotContain("p@ss", Stored)
        Assert.Equal("p@ss wörd", MELRADEXCrypto.Symmetric.TranslateFrom(Stored, 2))
        Assert.Equal(Stored, MELRADEXCrypto.Symmetric.TranslateTo(Stored, 2))
        Assert.Equal("*7QUJD", MELRADEXCrypto.Symmetric.TranslateTo("*7QUJD", 1))
        Assert.Equal("*7QUJD", MELRADEXCrypto.Symmetric.TranslateFrom("*7QUJD", 1))
    End Sub
End Class
