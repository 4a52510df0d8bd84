Imports Solneria.CryptLib

Public Class CryptLibTests
    <Fact>
    Public Sub C1_EncryptDecrypt_RoundTripsOwnText()
        ' Encrypting must change the text, and Decrypt must restore it exactly.
        Dim myEnc As String = CCrypt.Encrypt("plain text of the test")
        Assert.NotEqual("plain text of the test", myEnc)
        Assert.Equal("plain text of the test", CCrypt.Decrypt(myEnc))
        ' Accented and other non-ASCII characters come back as they went in.
        Assert.Equal("Café – €5", CCrypt.Decrypt(CCrypt.Encrypt("Café – €5")))
    End Sub

    <Fact>
    Public Sub C2_ClientKey_IsFirstEightCharacters()
        ' The key is the client id joined to the suffix and cut to eight characters, so CL01 plus
        ' suffix9 gives CL01suff. CL plus 01 makes only four characters, so that call throws.
        Using myKey As CCryptKey = CCryptKey.GetNewCCryptKeyClient("CL01", "suffix9")
            Assert.Equal("CL01suff", myKey.GetKey)
        End Using
        Assert.Throws(Of Exception)(Function() CCryptKey.GetNewCCryptKeyClient("CL", "01"))
    End Sub

    <Fact>
    Public Sub C3_FileEncryption_RoundTrip()
        Dim myStem As String = Path.Combine(Path.GetTempPath, "crypt_" & Guid.NewGuid.ToString("N"))
        Dim myPlain As Byte() = Text.Encoding.UTF8.GetBytes(New String("a"c, 3000) & "end")
        Try
            File.WriteAllBytes(myStem & ".in", myPlain)
            Dim myKey As String = CCryptFile.GenerateKey()
            Assert.Equal(8, myKey.Length)
            ' True encrypts and False decrypts with the same eight-character key. The middle file
            ' must differ from the input, and the last must equal it.
            CCryptFile.CryptDeCrypt(myStem & ".in", myStem & ".enc", True, myKey)
            Assert.NotEqual(myPlain, File.ReadAllBytes(myStem & ".enc"))
            CCryptFile.CryptDeCrypt(myStem & ".enc", myStem & ".out", False, myKey)
            Assert.Equal(myPlain, File.ReadAllBytes(myStem & ".out"))
            ' Random bytes above 127 no longer all become "?": about 1 character in 128 is one.
            Dim myKeys As String = String.Concat(Enumerable.Range(0, 20).Select(Function(i) CCryptFile.GenerateKey()))
            ' Twenty eight-character keys give 160 characters, so one or two question marks are
            ' expected, and the bound of 15 leaves room for chance.
            Assert.InRange(myKeys.Count(Function(c) c = "?"c), 0, 15)
        Finally
            ' Runs even when an assertion fails, so no temporary file is left behind.
            For Each myExt In {".in", ".enc", ".out"}
                File.Delete(myStem & myExt)
            Next
        End Try
    End Sub
End Class
