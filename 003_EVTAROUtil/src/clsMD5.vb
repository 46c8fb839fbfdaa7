Imports System
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Module clsMD5
    Public Function GetMD5Hash(ByVal input As String) As String
        ' Create a new MD5 instance.
        Dim md5Hasher As MD5 = MD5.Create()

        ' Convert the input string to a byte array and compute the hash.
        Dim data As Byte() = md5Hasher.ComputeHash(Encoding.Default.GetBytes(input))

        ' Create a new Stringbuilder to collect the bytes
        ' and create a string.
        Dim sBuilder As New StringBuilder()

        ' Loop through each byte of the hashed data 
        ' and format each one as a hexadecimal string.
        Dim i As Integer
        For i = 0 To data.Length - 1
            sBuilder.Append(data(i).ToString("x2"))
        Next i

        ' Return the hexadecimal string.
        GetMD5Hash = sBuilder.ToString()
    End Function

End Module
