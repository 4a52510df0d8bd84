Option Explicit On
Option Strict On

Imports System.Text
Imports System.Security.Cryptography
Imports Solneria.ExtensionLib.ExtensionLib
Imports System.Security

   'Derives a key hash from an internal key and encrypts and decrypts text with TripleDES
Public Class CCrypt
   ''' <summary>
   ''' Builds a SecureString one character at a time, disposes it in Finally, and returns its
   ''' ToString result, which ScrambleKey then reverses before hashing.
   ''' </summary>
   Private Shared Function Key() As String
      Dim wv_SecureKey As New SecureString()
      Try
         With wv_SecureKey
            .AppendChar("Y"c)
            .AppendChar("O"c)
            .AppendChar("U"c)
            .AppendChar("R"c)
            .AppendChar("_"c)
            .AppendChar("K"c)
            .AppendChar("E"c)
            .AppendChar("Y"c)
         End With
      Catch ex As Exception
         ' Callers get a plain Exception whose message comes from xGetExceptionInfo, and the
         ' original exception is not attached as InnerException, so its type is lost.
         Throw New Exception(ex.xGetExceptionInfo())
      Finally
         wv_SecureKey.Dispose()
      End Try
      Return wv_SecureKey.ToString
   End Function
   ''' <summary>
   ''' Reverses the string: for "abc" the loop reads positions 3, 2 and 1 with Mid and yields "cba".
   ''' An empty key gives "" and a Nothing key fails on Length.
   ''' </summary>
   Private Shared Function ScrambleKey(pv_Key As String) As String
      Dim wv_Result As String = ""
      Try
         Dim wv_StrBuilder As New StringBuilder
         Dim wv_m, wv_cnt As Integer
         For wv_cnt = 1 To pv_Key.Length
            wv_m = pv_Key.Length - wv_cnt + 1
            wv_StrBuilder.Append(Mid(pv_Key, wv_m, 1))
         Next
         Dim wv_str As String = wv_StrBuilder.ToString()

         wv_Result = wv_StrBuilder.ToString()
      Catch ex As Exception
         Throw New Exception(ex.xGetExceptionInfo())
      End Try
      Return wv_Result
   End Function

   Public Shared Function Encrypt(pv_TextToEncrypt As String) As String
      Dim wv_Result As String = ""
      Try
         Using wv_TripleDES As New TripleDESCryptoServiceProvider
            Using wv_HashMD5 As New MD5CryptoServiceProvider
               ' MD5 gives 16 bytes, which TripleDES accepts as its key. Decrypt derives the same
               ' bytes the same way, so changing Key or ScrambleKey makes earlier output
               ' undecryptable.
               wv_TripleDES.Key = wv_HashMD5.ComputeHash(Encoding.ASCII.GetBytes(ScrambleKey(Key())))
               ' ECB uses no IV, so equal text always gives equal output. The default PKCS7
               ' padding rounds up to 8-byte blocks, so 5 UTF-8 bytes become one 8-byte block and
               ' 12 Base64 characters.
               wv_TripleDES.Mode = CipherMode.ECB
               Dim wv_Encryptor As ICryptoTransform = wv_TripleDES.CreateEncryptor()
               Dim buff() As Byte = Encoding.UTF8.GetBytes(pv_TextToEncrypt)
               wv_Result = Convert.ToBase64String(wv_Encryptor.TransformFinalBlock(buff, 0, buff.Length))
            End Using
         End Using
      Catch ex As Exception
         Throw New Exception(ex.xGetExceptionInfo())
      End Try
      Return wv_Result
   End Function
   Public Shared Function Decrypt(pv_TextToDecrypt As String) As String
      Dim wv_Result As String = ""
      Try
         Using wv_TripleDES As New TripleDESCryptoServiceProvider
            Using wv_HashMD5 As New MD5CryptoServiceProvider
               wv_TripleDES.Key = wv_HashMD5.ComputeHash(Encoding.ASCII.GetBytes(ScrambleKey(Key())))
               wv_TripleDES.Mode = CipherMode.ECB
               Dim wv_Decryptor As ICryptoTransform = wv_TripleDES.CreateDecryptor()
               ' Input that is not valid Base64 fails here with FormatException, while ciphertext
               ' made with another key usually fails in TransformFinalBlock on padding.
               Dim buff() As Byte = Convert.FromBase64String(pv_TextToDecrypt)
               wv_Result = Encoding.UTF8.GetString(wv_Decryptor.TransformFinalBlock(buff, 0, buff.Length))
            End Using
         End Using
      Catch ex As Exception
         ' Records the offending input in the caught exception's Data before wrapping it.
         ex.Data.Add("pv_TextToDecrypt", pv_TextToDecrypt)
         Throw New Exception(ex.xGetExceptionInfo())
      End Try
      Return wv_Result
   End Function
End Class
