' Replacement for the outside MaHoa library, which can't be had: clsMaHoa with the two members
' that EVTARO.Util calls. CodeStr encrypts a text with a key (TripleDES over the MD5 of the key,
' UTF-8 in, Base64 out) and DeCodeStr reverses it with the same key.
Imports System.Security.Cryptography
Imports System.Text

Public Class clsMaHoa

    Public Function CodeStr(ByVal KeyLock As String, ByVal StrIN As String) As String
        Dim data As Byte() = Encoding.UTF8.GetBytes(StrIN)
        Using des As TripleDES = CreateCipher(KeyLock)
            Return Convert.ToBase64String(des.CreateEncryptor().TransformFinalBlock(data, 0, data.Length))
        End Using
    End Function

    Public Function DeCodeStr(ByVal KeyLock As String, ByVal StrIN As String) As String
        Dim data As Byte() = Convert.FromBase64String(StrIN)
        Using des As TripleDES = CreateCipher(KeyLock)
            Return Encoding.UTF8.GetString(des.CreateDecryptor().TransformFinalBlock(data, 0, data.Length))
        End Using
    End Function

    Private Function CreateCipher(ByVal KeyLock As String) As TripleDES
        Dim des As TripleDES = TripleDES.Create()
        Using md5Hasher As MD5 = MD5.Create()
            des.Key = md5Hasher.ComputeHash(Encoding.UTF8.GetBytes(KeyLock))
        End Using
        des.Mode = CipherMode.ECB
        des.Padding = PaddingMode.PKCS7
        Return des
    End Function

End Class
