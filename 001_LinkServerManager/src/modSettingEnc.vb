''' <summary>
''' Encrypts the settings that ls.cfg holds secret (CompanyName, OMRegID, Access, EncText,
''' ProxyPw): AES with a key drawn from SHA-256 of the key argument, a random IV before the
''' cipher text, all in Base64. An empty value stays empty.
''' </summary>
Public Module modSettingEnc
    Public Function EncryptStr(ByVal s As String, ByVal key As String) As String
        If String.IsNullOrEmpty(s) Then Return ""
        Using aes As Aes = NewAes(key)
            aes.GenerateIV()
            Dim plain() As Byte = Encoding.UTF8.GetBytes(s)
            Dim cipher() As Byte = aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)
            Dim all(aes.IV.Length + cipher.Length - 1) As Byte
            aes.IV.CopyTo(all, 0)
            cipher.CopyTo(all, aes.IV.Length)
            Return Convert.ToBase64String(all)
        End Using
    End Function

    Public Function DecryptStr(ByVal s As String, ByVal key As String) As String
        If String.IsNullOrEmpty(s) Then Return ""
        Dim all() As Byte = Convert.FromBase64String(s)
        Using aes As Aes = NewAes(key)
            aes.IV = all.Take(16).ToArray()
            Return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(all, 16, all.Length - 16))
        End Using
    End Function

    Private Function NewAes(ByVal key As String) As Aes
        Dim aes As Aes = Aes.Create()
        Using sha As SHA256 = SHA256.Create()
            aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(key))
        End Using
        Return aes
    End Function
End Module
