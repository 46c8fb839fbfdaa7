Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' The ciphers and hashes: Encrypt (TripleDES, ECB), the salted Encrypt_Cipher/Decrypt_Cipher pair,
''' GetMD5Hash and CodeStr/DeCodeStr.
''' </summary>
Public Class CipherTests

    <Fact>
    Public Sub Encrypt_IsTripleDesEcbUnderTheMd5OfItsKey()
        ' Encrypt takes no key argument, so the test rebuilds the cipher itself. The MD5 of the
        ' key's UTF-8 bytes gives a 16-byte TripleDES key, and ECB needs no IV. Decryption
        ' succeeds under the default PKCS7 padding, which shows Encrypt pads the same way.
        Dim cipher As Byte() = Convert.FromBase64String(mdMaHoa.Encrypt("Mật khẩu"))
        Using des As TripleDES = TripleDES.Create(), md5 As MD5 = MD5.Create()
            des.Key = md5.ComputeHash(Encoding.UTF8.GetBytes("[YOUR_ENCRYPTION_KEY]"))
            des.Mode = CipherMode.ECB
            Dim plain As Byte() = des.CreateDecryptor().TransformFinalBlock(cipher, 0, cipher.Length)
            Assert.Equal("Mật khẩu", Encoding.UTF8.GetString(plain))
        End Using
    End Sub

    <Fact>
    Public Sub EncryptCipher_RoundTrips_WithAFreshSaltEachTime()
        Dim first As String = mdMaHoa.Encrypt_Cipher("Hóa đơn 0001", "cụm mật khẩu")
        Dim second As String = mdMaHoa.Encrypt_Cipher("Hóa đơn 0001", "cụm mật khẩu")
        ' The same text under the same passphrase encrypts differently each time. Decrypt_Cipher
        ' gets only the cipher text and the passphrase, so each salt must be carried inside its
        ' own output.
        Assert.NotEqual(first, second)
        Assert.Equal("Hóa đơn 0001", mdMaHoa.Decrypt_Cipher(first, "cụm mật khẩu"))
        Assert.Equal("Hóa đơn 0001", mdMaHoa.Decrypt_Cipher(second, "cụm mật khẩu"))
        ' ThrowsAny also accepts subclasses of CryptographicException, so any cryptographic
        ' failure from a wrong passphrase passes.
        Assert.ThrowsAny(Of CryptographicException)(Function() mdMaHoa.Decrypt_Cipher(first, "sai"))
    End Sub

    <Fact>
    Public Sub GetMD5Hash_GivesLowercaseHex()
        ' "abc" is the standard MD5 test vector; the expected text shows the hash as 32 lowercase
        ' hex digits with no separators.
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", clsMD5.GetMD5Hash("abc"))
    End Sub

    <Fact>
    Public Sub CodeStr_DeCodeStr_RoundTripWithTheirKey()
        Dim coded As String = mdMaHoa.CodeStr("khoa", "0101234567")
        Assert.NotEqual("0101234567", coded)
        Assert.Equal("0101234567", mdMaHoa.DeCodeStr("khoa", coded))
        ' A different key must give different cipher text for the same input.
        Assert.NotEqual(coded, mdMaHoa.CodeStr("khac", "0101234567"))
        ' An empty text must come back as an empty string, not as cipher text.
        Assert.Equal("", mdMaHoa.CodeStr("khoa", ""))
    End Sub

End Class
