Imports System
Imports System.IO
Imports System.IO.File
Imports System.Text
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.CryptoStream
Imports System.Security.Cryptography.X509Certificates

Public Module mdMaHoa

    ''' <summary>
    ''' Encodes the text as UTF-16, encrypts it with the certificate's RSA public key using PKCS#1
    ''' v1.5 padding (fOAEP False) and returns Base64. Input is limited by key size: a 2048-bit key
    ''' takes at most 256 − 11 = 245 bytes, about 122 characters. DirectCast throws if the key is
    ''' not an RSACryptoServiceProvider.
    ''' </summary>
    Private Function Encrypt_Cert(ByVal StringEncrypt As String, ByVal cert As X509Certificate2) As String
        Try
            Dim byteDecrypted() As Byte
            Dim UE As New UnicodeEncoding()
            byteDecrypted = UE.GetBytes(StringEncrypt)

            Dim RSAcsp As RSACryptoServiceProvider = DirectCast(cert.PublicKey.Key, RSACryptoServiceProvider)
            Return Convert.ToBase64String(RSAcsp.Encrypt(byteDecrypted, False))
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Any exception from Encrypt_TripleDES is swallowed and src comes back unchanged. A caller
    ''' therefore gets either Base64 ciphertext or its own input.
    ''' </summary>
    Public Function MaHoa(ByVal src As String, ByVal FStr As String) As String
        Try
            Return Encrypt_TripleDES(src, FStr)
        Catch ex As Exception
            Return src
        End Try
    End Function

    ''' <summary>
    ''' A value that is not valid Base64 throws inside Decrypt_TripleDES, and src is then returned
    ''' as it stands, so text that is already plain passes through.
    ''' </summary>
    Public Function GiaiMa(ByVal src As String, ByVal FStr As String) As String
        Try
            Return Decrypt_TripleDES(src, FStr)
        Catch ex As Exception
            Return src
        End Try
    End Function

    ' ************************************************
    Private Const Keysize As Integer = 256
    ''' <summary>
    ''' Keysize is in bits: 256 / 8 gives the 32-byte key and the 32-byte salt and IV slices in
    ''' Decrypt_Cipher, and it also sets the Rijndael block size. DerivationIterations is the PBKDF2
    ''' round count. Changing either leaves existing Encrypt_Cipher output unreadable.
    ''' </summary>
    Private Const DerivationIterations As Integer = 1000
    ' ************************************************
    Public Function CodeStr(ByVal KeyLock As String, ByVal StrIN As String) As String
        Try
            Dim _clsMaHoa As New MaHoa.clsMaHoa
            If StrIN = "" Then Return ""
            Return _clsMaHoa.CodeStr(KeyLock, StrIN)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Counterpart of CodeStr with the same empty and Nothing handling. Pass the KeyLock that was
    ''' used when encoding.
    ''' </summary>
    Public Function DeCodeStr(ByVal KeyLock As String, ByVal StrIN As String) As String
        Try
            Dim _clsMaHoa As New MaHoa.clsMaHoa
            If StrIN = "" Then Return ""
            Return _clsMaHoa.DeCodeStr(KeyLock, StrIN)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ' ************************************************
    Public Function Encrypt_TripleDES(ByVal value As String, ByVal key As String) As String
        If String.IsNullOrEmpty(value) Then Return ""
        Dim des As New TripleDESCryptoServiceProvider
        Try
            ' Hash the key 
            des.IV = New Byte(7) {}
            ' init vector empty
            Dim pdb As New PasswordDeriveBytes(key, New Byte(-1) {})
            des.Key = pdb.CryptDeriveKey("RC2", "MD5", 128, New Byte(7) {})
            Dim ms As New MemoryStream(value.Length * 2 - 1)
            Dim encStream As New CryptoStream(ms, des.CreateEncryptor, CryptoStreamMode.Write)

            Dim plainBytes() As Byte = Encoding.UTF8.GetBytes(value)
            encStream.Write(plainBytes, 0, plainBytes.Length)
            ' Writes the final padded block. Without it the last block would never reach ms, and
            ' decryption would fail.
            encStream.FlushFinalBlock()

            Dim encryptedBytes(CInt(ms.Length - 1)) As Byte
            ms.Position = 0
            ms.Read(encryptedBytes, 0, CInt(ms.Length))
            encStream.Close()
            Return Convert.ToBase64String(encryptedBytes)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Reverses Encrypt_TripleDES: Base64 decode, the same MD5-derived key and fixed IV, then UTF-8
    ''' decode. Any failure, such as invalid Base64, is rethrown.
    ''' </summary>
    Public Function Decrypt_TripleDES(ByVal value As String, ByVal key As String) As String
        Dim des As New TripleDESCryptoServiceProvider
        Try
            If value = "" Then Return ""
            des.IV = New Byte(7) {}
            ' init vector empty
            Dim pdb As New PasswordDeriveBytes(key, New Byte(-1) {})
            des.Key = pdb.CryptDeriveKey("RC2", "MD5", 128, New Byte(7) {})

            Dim encryptedBytes() As Byte = Convert.FromBase64String(value)
            Dim ms As New MemoryStream(value.Length)
            Dim decStream As New CryptoStream(ms, des.CreateDecryptor, CryptoStreamMode.Write)
            decStream.Write(encryptedBytes, 0, encryptedBytes.Length)
            decStream.FlushFinalBlock()

            ' FlushFinalBlock has stripped the padding, so ms.Length is exactly the plaintext byte
            ' count.
            Dim plainBytes(CInt((ms.Length - 1))) As Byte
            ms.Position = 0
            ms.Read(plainBytes, 0, CInt(ms.Length))
            decStream.Close()
            Return Encoding.UTF8.GetString(plainBytes)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' The key is the 16-byte MD5 hash of a fixed string in the code. It runs in ECB mode with
    ''' PKCS7 padding, so no IV is used and identical plaintexts always give identical Base64. A
    ''' Nothing Text makes GetBytes throw, and nothing here catches it.
    ''' </summary>
    Public Function Encrypt(ByVal Text As String) As String
        Dim bText() As Byte = System.Text.Encoding.UTF8.GetBytes(Text)
        Dim bHash() As Byte

        Dim XForm As New MD5CryptoServiceProvider
        bHash = XForm.ComputeHash(System.Text.Encoding.UTF8.GetBytes("[YOUR_ENCRYPTION_KEY]"))
        XForm.Clear()

        Dim TDESProvider As New TripleDESCryptoServiceProvider
        TDESProvider.Key = bHash
        TDESProvider.Mode = CipherMode.ECB
        TDESProvider.Padding = PaddingMode.PKCS7

        Dim Ext As ICryptoTransform = TDESProvider.CreateEncryptor()
        Dim bResult() As Byte = Ext.TransformFinalBlock(bText, 0, bText.Length)
        TDESProvider.Clear()
        Return Convert.ToBase64String(bResult, 0, bResult.Length)

    End Function

#Region " Advanced cipher method and Certificate "

    ''' <summary>
    ''' Each call draws a fresh 32-byte salt and IV, so the same text encrypts differently every
    ''' time. The key is 32 bytes from Rfc2898DeriveBytes. Example: 10 plaintext bytes pad to one
    ''' 32-byte block, giving 32 + 32 + 32 = 96 bytes, or 128 Base64 characters.
    ''' </summary>
    Public Function Encrypt_Cipher(ByVal plainText As String, ByVal passPhrase As String) As String
        ' Salt and IV is randomly generated each time, but is preprended to encrypted cipher text
        ' so that the same Salt and IV values can be used when decrypting.
        Dim saltStringBytes() As Byte = Generate256BitsOfRandomEntropy()
        Dim ivStringBytes() As Byte = Generate256BitsOfRandomEntropy()
        Dim plainTextBytes As Byte() = Encoding.UTF8.GetBytes(plainText)
        Dim password As New Rfc2898DeriveBytes(passPhrase, saltStringBytes, DerivationIterations)
        Dim keyBytes() As Byte = password.GetBytes(Keysize / 8)
        Using symmetricKey As New RijndaelManaged()
            ' A 256-bit block is valid for Rijndael but not for AES, which fixes the block at 128
            ' bits. It also requires the 32-byte IV, so only a Rijndael decryptor with this block
            ' size can read the output.
            symmetricKey.BlockSize = Keysize
            symmetricKey.Mode = CipherMode.CBC
            symmetricKey.Padding = PaddingMode.PKCS7
            Using encryptor As ICryptoTransform = symmetricKey.CreateEncryptor(keyBytes, ivStringBytes)
                Using memoryStream As New MemoryStream
                    Using cryptoStream As New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)
                        cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)
                        cryptoStream.FlushFinalBlock()
                        ' Create the final bytes as a concatenation of the random salt bytes, the random iv bytes and the cipher bytes.
                        Dim cipherTextBytes() As Byte = saltStringBytes
                        ' The order salt, then IV, then ciphertext is exactly what Decrypt_Cipher
                        ' slices at offsets 0, 32 and 64.
                        cipherTextBytes = cipherTextBytes.Concat(ivStringBytes).ToArray()
                        cipherTextBytes = cipherTextBytes.Concat(memoryStream.ToArray()).ToArray()
                        memoryStream.Close()
                        cryptoStream.Close()
                        Return Convert.ToBase64String(cipherTextBytes)
                    End Using
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Splits the decoded bytes at 32 and 64 and rebuilds the key from the stored salt with the
    ''' same passphrase and round count. It then decrypts the remainder with the stored IV.
    ''' </summary>
    Public Function Decrypt_Cipher(ByVal cipherText As String, ByVal passPhrase As String) As String
        ' Get the complete stream of bytes that represent:
        ' [32 bytes of Salt] + [32 bytes of IV] + [n bytes of CipherText]
        Dim cipherTextBytesWithSaltAndIv() As Byte = Convert.FromBase64String(cipherText)
        ' Get the saltbytes by extracting the first 32 bytes from the supplied cipherText bytes.
        Dim saltStringBytes() As Byte = cipherTextBytesWithSaltAndIv.Take(Keysize / 8).ToArray()
        ' Get the IV bytes by extracting the next 32 bytes from the supplied cipherText bytes.
        Dim ivStringBytes() As Byte = cipherTextBytesWithSaltAndIv.Skip(Keysize / 8).Take(Keysize / 8).ToArray()
        ' Get the actual cipher text bytes by removing the first 64 bytes from the cipherText string.
        Dim cipherTextBytes() As Byte = cipherTextBytesWithSaltAndIv.Skip((Keysize / 8) * 2).Take(cipherTextBytesWithSaltAndIv.Length - ((Keysize / 8) * 2)).ToArray()

        Dim password As New Rfc2898DeriveBytes(passPhrase, saltStringBytes, DerivationIterations)
        Dim keyBytes() As Byte = password.GetBytes(Keysize / 8)
        Using symmetricKey As New RijndaelManaged()
            symmetricKey.BlockSize = Keysize
            symmetricKey.Mode = CipherMode.CBC
            symmetricKey.Padding = PaddingMode.PKCS7
            Using decryptor As ICryptoTransform = symmetricKey.CreateDecryptor(keyBytes, ivStringBytes)
                Using memoryStream As New MemoryStream(cipherTextBytes)
                    Using cryptoStream As New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read)
                        ' Ciphertext is never shorter than its plaintext, so this buffer is big
                        ' enough. decryptedByteCount limits the UTF-8 decode so the unused zero
                        ' bytes at the end are left out.
                        Dim plainTextBytes(cipherTextBytes.Length - 1) As Byte
                        Dim decryptedByteCount As Integer = cryptoStream.Read(plainTextBytes, 0, plainTextBytes.Length)
                        memoryStream.Close()
                        cryptoStream.Close()
                        Return Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)
                    End Using
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns 32 bytes from the cryptographic random generator. The one helper supplies both salt
    ''' and IV, so both lengths match the Keysize / 8 slices in Decrypt_Cipher.
    ''' </summary>
    Private Function Generate256BitsOfRandomEntropy() As Byte()
        Dim randomBytes(31) As Byte
        Dim rngCsp As New RNGCryptoServiceProvider()
        ' Fill the array with cryptographically secure random bytes.
        rngCsp.GetBytes(randomBytes)
        Return randomBytes
    End Function

#End Region

#Region " X509 Certificate "

    ''' <summary>
    ''' sCert is the certificate's encoded bytes as Base64. Only its public key is used, so no
    ''' private key is needed to encrypt. Invalid Base64 or certificate data throws.
    ''' </summary>
    Public Function Encrypt_CertString(ByVal StringEncrypt As String, ByVal sCert As String) As String
        Dim cert As New X509Certificate2
        Try
            cert.Import(Convert.FromBase64String(sCert))
            Return Encrypt_Cert(StringEncrypt, cert)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Needs the certificate's RSA private key. It decodes the Base64, decrypts with PKCS#1 v1.5
    ''' padding and reads the bytes as UTF-16, matching Encrypt_Cert.
    ''' </summary>
    Public Function Decrypt_Cert(ByVal StringDencrypt As String, ByVal cert As X509Certificate2) As String
        Try
            Dim byteDecrypted() As Byte
            Dim UE As New UnicodeEncoding()
            byteDecrypted = Convert.FromBase64String(StringDencrypt)

            Dim RSAcsp As RSACryptoServiceProvider = Nothing

            If Not cert.HasPrivateKey Then Throw New Exception("No private key was found")
            RSAcsp = CType(cert.PrivateKey, RSACryptoServiceProvider)
            If RSAcsp Is Nothing Then Throw New Exception("No valid cert was found")
            Return UE.GetString(RSAcsp.Decrypt(byteDecrypted, False))
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#Region "Process Public"
    ''' <summary>
    ''' Builds the certificate's chain and returns Build's verdict. Revocation is checked for the
    ''' end certificate only, either online or from locally cached data depending on isOnline, and
    ''' URL fetches are limited to 30 seconds.
    ''' </summary>
    Private Function ProcesChain(ByVal cert As X509Certificate2, ByVal isOnline As Boolean) As Boolean
        Try
            Dim x509Chain As New X509Chain()
            x509Chain.ChainPolicy.RevocationFlag = X509RevocationFlag.EndCertificateOnly
            If isOnline Then x509Chain.ChainPolicy.RevocationMode = X509RevocationMode.Online Else x509Chain.ChainPolicy.RevocationMode = X509RevocationMode.Offline
            x509Chain.ChainPolicy.UrlRetrievalTimeout = New TimeSpan(0, 0, 30)
            ' An untrusted or self-signed root alone no longer fails the build, but other problems
            ' such as expiry still make Build return False. An unknown revocation status, as
            ' offline mode can give, also fails, because no flag ignores it.
            x509Chain.ChainPolicy.VerificationFlags = X509VerificationFlags.AllowUnknownCertificateAuthority
            Dim bValid As Boolean = x509Chain.Build(cert)
            Dim xcce As X509ChainElementCollection = x509Chain.ChainElements
            Return bValid
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

#End Region

End Module
