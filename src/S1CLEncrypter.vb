''' <summary>
''' Encrypts the signing tool's files with an AES key and IV made for each instance, and writes
''' that key protected for the current user, so that the tool, run by the same user, can read it.
''' Key.dat holds the key followed by the IV.
''' </summary>
Friend Class S1CLEncrypter

    Private ReadOnly key As Byte()
    Private ReadOnly iv As Byte()

    Friend Sub New()
        Using aes As Aes = Aes.Create()
            key = aes.Key
            iv = aes.IV
        End Using
    End Sub

    Friend Sub EncryptFile(inPath As String, outPath As String)
        Transform(inPath, outPath, True)
    End Sub

    Friend Sub DecryptFile(inPath As String, outPath As String)
        Transform(inPath, outPath, False)
    End Sub

    Friend Sub EncryptKey(path As String)
        Try
            File.WriteAllBytes(path, ProtectedData.Protect(key.Concat(iv).ToArray(), Nothing, DataProtectionScope.CurrentUser))
        Catch ex As Exception
            Throw New CryptException("暗号化キーを保存できません。" & path, ex)
        End Try
    End Sub

    Private Sub Transform(inPath As String, outPath As String, encrypt As Boolean)
        Try
            Using aes As Aes = Aes.Create(),
                  transform As ICryptoTransform = If(encrypt, aes.CreateEncryptor(key, iv), aes.CreateDecryptor(key, iv)),
                  input As FileStream = File.OpenRead(inPath),
                  output As FileStream = File.Create(outPath),
                  crypto As New CryptoStream(output, transform, CryptoStreamMode.Write)
                input.CopyTo(crypto)
            End Using
        Catch ex As Exception
            Throw New CryptException(If(encrypt, "暗号化", "復号化") & "できません。" & inPath, ex)
        End Try
    End Sub
End Class
