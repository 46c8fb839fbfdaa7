' Gathers helpers on top of the parent class: file checks, a DataTable column lookup, input checks
' and a launcher for the help program. Several public members just forward to a matching Private
' method from the parent. The file helpers test for existence first, so a missing file gives an
' empty string or False instead of an exception. The input checks read global flags and run the
' stricter check only when the flag is on.
Imports Microsoft.Win32
Public Class clsMyApp
    Inherits clsMyAppParent

    Public LinkHelp As String = "http://help.example"
    Public FileHelpExe As String = "HelpExplore.exe"

    Public Function IsCheckProcess(ByVal namePro As String) As Boolean
        Return IsCheckProcessPrivate(namePro)
    End Function
    Public Function IsNetConnectOnline() As Boolean
        Return IsNetConnectOnlinePrivate()
    End Function
    Public Function ConvertUnicodeToAscii(ByVal mystr As String) As String
        Return ConvertUnicodeToAsciiPrivate(mystr)
    End Function
    Public Function MsgXMLData(ByVal Value As String) As String
        Return MsgXMLDataPrivate(Value)
    End Function
    Public Sub FileSaveTextFile(ByVal txtString As String, ByVal filename As String)
        FileSaveTextFilePrivate(txtString, filename)
    End Sub
    Public Function FileLoadTextFile(ByVal filename As String) As String
        ' A missing file returns an empty string, so callers can't tell it from an empty file.
        If Not checkFile(filename) Then Return ""
        Return System.IO.File.ReadAllText(filename)
    End Function
    Public Function checkFile(ByVal filename As String) As Boolean
        Return System.IO.File.Exists(filename)
    End Function
    Public Function checkFolder(ByVal folderPath As String) As Boolean
        Return System.IO.Directory.Exists(folderPath)
    End Function
    Public Function FileDeleteTextFile(ByVal filename As String) As Boolean
        If Not checkFile(filename) Then Return False
        System.IO.File.Delete(filename)
        Return True
    End Function
    Public Function isFieldsInDataTable(ByVal sFieldName As String, ByVal myTable As DataTable) As Boolean
        Dim i As Integer = 0, isExist As Boolean = False
        Try
            ' The comparison ignores case through UCase, so "name" matches a column "NAME". The
            ' loop runs through every column even after a match, and a table with no columns
            ' returns False.
            For i = 0 To myTable.Columns.Count - 1
                If UCase(myTable.Columns(i).ColumnName) = UCase(sFieldName) Then
                    isExist = True
                End If
            Next
            Return isExist
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function chuyenCHU_HOA(ByVal KeyAscii As Char) As Char
        ' The character is upper-cased only when the flag is exactly the string "1"; any other
        ' value returns it unchanged.
        If glbCHU_HOA = "1" Then
            Return UCase(KeyAscii)
        Else
            Return KeyAscii
        End If
    End Function
    Public Function Kiem_tra_KytuDacbiet(ByVal strPassword As String) As Integer
        Dim iFlag As Integer = 0
        If glbLoginMK_KytuDacbiet = True Then
            Return Kiem_tra_KytuDacbietPrivate(strPassword)
        Else
            ' With the flag off, the result is 1 without looking at the password.
            iFlag = 1
            Return iFlag
        End If
    End Function
    Public Function Kiem_Tra_ChuHoaChuThuong(ByVal strUserName As Object) As Boolean
        Dim isKytudacbiet As Boolean = False, isChuhoa As Boolean = False
        If glbLoginTK_Upper = True Then
            Return Kiem_Tra_ChuHoaChuThuongPrivate(strUserName)
        Else
            ' With the flag off, any user name passes.
            Return True
        End If
    End Function
    Public Sub ShowHelpOnline(Optional ByVal id As String = "")
        Try
            If Not System.IO.File.Exists(AppStartupPath & "\" & FileHelpExe) Then
                MsgBox("Chương trình hướng dẫn sử dụng không tồn tại.", 0, False, 0)
                Exit Sub
            End If
            ' CreateSubKey opens the key, or creates it when absent, under the current user's
            ' hive.
            Using feKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION")
                Dim ieVerNum As Integer = CInt(CheckNumber(feKey.GetValue(FileHelpExe)))
                ' The value is named after the executable and is raised to 9999 only when lower,
                ' so a higher setting is kept.
                If ieVerNum < 9999 Then feKey.SetValue(FileHelpExe, "9999", RegistryValueKind.DWord)
            End Using
            ' The arguments are "-runhelp", the link and the id, joined by spaces; with the
            ' default empty id, the command line ends in a trailing space.
            Dim Info As New System.Diagnostics.ProcessStartInfo(AppStartupPath & "\" & FileHelpExe, "-runhelp " & LinkHelp & " " & id)
            System.Diagnostics.Process.Start(Info)
        Catch ex As Exception
            ErrHandle(ex, "ShowHelpOnline", "")
        End Try
    End Sub
End Class
