' Encrypts and decrypts text with AES, turning strings into Base64 ciphertext and back. Both
' directions reverse the module's constant with RString and feed it, with a fixed salt, into
' Rfc2898DeriveBytes. They take key bytes first and IV bytes next, so DecryptText rebuilds exactly
' the key and IV that CryptText used.
Imports System.Security.Cryptography
Imports System.Text

Module MOD_Crypt
    Private Const Password As String = "<PASSWORD_PLACEHOLDER>"

    Public Function CryptText(ByVal PlainText As String) As String
        Dim LocalPassword As String = RString(Password)

        Dim myAes = New AesManaged()
        Dim mySalt As Byte() = UTF8Encoding.UTF8.GetBytes("<SALT_PLACEHOLDER>")
        Dim key = New Rfc2898DeriveBytes(LocalPassword, mySalt)
        ' The key length comes from the AesManaged default size. The IV is read next from the same
        ' derived byte stream, so this order must match DecryptText.
        myAes.Key = key.GetBytes(myAes.Key.Length)
        myAes.IV = key.GetBytes(myAes.IV.Length)


        Dim ms = New System.IO.MemoryStream()
        Dim cs = New CryptoStream(ms, myAes.CreateEncryptor(), CryptoStreamMode.Write)
        Dim toEncrypt As Byte() = UTF8Encoding.UTF8.GetBytes(PlainText)
        cs.Write(toEncrypt, 0, toEncrypt.Length)
        ' Closing the CryptoStream flushes the final padded block into ms, so ms must not be read
        ' before this.
        cs.Close()
        Dim encrypted As String = Convert.ToBase64String(ms.ToArray())
        Return encrypted
    End Function

    Public Function DecryptText(ByVal CryptedText As String) As String
        Dim LocalPassword As String = RString(Password)


        Dim myAes = New AesManaged()
        Dim mySalt As Byte() = UTF8Encoding.UTF8.GetBytes("<SALT_PLACEHOLDER>")
        Dim key = New Rfc2898DeriveBytes(LocalPassword, mySalt)
        myAes.Key = key.GetBytes(myAes.Key.Length)
        myAes.IV = key.GetBytes(myAes.IV.Length)

        Dim ms = New System.IO.MemoryStream()
        Dim cs = New CryptoStream(ms, myAes.CreateDecryptor(), CryptoStreamMode.Write)
        Dim DecryptedText As String
        Try
            ' Bad Base64, or a wrong key that breaks the padding, throws in Write or Close. Every
            ' such error returns the masking text instead of throwing.
            Dim toDecrypt As Byte() = Convert.FromBase64String(CryptedText)
            cs.Write(toDecrypt, 0, toDecrypt.Length)
            cs.Close()

            DecryptedText = UTF8Encoding.UTF8.GetString(ms.ToArray())
        Catch
            DecryptedText = "*****"
        End Try

        Return DecryptedText
    End Function

    Private Function RString(ByVal StrIn As String) As String
        Dim I As Integer
        Dim Len As Integer
        Dim StrOut As String

        StrOut = ""
        ' Startwert ist die Größe des Strings
        Len = StrIn.Length
        ' Walks backwards from the last character: "abc" takes index 2, then 1, then 0 and returns
        ' "cba".
        For I = 1 To Len
            StrOut = StrOut & StrIn(Len - I)
        Next I

        Return StrOut
    End Function
End Module
