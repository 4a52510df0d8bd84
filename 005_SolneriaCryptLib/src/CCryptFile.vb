Option Explicit On
Option Strict On

Imports System.Text
Imports System.Security.Cryptography
Imports System.IO
Imports Solneria.ExtensionLib.ExtensionLib

Public Class CCryptFile
   ''' <summary>
   ''' Returns 8 characters from a random DES key, the length CryptDeCrypt needs for sKey.
   ''' </summary>
   Public Shared Function GenerateKey() As String
      Using wv_DesCrypto As DESCryptoServiceProvider = CType(DES.Create(), DESCryptoServiceProvider)
         'Each byte keeps its low seven bits, so the ASCII key text that CryptDeCrypt reads loses none of them
         Return System.Text.Encoding.ASCII.GetString(wv_DesCrypto.Key.Select(Function(b) CByte(b And &H7F)).ToArray())
      End Using
   End Function
   Public Shared Sub CryptDeCrypt(in_file As String, out_file As String, encrypt As Boolean, sKey As String)
      Try
         Using wv_DES As New DESCryptoServiceProvider
            ' Key and IV are both the ASCII bytes of sKey, so sKey must give exactly 8 bytes or
            ' setting Key throws. Characters outside ASCII become '?', and the same sKey must be
            ' passed to encrypt and to decrypt.
            wv_DES.Key = System.Text.Encoding.ASCII.GetBytes(sKey)
            wv_DES.IV = System.Text.Encoding.ASCII.GetBytes(sKey)

            Using inFile As New System.IO.FileStream(in_file, FileMode.Open, FileAccess.Read)
               ' FileMode.Create overwrites an existing output file.
               Using outFile As New System.IO.FileStream(out_file, System.IO.FileMode.Create, FileAccess.Write)

                  Dim desencrypt As ICryptoTransform
                  If encrypt Then
                     desencrypt = wv_DES.CreateEncryptor(wv_DES.Key, wv_DES.IV)
                  Else
                     desencrypt = wv_DES.CreateDecryptor(wv_DES.Key, wv_DES.IV)
                  End If

                  Using cryptostream As New CryptoStream(outFile, desencrypt, CryptoStreamMode.Write)
                     ' The bound 1024 gives 1025 elements, but each Read asks for at most 1024
                     ' bytes.
                     Dim bytearrayinput(1024) As Byte

                     Dim windowdata As Integer
                     ' Copies in chunks until Read returns 0. A 2500-byte file is read as 1024,
                     ' 1024 and 452 bytes, and encryption pads the output to 2504 bytes.
                     Do While True
                        windowdata = inFile.Read(bytearrayinput, 0, 1024)

                        If windowdata = 0 Then Exit Do
                        cryptostream.Write(bytearrayinput, 0, windowdata)
                     Loop
                     ' Closing the CryptoStream before outFile writes the final padded block. When
                     ' decrypting, a wrong key usually surfaces here as a padding error.
                     cryptostream.Close()
                  End Using
                  outFile.Close()
               End Using
               inFile.Close()
            End Using
         End Using
      Catch ex As Exception
         Throw New Exception(ex.xGetExceptionInfo())
      End Try

   End Sub
End Class
