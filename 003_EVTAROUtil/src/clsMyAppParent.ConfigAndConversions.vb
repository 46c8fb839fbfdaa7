' Keeps application settings in an XML file at AppStartupPath\CONFIG_FILE, reads real Windows
' registry values, coerces database values that may be Nothing or DBNull into strings and numbers,
' starts and kills processes, reshapes date strings, and escapes text for XML. Every config read
' or write first calls createFileConfigIfNotExists, which writes the default document from
' CreateEinvoiceConfigFile when the file is missing. The caller then loads the file with external
' resolution off, selects a node by XPath, and saves changes back to the same path. Most failures
' go to ErrHandle, and the method then returns its default.
Imports System.Linq
Imports System.Net.Sockets
Imports System.IO
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports MaHoa

Partial Public Class clsMyAppParent

#Region "Registry"

    ''' <summary>
    ''' Hive1 is ignored, so this never reads the Windows registry. The value comes from the XML
    ''' config at Root/REGISTRY/KEY/VALUENAME, with both parts upper-cased to match what
    ''' RegWriteRegistry creates. For example, Key "Login" and ValueName "Port" select
    ''' Root/REGISTRY/LOGIN/PORT.
    ''' </summary>
    Public Function RegReadRegistry(Hive1 As Object, Key As String, ValueName As String, Optional defaultValue As String = "") As String
        RegReadRegistry = String.Empty
        Try
            Dim objFile As New Xml.XmlDocument
            Dim objNode As Xml.XmlNode
            Dim isFirstConfig As Boolean = False


            ' The file must exist before Load, or Load throws and the method returns String.Empty
            ' instead of defaultValue.
            createFileConfigIfNotExists(isFirstConfig)

            ' Clearing the resolver stops the loader from fetching external DTDs or entities named
            ' in the file.
            objFile.XmlResolver = Nothing
            objFile.Load(AppStartupPath & "\" & CONFIG_FILE)

            ValueName = "Root/REGISTRY/" & UCase(Key) & "/" & UCase(ValueName)
            objNode = objFile.SelectSingleNode(ValueName)

            If objNode IsNot Nothing Then
                RegReadRegistry = objNode.InnerText

            End If


            ' A node that exists but has empty text is treated like a missing node and also yields
            ' defaultValue.
            If RegReadRegistry = String.Empty Then
                RegReadRegistry = defaultValue
            End If

        Catch ex As Exception
            ErrHandle(ex, "RegReadRegistry", "")
        End Try
    End Function

    ''' <summary>
    ''' Opens Key read-only under the chosen hive and renders each byte of the value as two
    ''' upper-case hex digits plus a space. For example, bytes 0x0A and 0xFF give "0A FF " with a
    ''' trailing space. A value that is not a byte array makes CType throw, and the Catch then
    ''' leaves the result empty.
    ''' </summary>
    Public Function RegReadRegistry_Binary(Hive As RegistryHive, Key As String, ValueName As String) As String
        RegReadRegistry_Binary = String.Empty

        Try


            'Get Key
            Dim RegKey As RegistryKey
            ' Any Hive value that matches no Case stays on ClassesRoot.
            Dim RootKey As RegistryKey = Microsoft.Win32.Registry.ClassesRoot
            Select Case Hive
                Case RegistryHive.ClassesRoot
                    RootKey = Registry.ClassesRoot
                Case RegistryHive.CurrentConfig
                    RootKey = Registry.CurrentConfig
                Case RegistryHive.CurrentUser
                    RootKey = Registry.CurrentUser
                Case RegistryHive.DynData
                    RootKey = Registry.DynData
                Case RegistryHive.LocalMachine
                    RootKey = Registry.LocalMachine
                Case RegistryHive.PerformanceData
                    RootKey = Registry.PerformanceData
                Case RegistryHive.Users
                    RootKey = Registry.Users
            End Select

            RegKey = RootKey.OpenSubKey(Key)
            '' Get Value
            Dim strReg As String = ""
            Dim data As Byte() = Nothing
            If RegKey IsNot Nothing Then
                data = CType(RegKey.GetValue(ValueName), Byte())
                RegKey.Close()
            End If
            ' When the key is missing, data is still Nothing here, so reading data.Length throws
            ' and the result stays String.Empty after ErrHandle runs.
            Dim i As Int64
            For i = 0 To data.Length - 1
                RegReadRegistry_Binary &= String.Format("{0:X2} ", data(i))
            Next i

        Catch ex As Exception
            ErrHandle(ex, "RegReadRegistry_Binary", "")
        End Try
    End Function

    ''' <summary>
    ''' ParentKeyHive1 is ignored. The value is written into the XML config as
    ''' Root/REGISTRY/SUBKEYNAME/VALUENAME, creating each missing level in turn, so repeated calls
    ''' update the same element instead of adding duplicates. Returns True after saving and False on
    ''' any exception, without calling ErrHandle.
    ''' </summary>
    Public Function RegWriteRegistry(ParentKeyHive1 As Object, SubKeyName As String, ValueName As String, Value As Object) As Boolean


        Try


            Dim objFile As New Xml.XmlDocument
            Dim objNode, objNode_CHILD, objNode_PARENT As Xml.XmlNode


            Dim ROOT As String
            Dim isFirstConfig As Boolean = False

            createFileConfigIfNotExists(isFirstConfig)

            objFile.XmlResolver = Nothing
            objFile.Load(AppStartupPath & "\" & CONFIG_FILE)

            ROOT = "Root/" & UCase("Registry")
            ' Relies on a Root element. The default document has one but no REGISTRY section, so
            ' the first write creates that section.
            objNode_PARENT = objFile.SelectSingleNode("Root")
            objNode = objFile.SelectSingleNode(ROOT)
            If (objNode Is Nothing) Then
                objNode_CHILD = objFile.CreateElement(UCase("Registry"))
                objNode_PARENT.AppendChild(objNode_CHILD)
            End If

            ROOT = "Root/" & UCase("Registry") & "/" & UCase(SubKeyName)
            objNode_PARENT = objFile.SelectSingleNode("Root/" & UCase("Registry"))
            objNode = objFile.SelectSingleNode(ROOT)
            If (objNode Is Nothing) Then
                ' CreateElement throws for names that are not valid XML names, such as names with
                ' spaces, and the method then returns False.
                objNode_CHILD = objFile.CreateElement(UCase(SubKeyName))
                objNode_PARENT.AppendChild(objNode_CHILD)
            End If

            'Create subkey
            ROOT = "Root/" & UCase("Registry") & "/" & UCase(SubKeyName) & "/" & UCase(ValueName)

            objNode_PARENT = objFile.SelectSingleNode("Root/" & UCase("Registry") & "/" & UCase(SubKeyName))
            objNode = objFile.SelectSingleNode(ROOT)
            If (objNode Is Nothing) Then
                objNode_CHILD = objFile.CreateElement(UCase(ValueName))
                ' Value is converted to text implicitly, so a number like 5 is stored as "5".
                objNode_CHILD.InnerText = Value
                objNode_PARENT.AppendChild(objNode_CHILD)
            Else
                objNode.InnerText = Value
            End If

            objFile.Save(AppStartupPath & "\" & CONFIG_FILE)
            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

#End Region


#Region "NumberFormat"

    ''' <summary>
    ''' Both Nothing and DBNull give an empty string. Any other value gives its ToString.
    ''' </summary>
    Public Function CheckNullString(ByVal objValue As [Object]) As [String]
        CheckNullString = String.Empty
        If objValue IsNot Nothing Then
            If Not IsDBNull(objValue) Then
                CheckNullString = objValue.ToString()
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the named value converted with CStr, so a DWORD value of 1 becomes "1". A binary
    ''' value fails the conversion, and the Catch leaves the result empty. The key is opened
    ''' read-only and closed after the read.
    ''' </summary>
    Public Function GetRegistryKey(Hive As RegistryHive, Key As String, ValueName As String) As String
        GetRegistryKey = String.Empty
        Try
            'Get Key
            Dim RegKey As RegistryKey
            Dim RootKey As RegistryKey = Microsoft.Win32.Registry.ClassesRoot
            Select Case Hive
                Case RegistryHive.ClassesRoot
                    RootKey = Registry.ClassesRoot
                Case RegistryHive.CurrentConfig
                    RootKey = Registry.CurrentConfig
                Case RegistryHive.CurrentUser
                    RootKey = Registry.CurrentUser
                Case RegistryHive.DynData
                    RootKey = Registry.DynData
                Case RegistryHive.LocalMachine
                    RootKey = Registry.LocalMachine
                Case RegistryHive.PerformanceData
                    RootKey = Registry.PerformanceData
                Case RegistryHive.Users
                    RootKey = Registry.Users
            End Select

            RegKey = RootKey.OpenSubKey(Key)

            ' Get Value
            If RegKey IsNot Nothing Then
                GetRegistryKey = CStr(RegKey.GetValue(ValueName))
                RegKey.Close()
            End If
        Catch ex As Exception
            ErrHandle(ex, "GetRegistryKey", "")
        End Try
    End Function

    ''' <summary>
    ''' Reports whether Key can be opened under the hive. The opened key is closed right away. Both
    ''' a missing key and an exception give False.
    ''' </summary>
    Public Function RegistryCheck(Hive As RegistryHive, Key As String) As Boolean

        Dim RegistryCheck_Ret As Boolean = False
        Try
            'get Root Key
            Dim RegKey As RegistryKey
            Dim RootKey As RegistryKey = Microsoft.Win32.Registry.ClassesRoot
            Select Case Hive
                Case RegistryHive.ClassesRoot
                    RootKey = Registry.ClassesRoot
                Case RegistryHive.CurrentConfig
                    RootKey = Registry.CurrentConfig
                Case RegistryHive.CurrentUser
                    RootKey = Registry.CurrentUser
                Case RegistryHive.DynData
                    RootKey = Registry.DynData
                Case RegistryHive.LocalMachine
                    RootKey = Registry.LocalMachine
                Case RegistryHive.PerformanceData
                    RootKey = Registry.PerformanceData
                Case RegistryHive.Users
                    RootKey = Registry.Users
            End Select

            RegKey = RootKey.OpenSubKey(Key)

            'check key
            If RegKey Is Nothing Then
                RegistryCheck_Ret = False
            Else
                RegistryCheck_Ret = True
                RegKey.Close()
            End If
        Catch ex As Exception
            ErrHandle(ex, "RegistryCheck", "")
        End Try
        RegistryCheck = RegistryCheck_Ret
    End Function

    ''' <summary>
    ''' Only numeric values are converted, and any nonzero number becomes True. For example, "2"
    ''' gives True and "0" gives False. Non-numeric text such as "True" fails IsNumeric and gives
    ''' False.
    ''' </summary>
    Public Function CheckNullBoolean(ByVal objValue As [Object]) As Boolean
        CheckNullBoolean = False
        Try
            If objValue IsNot Nothing Then
                If Not IsDBNull(objValue) Then
                    If IsNumeric(objValue) Then
                        CheckNullBoolean = objValue
                    End If
                End If
            End If
        Catch ex As Exception
            ErrHandle(ex, "CheckNullBoolean", "")
        End Try
    End Function

    ''' <summary>
    ''' Nothing, DBNull and non-numeric values give 0. Numeric text such as "12.5" is converted
    ''' implicitly to 12.5.
    ''' </summary>
    Public Function CheckNullNumber(ByVal objValue As [Object]) As [Double]
        CheckNullNumber = 0
        Try
            If objValue IsNot Nothing Then
                If Not IsDBNull(objValue) Then
                    If IsNumeric(objValue) Then
                        CheckNullNumber = objValue
                    End If
                End If
            End If
        Catch ex As Exception
            ErrHandle(ex, "CheckNullNumber", "")
        End Try
    End Function

    ''' <summary>
    ''' Has no separate Nothing check; Nothing fails IsNumeric and gives 0. If the conversion
    ''' throws, the function ends without a Return and gives the Double default of 0.
    ''' </summary>
    Public Function CheckNumber(pr As Object) As Double
        Try
            If IsDBNull(pr) Then
                Return 0
            Else
                If Not IsNumeric(pr) Then
                    Return 0
                Else
                    Return pr
                End If
            End If
        Catch ex As Exception
            ErrHandle(ex, "CheckNumber", "")
        End Try
    End Function

    Public Function CheckNullSetEmpty(pr As Object) As String
        Try
            ' IIf evaluates both arms before choosing, and the Object result is converted to
            ' String on return.
            Return IIf(IsDBNull(pr), "", pr)
        Catch ex As Exception
            ErrHandle(ex, "CheckNullSetEmpty", "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The implicit conversion to Integer rounds half to even, so "2.5" gives 2 and "3.5" gives 4.
    ''' Values outside the Int32 range throw OverflowException, which is caught, leaving 0.
    ''' </summary>
    Public Function CheckNullNumberInt(ByVal objValue As [Object]) As Integer
        CheckNullNumberInt = 0
        Try
            If objValue IsNot Nothing Then
                If Not IsDBNull(objValue) Then
                    If IsNumeric(objValue) Then
                        CheckNullNumberInt = objValue
                    End If
                End If
            End If
        Catch ex As Exception
            ErrHandle(ex, "CheckNullNumberInt", "")
        End Try
    End Function

    ''' <summary>
    ''' Same checks as CheckNullNumber, but converts with CDec to keep decimal precision. Errors are
    ''' reported under the name "CheckNullNumber".
    ''' </summary>
    Public Function CheckNullNumberDecimal(ByVal objValue As [Object]) As Decimal
        CheckNullNumberDecimal = 0
        Try
            If objValue IsNot Nothing Then
                If Not IsDBNull(objValue) Then
                    If IsNumeric(objValue) Then
                        CheckNullNumberDecimal = CDec(objValue)
                    End If
                End If
            End If
        Catch ex As Exception
            ErrHandle(ex, "CheckNullNumber", "")
        End Try
    End Function

    ''' <summary>
    ''' Defaults to 1 instead of 0 and replaces a converted 0 with 1, so Nothing, DBNull,
    ''' non-numeric text and zero all give 1. Negative values pass through unchanged.
    ''' </summary>
    Public Function CheckNullTyGia(ByVal objValue As [Object]) As Decimal
        CheckNullTyGia = 1
        Try
            If objValue IsNot Nothing Then
                If Not IsDBNull(objValue) Then
                    If IsNumeric(objValue) Then
                        CheckNullTyGia = CDec(objValue)
                        CheckNullTyGia = IIf(CheckNullTyGia = 0, 1, CheckNullTyGia)
                    End If
                End If
            End If
        Catch ex As Exception
            ErrHandle(ex, "CheckNullNumber", "")
        End Try
    End Function

#End Region



#Region "Chuyen doi value null"

    ''' <summary>
    ''' OrElse stops at the first test that holds, so a DBNull value never reaches the text
    ''' tests. If a test throws, the function returns an empty string rather than strDefaultValue.
    ''' </summary>
    Public Function CheckNullValueSetDefault(objValue As Object, strDefaultValue As String) As String
        Dim strValueReturn As String = String.Empty
        Try
            ' String.IsNullOrEmpty receives objValue converted to String, so Nothing also returns
            ' strDefaultValue, while a number such as 5 returns "5".
            If IsDBNull(objValue) OrElse String.IsNullOrEmpty(objValue) OrElse (objValue = "") Then
                Return strDefaultValue
            Else
                Return objValue.ToString
            End If
        Catch ex As Exception
            ErrHandle(ex, "CheckNullValueSetDefault", "")
        End Try
        Return strValueReturn
    End Function

#End Region


#Region "Open_file"

    ''' <summary>
    ''' Starts the file or program at path in a normal window. Close only releases this Process
    ''' object; the started process keeps running.
    ''' </summary>
    Public Sub CallProcess(path As String)
        Dim ps As New Process
        Try
            '' 1 file cu the
            ps.StartInfo.FileName = path
            ps.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            ps.Start()
            ps.Close()
        Catch ex As Exception
            ErrHandle(ex, "CallProcess", "")
        End Try
    End Sub

    ''' <summary>
    ''' GetProcessesByName matches the process name without its ".exe" extension. If one Kill
    ''' throws, the loop stops there and the remaining matches are left running.
    ''' </summary>
    Public Sub KillProcess(ByVal name As String)
        Try
            '' 1 file cu the
            Dim curProcess As Process() = Process.GetProcessesByName(name)
            Dim p As Process
            For Each p In curProcess
                p.Kill()
            Next
        Catch ex As Exception
            ErrHandle(ex, "KillProcess", "")
        End Try
    End Sub

#End Region


#Region "Convert Date"
    ''' <summary>
    ''' Finds the offsets of YYYY, MM and DD in the upper-cased format and cuts the same offsets out
    ''' of strDate. For example, format "dd/MM/yyyy" gives offsets 6, 3 and 0, which are rebuilt as
    ''' year-month-day for DateValue. A token missing from the format gives IndexOf -1, and
    ''' Substring then throws to the caller, since there is no Try here.
    ''' </summary>
    Public Function StringToDate(strDate As String, strFormat As String) As DateTime
        Dim strFormatUpper As String
        Dim strDateTo As String
        strFormatUpper = strFormat.ToUpper
        strDateTo = strDate.Substring(strFormatUpper.IndexOf("YYYY"), 4) & "-" & strDate.Substring(strFormatUpper.IndexOf("MM"), 2) & "-" & strDate.Substring(strFormatUpper.IndexOf("DD"), 2)
        StringToDate = DateValue(strDateTo)
    End Function
    ''' <summary>
    ''' Expects a fixed layout of 4-digit year, then month, day, hour, minute and second at offsets
    ''' 0, 4, 6, 8, 10 and 12, so strDate needs at least 14 characters or Substring throws. The
    ''' pieces are rebuilt as "yyyy-MM-dd HH:mm:ss" and parsed with CDate.
    ''' </summary>
    Public Function StringToDateTimeYYYYMMDDHHMMSS(strDate As String) As DateTime
        Dim strDateTo As String
        Dim strFormat As String = MsgDateFormat
        strDateTo = strDate.Substring(0, 4) & "-" & strDate.Substring(4, 2) & "-" & strDate.Substring(6, 2)
        If (strDate.Substring(8, 2) <> "") Then
            strDateTo = strDateTo & " " & strDate.Substring(8, 2)
        Else
            strDateTo = strDateTo & " " & "00"
        End If
        If (strDate.Substring(10, 2) <> "") Then
            strDateTo = strDateTo & ":" & strDate.Substring(10, 2)
        Else
            strDateTo = strDateTo & ":" & "00"
        End If
        ' The seconds pair is trimmed, so two blanks there become "00".
        If (strDate.Substring(12, 2).Trim <> "") Then
            strDateTo = strDateTo & ":" & strDate.Substring(12, 2)
        Else
            strDateTo = strDateTo & ":" & "00"
        End If
        StringToDateTimeYYYYMMDDHHMMSS = CDate(strDateTo)
    End Function
    ''' <summary>
    ''' Uses the same slicing as StringToDateTimeYYYYMMDDHHMMSS but returns the rebuilt "yyyy-MM-dd
    ''' HH:mm:ss" text without parsing it. Seconds that are blank after trimming become "00".
    ''' </summary>
    Public Function StringDateYYYYMMDDHHMMSSToStringDate(strDate As String) As String
        Dim strDateTo As String
        Dim strFormat As String = MsgDateFormat
        strDateTo = strDate.Substring(0, 4) & "-" & strDate.Substring(4, 2) & "-" & strDate.Substring(6, 2)
        If (strDate.Substring(8, 2) <> "") Then
            strDateTo = strDateTo & " " & strDate.Substring(8, 2)
        Else
            strDateTo = strDateTo & " " & "00"
        End If
        If (strDate.Substring(10, 2) <> "") Then
            strDateTo = strDateTo & ":" & strDate.Substring(10, 2)
        Else
            strDateTo = strDateTo & ":" & "00"
        End If
        If (strDate.Substring(12, 2).Trim <> "") Then
            strDateTo = strDateTo & ":" & strDate.Substring(12, 2)
        Else
            strDateTo = strDateTo & ":" & "00"
        End If
        StringDateYYYYMMDDHHMMSSToStringDate = strDateTo
    End Function

    ''' <summary>
    ''' Splits on the first and last separator: the text after the last becomes the year, the text
    ''' between them becomes the month, and the text before the first becomes the day. So
    ''' "dd/mm/yyyy" becomes "yyyy-mm-dd". Single-digit parts are not padded.
    ''' </summary>
    Public Function StrDateDDMMYYYYToStrDateYYYYMMDD(strDate As String) As String
        If strDate.Contains("/") Then
            StrDateDDMMYYYYToStrDateYYYYMMDD = strDate.Substring(strDate.LastIndexOf("/") + 1) & "-" & strDate.Substring(strDate.IndexOf("/") + 1, strDate.LastIndexOf("/") - strDate.IndexOf("/") - 1) & "-" & strDate.Substring(0, strDate.IndexOf("/"))
        ElseIf strDate.Contains("-") Then
            StrDateDDMMYYYYToStrDateYYYYMMDD = strDate.Substring(strDate.LastIndexOf("-") + 1) & "-" & strDate.Substring(strDate.IndexOf("-") + 1, strDate.LastIndexOf("-") - strDate.IndexOf("-") - 1) & "-" & strDate.Substring(0, strDate.IndexOf("-"))
        Else
            ' With neither "/" nor "-", IndexOf returns -1, and Substring(0, -1) throws to the
            ' caller.
            StrDateDDMMYYYYToStrDateYYYYMMDD = strDate.Substring(strDate.LastIndexOf("/") + 1) & "-" & strDate.Substring(strDate.IndexOf("/") + 1, strDate.LastIndexOf("/") - strDate.IndexOf("/") - 1) & "-" & strDate.Substring(0, strDate.IndexOf("/"))
        End If

    End Function

    ''' <summary>
    ''' Same splitting as StrDateDDMMYYYYToStrDateYYYYMMDD, but the part before the first separator
    ''' is placed as the month and the middle part as the day. So "mm/dd/yyyy" becomes "yyyy-mm-dd".
    ''' </summary>
    Public Function StrDateMMDDYYYYToStrDateYYYYMMDD(strDate As String) As String
        If strDate.Contains("/") Then
            StrDateMMDDYYYYToStrDateYYYYMMDD = strDate.Substring(strDate.LastIndexOf("/") + 1) & "-" & strDate.Substring(0, strDate.IndexOf("/")) & "-" & strDate.Substring(strDate.IndexOf("/") + 1, strDate.LastIndexOf("/") - strDate.IndexOf("/") - 1)
        ElseIf strDate.Contains("-") Then
            StrDateMMDDYYYYToStrDateYYYYMMDD = strDate.Substring(strDate.LastIndexOf("-") + 1) & "-" & strDate.Substring(0, strDate.IndexOf("-")) & "-" & strDate.Substring(strDate.IndexOf("-") + 1, strDate.LastIndexOf("-") - strDate.IndexOf("-") - 1)
        Else
            StrDateMMDDYYYYToStrDateYYYYMMDD = strDate.Substring(strDate.LastIndexOf("/") + 1) & "-" & strDate.Substring(0, strDate.IndexOf("/")) & "-" & strDate.Substring(strDate.IndexOf("/") + 1, strDate.LastIndexOf("/") - strDate.IndexOf("/") - 1)
        End If

    End Function

#End Region

#Region "xu ly xml file config "


    ''' <summary>
    ''' Builds the default settings document as a string and saves it to the config path, replacing
    ''' any file already there. Only glbComputerName is inserted from outside; every other value is
    ''' a fixed default or empty.
    ''' </summary>
    Public Sub CreateEinvoiceConfigFile()
        Dim objFile As New Xml.XmlDocument
        Dim sSqlDBSelect As String = ""

        sSqlDBSelect = sSqlDBSelect & "<Root>"
        sSqlDBSelect = sSqlDBSelect & "<BackUp>"
        sSqlDBSelect = sSqlDBSelect & "<KhoangThoiGianBackUp>7</KhoangThoiGianBackUp>"
        sSqlDBSelect = sSqlDBSelect & "<NhacNhoBackUp>1</NhacNhoBackUp>"
        sSqlDBSelect = sSqlDBSelect & "<Directory></Directory>"
        sSqlDBSelect = sSqlDBSelect & "<Date></Date>"
        sSqlDBSelect = sSqlDBSelect & "<DateStartUse></DateStartUse>"
        sSqlDBSelect = sSqlDBSelect & "</BackUp>"
        sSqlDBSelect = sSqlDBSelect & "<Login>"
        sSqlDBSelect = sSqlDBSelect & "<cboMDS>0</cboMDS>"
        sSqlDBSelect = sSqlDBSelect & "<DataBaseName>BRAVOVIAV2</DataBaseName>"
        sSqlDBSelect = sSqlDBSelect & "<DBServerName>" & glbComputerName & "</DBServerName>"
        sSqlDBSelect = sSqlDBSelect & "<gsUserName>Root</gsUserName>"
        sSqlDBSelect = sSqlDBSelect & "<txtDatabasePassword></txtDatabasePassword>"
        sSqlDBSelect = sSqlDBSelect & " <txtFileAccess></txtFileAccess>"
        sSqlDBSelect = sSqlDBSelect & "<UserID>sa</UserID>"
        sSqlDBSelect = sSqlDBSelect & "<VanUserName></VanUserName>"
        sSqlDBSelect = sSqlDBSelect & "</Login>"
        sSqlDBSelect = sSqlDBSelect & "<UserInfo>"
        sSqlDBSelect = sSqlDBSelect & "<IdUserAdminAlteZa>1</IdUserAdminAlteZa>"
        sSqlDBSelect = sSqlDBSelect & "<IdUserQuanLyAlteZa>2</IdUserQuanLyAlteZa>"
        sSqlDBSelect = sSqlDBSelect & "<IdUserThuNganAlteZa>6</IdUserThuNganAlteZa>"
        sSqlDBSelect = sSqlDBSelect & "<DiaChiDNGC></DiaChiDNGC>"
        sSqlDBSelect = sSqlDBSelect & "<DiaChiDNGCCurr></DiaChiDNGCCurr>"
        sSqlDBSelect = sSqlDBSelect & "<DT_NLH></DT_NLH>"
        sSqlDBSelect = sSqlDBSelect & "<DTFAXDNGC></DTFAXDNGC>"
        sSqlDBSelect = sSqlDBSelect & "<DTFAXDNGCCurr></DTFAXDNGCCurr>"
        sSqlDBSelect = sSqlDBSelect & "<EMail></EMail>"
        sSqlDBSelect = sSqlDBSelect & "<Key_MADN></Key_MADN>"
        sSqlDBSelect = sSqlDBSelect & "<Key_MADNCurr></Key_MADNCurr>"
        sSqlDBSelect = sSqlDBSelect & "<Key_TenDN></Key_TenDN>"
        sSqlDBSelect = sSqlDBSelect & "<Key_TenDNCurr></Key_TenDNCurr>"
        sSqlDBSelect = sSqlDBSelect & "<LaDaiLy></LaDaiLy>"
        sSqlDBSelect = sSqlDBSelect & "<NguoiLH></NguoiLH>"
        sSqlDBSelect = sSqlDBSelect & "<Key_SoTKNH></Key_SoTKNH>"
        sSqlDBSelect = sSqlDBSelect & "<Key_TenTKNH></Key_TenTKNH>"
        sSqlDBSelect = sSqlDBSelect & "<Key_TenNH></Key_TenNH>"
        sSqlDBSelect = sSqlDBSelect & "<Key_Log>0</Key_Log>"
        sSqlDBSelect = sSqlDBSelect & "<Key_TrangThai>0</Key_TrangThai>"
        sSqlDBSelect = sSqlDBSelect & "</UserInfo>"
        sSqlDBSelect = sSqlDBSelect & "<Key>"
        sSqlDBSelect = sSqlDBSelect & "<ProductKey></ProductKey>"
        sSqlDBSelect = sSqlDBSelect & "</Key>"
        sSqlDBSelect = sSqlDBSelect & "<DialUp>"
        sSqlDBSelect = sSqlDBSelect & "<IPServer></IPServer>"
        sSqlDBSelect = sSqlDBSelect & "<IPServer_Webservice></IPServer_Webservice>"
        sSqlDBSelect = sSqlDBSelect & "<IsProxy></IsProxy>"
        sSqlDBSelect = sSqlDBSelect & "<ProxyAdd></ProxyAdd>"
        sSqlDBSelect = sSqlDBSelect & "<ProxyPort></ProxyPort>"
        sSqlDBSelect = sSqlDBSelect & "<ProxyUser></ProxyUser>"
        sSqlDBSelect = sSqlDBSelect & "<ProxyPassWord></ProxyPassWord>"
        sSqlDBSelect = sSqlDBSelect & "<TuDongLayIP>1</TuDongLayIP>"
        sSqlDBSelect = sSqlDBSelect & "</DialUp>"
        sSqlDBSelect = sSqlDBSelect & "</Root>"

        ' LoadXml checks that the built text is well formed before anything is written. Nothing
        ' here is caught, so a failure reaches the caller of createFileConfigIfNotExists.
        objFile.LoadXml(sSqlDBSelect)
        objFile.Save(AppStartupPath & "\" & CONFIG_FILE)
    End Sub

    ''' <param name="nameNode">root/.../lastNodeName</param>
    Public Sub WriteToFileConfig(ByVal oXml As System.Xml.XmlDocument, ByVal nameNode As String, ByVal valueNode As String)
        ' When the node already exists, only its text is replaced. Otherwise the last path segment
        ' becomes a new element and the rest of the path names its parent. For example,
        ' "Root/DialUp/IPServer" creates IPServer under Root/DialUp. The document is always saved
        ' to the config path, whichever file oXml was loaded from.
        Try
            Dim parentName, diachi As String
            Dim arr() As String
            Dim child As Xml.XmlNode = oXml.SelectSingleNode(nameNode)
            If child Is Nothing Then
                diachi = nameNode
                arr = Split(diachi, "/")
                nameNode = arr(UBound(arr))
                parentName = Replace(diachi, "/" & nameNode, "")

                child = oXml.CreateNode(Xml.XmlNodeType.Element, nameNode, "")
                child.InnerText = valueNode
                Dim parent As Xml.XmlNode = oXml.SelectSingleNode(parentName)
                ' A missing parent is created only as a direct child of Root, named by the path
                ' with "Root/" removed. A deeper missing path would give a name containing "/",
                ' and CreateNode then throws, which the empty Catch hides.
                If parent Is Nothing Then
                    Dim root As Xml.XmlNode = oXml.SelectSingleNode("Root")
                    parent = oXml.CreateNode(Xml.XmlNodeType.Element, Replace(parentName, "Root/", ""), "")
                    root.AppendChild(parent)
                End If
                parent.AppendChild(child)
                oXml.Save(AppStartupPath & "\" & CONFIG_FILE)
            Else
                child.InnerText = valueNode
                oXml.Save(AppStartupPath & "\" & CONFIG_FILE)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Loads a fresh copy of the config file and hands it to WriteToFileConfig. nameNode is a
    ''' case-sensitive XPath and is not upper-cased here, unlike in RegWriteRegistry, so it must
    ''' match the element names exactly as stored.
    ''' </summary>
    Public Sub writeNodeFileConfig(ByVal nameNode As String, ByVal valueNode As String)
        Try
            Dim objFile As New Xml.XmlDocument
            Dim isFirstConfig As Boolean = False

            createFileConfigIfNotExists(isFirstConfig)

            objFile.XmlResolver = Nothing
            objFile.Load(AppStartupPath & "\" & CONFIG_FILE)
            WriteToFileConfig(objFile, nameNode, valueNode)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns the trimmed text of the node, or Nothing when no node matches. Exceptions such as a
    ''' malformed XPath are rethrown to the caller.
    ''' </summary>
    Public Function readFormFileConfig(ByVal oXml As System.Xml.XmlDocument, ByVal nameNode As String) As String
        Try
            Dim child As Xml.XmlNode = oXml.SelectSingleNode(nameNode)

            If Not child Is Nothing Then
                readFormFileConfig = Trim(child.InnerText)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Reads one node from the config file through readFormFileConfig, creating the file first if
    ''' needed. Any exception becomes "", while a missing node still gives Nothing.
    ''' </summary>
    Public Function readNodeFileConfig(ByVal nameNode As String) As String
        Try
            Dim objFile As New Xml.XmlDocument
            Dim isFirstConfig As Boolean = False

            createFileConfigIfNotExists(isFirstConfig)

            objFile.XmlResolver = Nothing
            objFile.Load(AppStartupPath & "\" & CONFIG_FILE)
            readNodeFileConfig = readFormFileConfig(objFile, nameNode)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Only sets IsFirstConfig to True when it creates the file; it never resets the flag, so
    ''' callers must pass it in as False.
    ''' </summary>
    Public Sub createFileConfigIfNotExists(Optional ByRef IsFirstConfig As Boolean = False)
        If Not FileIO.FileSystem.FileExists(AppStartupPath & "\" & CONFIG_FILE) Then
            IsFirstConfig = True
            CreateEinvoiceConfigFile()
        End If
    End Sub

#End Region

#Region "Encode XML"

    ''' <summary>
    ''' Both DBNull and Nothing give "". The ampersand is replaced first so the entities added
    ''' afterwards are not escaped again; for example, "a&lt;b &amp; 'c'" becomes "a&amp;lt;b
    ''' &amp;amp; &amp;apos;c&amp;apos;".
    ''' </summary>
    Public Function ConvertXMLData(obj As Object) As String
        If obj Is DBNull.Value Then Return ""
        If obj Is Nothing Then Return ""
        Dim s As String = obj.ToString()
        s = s.Replace("&", "&amp;")
        s = s.Replace(">", "&gt;")
        s = s.Replace("<", "&lt;")
        s = s.Replace("'", "&apos;")
        s = s.Replace("""", "&quot;")
        Return s
    End Function

#End Region

End Class
