Imports Solneria.CryptLib

Public Class CryptLibTests
    <Fact>
    Public Sub C1_EncryptDecrypt_RoundTripsOwnText()
        Dim myEnc As String = CCrypt.Encrypt("plain text of the test")
        Assert.NotEqual("plain text of the test", myEnc)
        Assert.Equal("plain text of the test", CCrypt.Decrypt(myEnc))
    End Sub
End Class
