Imports System.IO
Imports System.IO.File
Imports System.Text

Module mdPrivateModule

#Region "Control Panel"

    ''' <summary>
    ''' Matches on the form's Name property, not the instance. Any open form with the same Name
    ''' counts, including another instance of the same form.
    ''' </summary>
    Public Function isFormOpen(ByVal frm As Form) As Boolean
        Dim FCollection As New FormCollection()
        FCollection = Application.OpenForms
        For Each frmChildForms As Form In FCollection
            If frmChildForms.Name = frm.Name Then
                isFormOpen = True
                Exit Function
            End If
        Next
        isFormOpen = False
    End Function

#End Region

    ''' <summary>
    ''' namePro is the process name without the .exe extension. Returns True when at least one
    ''' process matches; any exception from the lookup is swallowed and reported as False.
    ''' </summary>
    Public Function IsCheckProcessPrivate(ByVal namePro As String) As Boolean

        Dim bIsProcess As Boolean = False
        Try
            Dim lstProcess() As Process = System.Diagnostics.Process.GetProcessesByName(namePro)
            If Not lstProcess Is Nothing Then
                If lstProcess.Length > 0 Then
                    bIsProcess = True
                    Return bIsProcess
                End If
            End If
        Catch ex As Exception
        End Try

        Return bIsProcess

    End Function

    ''' <summary>
    ''' Same check as mdCommon.IsNetConnectOnline. Any exception from the native call, such as
    ''' wininet.dll failing to load, gives False.
    ''' </summary>
    Public Function IsNetConnectOnlinePrivate() As Boolean
        Try
            Dim lngFlag As Long = 0
            Dim ret As Long = mdCommon.InternetGetConnectedState(lngFlag, 0)
            If ret = 0 Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the first group in arChau that contains each character and takes the arAnh entry at
    ''' the same index; characters in no group pass through unchanged. Example: "Đà" gives "D" from
    ''' group 7 and "a" from group 0, so "Da".
    ''' </summary>
    Public Function ConvertUnicodeToAsciiPrivate(ByVal mystr As String) As String
        Dim arChau() As String = {"aàáảãạăằắẳẵặâầấẩẫậ", _
                               "AÀÁẢÃẠĂẰẮẲẴẶÂẦẤẨẪẬ", _
                               "ÒÒÓỎÕỌÔỒỐỔỖỘƠỜỚỞỠỢ", _
                               "EÈÉẺẼẸÊỀẾỂỄỆ", _
                               "UÙÚỦŨỤƯỪỨỬỮỰ", _
                               "IÌÍỈĨỊ", _
                               "YỲÝỶỸỴ", _
                               "Đ", _
                               "oòóỏõọôồốổỗộơờớởỡợ", _
                               "eèéẻẽẹêềếểễệ", _
                               "uùúủũụưừứửữự", _
                               "iìíỉĩị", _
                               "yỳýỷỹỵ", _
                               "đ"}
        Dim arAnh() As String = {"a", "A", "O", "E", "U", "I", "Y", "D", "o", "e", "u", "i", "y", "d"}
        Dim str As String
        str = mystr
        Dim tam As String = ""
        For i As Integer = 0 To str.Length - 1
            Dim cssearch As String = str.Substring(i, 1)
            Dim temp As String = cssearch
            For j As Integer = 0 To arChau.Length - 1
                If arChau(j).IndexOf(cssearch) >= 0 Then
                    temp = arAnh(j)
                    Exit For
                End If
            Next
            tam = tam & temp
        Next
        Return tam
    End Function

    Public Function MsgXMLDataPrivate(ByVal Value As String) As String
        Dim res As String
        res = Trim(Value)
        ' The & must be replaced first, or the & added by &gt; and the others would be escaped
        ' again. With the trim, " a<b " becomes "a&lt;b".
        res = Strings.Replace(res, "&", "&amp;")
        res = Strings.Replace(res, ">", "&gt;")
        res = Strings.Replace(res, "<", "&lt;")
        res = Strings.Replace(res, "'", "&apos;")
        res = Strings.Replace(res, """", "&quot;")
        Return res
    End Function

    ''' <summary>
    ''' File.CreateText overwrites any existing file and writes UTF-8. Exceptions, such as a missing
    ''' folder, reach the caller.
    ''' </summary>
    Public Sub FileSaveTextFilePrivate(ByVal txtString As String, ByVal filename As String)

        Dim strmWriter As StreamWriter
        strmWriter = File.CreateText(filename)
        strmWriter.Write(txtString)
        strmWriter.Flush()
        strmWriter.Close()

    End Sub

    ''' <summary>
    ''' Each piece of td between the "1" separators is one special character. Returns 1 at the first
    ''' one found in strPassword.
    ''' </summary>
    Public Function Kiem_tra_KytuDacbietPrivate(ByVal strPassword As String) As Integer
        Dim kq1 As Integer
        kq1 = 0
        Dim td As String = "~1!1@1#1$1%1&1*1(1)1_1+1{1}1|1:1<1>1?1/1.1,1;"
        Dim arKT() As String = td.Split("1")
        For i As Integer = 0 To arKT.Length - 1
            Dim ss As Char = CChar(arKT(i))
            ' kq1 keeps the last IndexOf result, so when nothing matches the function returns -1,
            ' not 0.
            kq1 = strPassword.IndexOf(ss)
            If kq1 >= 0 Then
                kq1 = 1
                Exit For
            End If
        Next
        Return kq1
    End Function

    Public Function Kiem_Tra_ChuHoaChuThuongPrivate(ByVal strUserName) As Boolean
        Dim Chuthuong, Chuhoa As Boolean
        Chuthuong = 0
        Chuhoa = 0
        ' ASCII encoding turns non-ASCII characters into "?", so accented letters count as neither
        ' case. Only bytes 65-90 and 97-122 set the flags.
        Dim objASCIIEncoding As Byte() = System.Text.Encoding.ASCII.GetBytes(strUserName)
        For i As Integer = 0 To objASCIIEncoding.Length - 1
            If Integer.Parse(objASCIIEncoding(i)) >= 65 And Integer.Parse(objASCIIEncoding(i)) <= 90 Then Chuhoa = 1
            If Integer.Parse(objASCIIEncoding(i)) >= 97 And Integer.Parse(objASCIIEncoding(i)) <= 122 Then Chuthuong = 1
        Next
        ' Comparison binds before And, so this is True only when both cases were seen: "abC" gives
        ' True and "abc" gives False.
        If Chuhoa = Chuthuong And Chuthuong Then
            Return 1
        Else
            Return 0
        End If
    End Function

End Module
