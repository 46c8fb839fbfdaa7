' Shared helpers on clsMyAppParent cover user-facing messages, font adaptation, control lookup,
' registry and XML settings, and system parameters kept in SQL tables. Each message box builds one
' of three dialog forms and passes it through SetFontTitleForm. It then shows the form modally and
' returns the dialog's ResultMessage after it closes. CheckFont reads the desktop caption and
' status fonts from the registry and sets global flags, which SetFontTitleForm, SetToolTipFont and
' SetToolTipFontControl read to decide whether to convert text, so those calls reflect the current
' fonts only after CheckFont has run. The SYSPARA readers and writers open a filtered dataset
' through SQLOpenDataSet, read, edit or add its first row, and write it back with
' SQLUpdateDataset, while the RowUpdated handlers copy generated keys back into inserted rows.
Imports System
Imports System.Xml
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Text
Imports Microsoft.Win32

Partial Public Class clsMyAppParent

    '----- Các biến cho việc cấp nhật update cho chương trình ------
    '-------------------------------------------------------------


    Function XMLData(ByVal strValue As String, _
        Optional ByVal enumDataType As MyDataType = MyDataType.StringType) As String
        ' Escapes or validates one value for an XML message according to its data type; every path
        ' that rejects the input leaves this empty string as the result, so a non-numeric number
        ' or an invalid date yields "".
        XMLData = String.Empty
        Select Case enumDataType
            Case MyDataType.StringType
                If Len(strValue) > 0 Then
                    ' Text is trimmed, and & is replaced before > and < because replacing it later
                    ' would turn the &gt; and &lt; just added into &amp;gt; and &amp;lt;. For
                    ' example " a<b & c " becomes "a&lt;b &amp; c".
                    XMLData = Trim(strValue)
                    XMLData = Replace(XMLData, "&", "&amp;")


                    XMLData = Replace(XMLData, ">", "&gt;")
                    XMLData = Replace(XMLData, "<", "&lt;")
                    XMLData = XMLData
                End If
            Case MyDataType.NumericType
                ' Both numeric types pass the string through exactly as given, without
                ' reformatting, when IsNumeric accepts it.
                If IsNumeric(strValue) Then
                    XMLData = strValue
                End If
            Case MyDataType.DateType
                If IsDate(strValue) Then
                    ' A valid date is rewritten by StringToDate in the MsgDateFormat layout.
                    XMLData = StringToDate(strValue, MsgDateFormat)
                End If
            Case MyDataType.NumericType0
                If IsNumeric(strValue) Then
                    XMLData = strValue
                End If
            Case Else

                ' Any other type returns the input untouched, without trimming or escaping.
                XMLData = strValue
        End Select
    End Function
    ''' <summary>
    ''' Shows either the POS-style dialog or the standard one depending on isPOS; in both branches
    ''' the dialog is configured, given the title-font treatment and shown modally, and its
    ''' ResultMessage is returned once it closes.
    ''' </summary>
    Public Function MsgBoxHybird(ByVal strMessage As String, Optional ByVal isPOS As Boolean = False, Optional ByVal lngStyleMessage As Long = 0, Optional btnDefault As Long = 0) As Long
        If isPOS Then
            Dim x As New frmMsgBoxPOS

            x.Message = strMessage
            x.StyleMessage = lngStyleMessage
            x.DefaultCommand = btnDefault

            SetFontTitleForm(x, False)
            x.ShowDialog()
            Return x.ResultMessage
        Else
            Dim x As New frmMsgBox
            x.Message = strMessage
            x.StyleMessage = lngStyleMessage
            x.DefaultCommand = btnDefault

            SetFontTitleForm(x, False)
            x.ShowDialog()
            Return x.ResultMessage
        End If

    End Function

    ''' <summary>
    ''' Standard dialog; lngStyleMessage and btnDefault are handed to the form as they are, so which
    ''' buttons appear and which one has focus is decided by frmMsgBox.
    ''' </summary>
    Public Function MsgBox(ByVal strMessage As String, Optional ByVal lngStyleMessage As Long = 0, _
                Optional ByVal isWarning As Boolean = False, Optional btnDefault As Long = 0) As Long
        Dim x As New frmMsgBox
        x.Message = strMessage
        x.StyleMessage = lngStyleMessage
        x.DefaultCommand = btnDefault

        SetFontTitleForm(x, False)
        x.ShowDialog()
        Return x.ResultMessage
    End Function
    Public Function MsgBoxTooltip(ByVal strMessage As String, Optional ByVal lngStyleMessage As Long = 0, _
                Optional ByVal strNextStep As String = "", _
                Optional ByVal isSuccessOrWarning As Boolean = True, _
                Optional btnDefault As Long = 0) As Long
        'alert with message tooltip
        Dim x As New frmMsgBoxTooltip
        ' Besides the message, the tooltip dialog receives the next-step text and the
        ' success-or-warning flag, which defaults to True.
        x.Message = strMessage
        x.MessageNextStep = strNextStep
        x.StyleMessage = lngStyleMessage
        x.IsSuccessOrWarning = isSuccessOrWarning
        x.DefaultCommand = btnDefault

        SetFontTitleForm(x, False)
        x.ShowDialog()
        Return x.ResultMessage
    End Function
    Public Function MsgBoxPOS(ByVal strMessage As String, _
            ByVal lngStyleMessage As Long, _
            Optional btnDefault As Long = 0) As Long
        ' Unlike the other dialog helpers, lngStyleMessage is required here.
        Dim x As New frmMsgBoxPOS
        x.Message = strMessage
        x.StyleMessage = lngStyleMessage
        x.DefaultCommand = btnDefault
        SetFontTitleForm(x, False)
        x.ShowDialog()
        Return x.ResultMessage
    End Function

    ''' <summary>
    ''' Reads the caption font and the status-bar font from the current user's desktop metrics,
    ''' decodes the binary registry values to text, and sets the global flags for form titles and
    ''' tooltips from the font names found.
    ''' </summary>
    Sub CheckFont()
        Dim strFont As String
        strFont = RegReadRegistry_Binary(Microsoft.Win32.RegistryHive.CurrentUser, "Control Panel\Desktop\WindowMetrics", "CaptionFont")
        strFont = ConvertHex2ASCII(strFont)
        strFont = strFont.ToUpper

        ' IndexOf > 0 only counts a name found after the first character, so a decoded string that
        ' begins with the font name falls through to Else. Only the Trebuchet MS branch sets the
        ' TCVN3 flag and only Else clears it, so the other matches leave that flag as it was.
        If strFont.IndexOf("TAHOMA") > 0 Then
            glbIsFontUnicode_FormTitle = True

        ElseIf strFont.IndexOf("TIMES NEW ROMAN") > 0 Then
            glbIsFontUnicode_FormTitle = True
        ElseIf strFont.IndexOf("ARIAL") > 0 Then
            glbIsFontUnicode_FormTitle = True
        ElseIf strFont.IndexOf("MICROSOFT SAN") > 0 Then
            glbIsFontUnicode_FormTitle = True
        ElseIf strFont.IndexOf("SEGOE UI") > 0 Then
            glbIsFontUnicode_FormTitle = True
        ElseIf strFont.IndexOf("TREBUCHET MS") > 0 Then
            glbIsFontUnicodeTCVN3_FormTitle = True
            glbIsFontUnicode_FormTitle = True
        Else
            glbIsFontUnicode_FormTitle = False
            glbIsFontUnicodeTCVN3_FormTitle = False
        End If

        strFont = RegReadRegistry_Binary(Microsoft.Win32.RegistryHive.CurrentUser, "Control Panel\Desktop\WindowMetrics", "StatusFont")
        strFont = ConvertHex2ASCII(strFont)
        strFont = strFont.ToUpper
        If strFont.IndexOf("TAHOMA") > 0 Then
            glbIsFontUnicode_ToolTip = True

        ElseIf strFont.IndexOf("TIMES NEW ROMAN") > 0 Then
            glbIsFontUnicode_ToolTip = True
        ElseIf strFont.IndexOf("ARIAL") > 0 Then
            glbIsFontUnicode_ToolTip = True
        ElseIf strFont.IndexOf("MICROSOFT SAN") > 0 Then
            glbIsFontUnicode_ToolTip = True
        ElseIf strFont.IndexOf("SEGOE UI") > 0 Then
            glbIsFontUnicode_ToolTip = True
        ElseIf strFont.IndexOf("MS SANS SERIF") > 0 Then
            ' MS Sans Serif as status font counts as Unicode-capable unless the OS name contains
            ' "WINDOWS XP" past its first character.
            If My.Computer.Info.OSFullName.ToUpper().IndexOf("WINDOWS XP") > 0 Then
                glbIsFontUnicode_ToolTip = False
            Else
                glbIsFontUnicode_ToolTip = True
            End If
        ElseIf strFont.IndexOf("TREBUCHET MS") > 0 Then
            glbIsFontUnicodeTCVN3_ToolTip = True
            glbIsFontUnicode_ToolTip = True
        Else
            glbIsFontUnicode_ToolTip = False
            glbIsFontUnicodeTCVN3_ToolTip = False
        End If
    End Sub
    ''' <summary>
    ''' Adjusts a form's title to the title font detected by CheckFont: converted to TCVN when the
    ''' font is not Unicode, or reduced to unsigned text when both Unicode and TCVN3 flags are set.
    ''' </summary>
    Public Sub SetFontTitleForm(ByVal frm As System.Windows.Forms.Form, Optional ByVal isTitleChange As Boolean = False)
        ' Any exception is swallowed, so a failed title conversion never stops the caller from
        ' showing the form.
        Try
            If Not glbIsFontUnicode_FormTitle Then 'nếu font form title không phải là unicode
                ' These dialog forms have their current title converted on every call, with no
                ' caching.
                If frm.Name = "frmHoiDeTiepTuc" Or _
                    frm.Name = "frmMsgBox" Or _
                    frm.Name = "frmShowMessage" Or _
                    frm.Name = "frmSendError" Or _
                    frm.Name = "frmErrHandle" Then

                    frm.Text = ConvertFontUnicode2TCVN(frm.Text)
                Else
                    ' Other forms are converted once, and the converted title is stored in ArrForm
                    ' under the form's name; later forms with the same name take the stored title
                    ' instead of converting their own Text again.
                    If Not ArrForm.Contains(frm.Name) Then
                        frm.Text = ConvertFontUnicode2TCVN(frm.Text)
                        ArrForm.Add(frm.Text, frm.Name)
                    ElseIf ArrForm.Contains(frm.Name) Then
                        frm.Text = ArrForm.Item(frm.Name).ToString
                    End If
                End If

            End If
            ' This block and the one above never both run, since the first needs the Unicode flag
            ' off.
            If glbIsFontUnicode_FormTitle And glbIsFontUnicodeTCVN3_FormTitle Then
                'nếu font form title unicode nhưng font .net đang để là TVCN
                frm.Text = ConvertFontUnicode2Unsigned(frm.Text)
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Only top-level controls of the form are examined, and the type name must equal
    ''' "System.Windows.Forms.ToolStrip" exactly, so derived strips such as MenuStrip or
    ''' StatusStrip, and strips nested inside panels, are left unchanged.
    ''' </summary>
    Public Sub SetToolTipFont(ByVal frm As System.Windows.Forms.Form)
        If Not glbIsFontUnicode_ToolTip Then 'nếu font tooltip không phải unicode
            'chuyển toàn bộ tooltip text sang tcvn
            Dim strType As String
            Dim i As Int32
            For Each ctl As Object In frm.Controls
                strType = ctl.GetType.ToString
                If strType = "System.Windows.Forms.ToolStrip" Then
                    ' ctl is an Object, so Items and ToolTipText are resolved by late binding at
                    ' run time.
                    For i = 0 To ctl.items.count - 1
                        ctl.items(i).toolTipText = ConvertFontUnicode2TCVN(ctl.items(i).tooltiptext)
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Appends controls depth-first, each parent before its children; controlList is only appended
    ''' to, so entries already in it stay.
    ''' </summary>
    Public Sub AddControlInForm(ByVal ctrlCollection As Windows.Forms.Control.ControlCollection, ByRef controlList As List(Of Object))
        For Each ctrl As Control In ctrlCollection
            controlList.Add(ctrl)
            If ctrl.HasChildren Then
                AddControlInForm(ctrl.Controls, controlList)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Flattens the whole control tree, then scans all of it without stopping at a match, so when
    ''' several controls share the name the last one in depth-first order is returned; no match or
    ''' any exception gives Nothing.
    ''' </summary>
    Public Function FindControlInForm(ByVal ctrlCollection As Windows.Forms.Control.ControlCollection, ByVal controlName As String) As Object
        Dim allControls As New List(Of Object)
        Try
            AddControlInForm(ctrlCollection, allControls)

            Dim foundControl As Control = Nothing
            For Each ctrl As Control In allControls
                If ctrl.Name = controlName Then
                    foundControl = ctrl
                End If
            Next

            Return foundControl
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Sets one control's tooltip, converting the text to TCVN when the tooltip-font flag says the
    ''' font is not Unicode.
    ''' </summary>
    Sub SetToolTipFontControl(ByVal ttp As ToolTip, ByVal ctl As Control, ByVal strTitle As String)
        If Not glbIsFontUnicode_ToolTip Then
            ttp.SetToolTip(ctl, ConvertFontUnicode2TCVN(strTitle))
        Else
            ttp.SetToolTip(ctl, strTitle)
        End If

    End Sub

    ''' <summary>
    ''' Decodes a hex dump into characters: every "00" substring and every space is removed first,
    ''' then each remaining pair of hex digits becomes one character through Chr. For example "54 00
    ''' 61 00" becomes "5461", read as &amp;h54 and &amp;h61, giving "Ta".
    ''' </summary>
    Private Function ConvertHex2ASCII(ByVal hexValue As String) As String
        Dim strHex As String
        Dim strHexCode As String
        Dim i As Int32
        strHex = hexValue

        strHex = strHex.Replace("00", "")
        strHex = strHex.Replace(" ", "")


        ConvertHex2ASCII = ""


        'Đọc từng cặp giá trị của chuỗi Hex Code
        For i = 1 To Len(strHex) Step 2
            ' Mid is 1-based, so i runs 1, 3, 5 and so on; an odd-length string leaves a final
            ' single digit that is read on its own.
            strHexCode = Mid(strHex, i, 2)
            'Cộng dồn chuỗi ký tự dược chuyển sang mã Ascii
            ConvertHex2ASCII = ConvertHex2ASCII & Chr(CInt(Val("&h" & strHexCode)))
        Next
    End Function

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a single-quoted T-SQL literal; "it's"
    ''' becomes "it''s".
    ''' </summary>
    Private Function SqlLiteral(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

    ''' <summary>
    ''' RowUpdated handler that copies a new identity value into an inserted row; deleted and
    ''' modified rows return at once, so only rows still marked as added reach the query.
    ''' </summary>
    Private Sub SQLAdapterRowUpdatedGetID(ByVal sender As Object, ByVal e As SqlRowUpdatedEventArgs)
        If e.Row.RowState = DataRowState.Deleted OrElse e.Row.RowState = DataRowState.Modified Then
            Return
        End If
        Dim TimeStart As Date = Date.Now

        ' The query runs on the insert's own connection and transaction, so SELECT @@IDENTITY
        ' reads the value produced in that session.
        Dim cmdID As New SqlCommand("Select @@IDENTITY", e.Command.Connection)
        cmdID.Transaction = e.Command.Transaction
        ' The value goes into the column named after the table plus "ID", for table "Orders" the
        ' column "OrdersID"; AcceptChanges then marks the row unchanged so the written key is not
        ' treated as a pending edit.
        e.Row(e.Row.Table.TableName & "ID") = cmdID.ExecuteScalar
        e.Row.AcceptChanges()
        cmdID.Dispose()

        Dim TimeEnd As Date = Date.Now
        Dim ex As TimeSpan = TimeEnd - TimeStart
        Dim TotalSeconds As Double = ex.TotalSeconds
        ' The lookup is logged through LogDBSql only when glbGhiLogDB is 1 and the elapsed seconds
        ' exceed glbThoiGianGhiLogDB; CLng rounds the seconds, so 2.6 s is logged as 3.
        If glbGhiLogDB = 1 Then
            If TotalSeconds > glbThoiGianGhiLogDB Then
                LogDBSql(TimeStart, CLng(TotalSeconds), cmdID.CommandText)
            End If
        End If
    End Sub
    Private Sub MISA_SQLAdapterRowUpdatedGetID(ByVal sender As Object, ByVal e As SqlRowUpdatedEventArgs)
        If e.Row.RowState = DataRowState.Deleted OrElse e.Row.RowState = DataRowState.Modified Then
            Return
        End If
        Dim TimeStart As Date = Date.Now
        ' Same steps as SQLAdapterRowUpdatedGetID, except that the identity query is built on
        ' Misa_glbConn while still taking the transaction of the adapter's command.
        Dim cmdID As New SqlCommand("Select @@IDENTITY", CType(Misa_glbConn, SqlConnection))
        cmdID.Transaction = e.Command.Transaction
        e.Row(e.Row.Table.TableName & "ID") = cmdID.ExecuteScalar
        e.Row.AcceptChanges()
        cmdID.Dispose()
        Dim TimeEnd As Date = Date.Now
        Dim ex As TimeSpan = TimeEnd - TimeStart
        Dim TotalSeconds As Double = ex.TotalSeconds
        If glbGhiLogDB = 1 Then
            If TotalSeconds > glbThoiGianGhiLogDB Then
                LogDBSql(TimeStart, CLng(TotalSeconds), cmdID.CommandText)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Unlike the other handlers, this one also runs for modified rows; only deleted rows are
    ''' skipped. It needs a GUID_&lt;table&gt;
    ''' column that holds a value unique within the table.
    ''' </summary>
    Private Sub SQLAdapterRowUpdatedGetIDByGuid(ByVal sender As Object, ByVal e As SqlRowUpdatedEventArgs)
        If e.Row.RowState = DataRowState.Deleted Then
            Return
        End If
        Dim TimeStart As Date = Date.Now

        ' The GUID comes from the column GUID_ plus the table name and is quoted through
        ' SqlLiteral; for table "Orders" the query reads select OrdersID from Orders where
        ' GUID_Orders='<value>'.
        Dim strGuid As String = CheckNullString(e.Row("GUID_" & e.Row.Table.TableName))
        Dim strCmdGetID As String = String.Format("select {0}ID from {0} where GUID_{0}='{1}'", e.Row.Table.TableName, SqlLiteral(strGuid))
        Dim cmdID As New SqlCommand(strCmdGetID, e.Command.Connection)
        cmdID.Transaction = e.Command.Transaction
        ' As in the other handlers, the key is written to the table-plus-ID column, and
        ' AcceptChanges clears the row's pending state.
        e.Row(e.Row.Table.TableName & "ID") = cmdID.ExecuteScalar
        e.Row.AcceptChanges()
        cmdID.Dispose()
        Dim TimeEnd As Date = Date.Now
        Dim ex As TimeSpan = TimeEnd - TimeStart
        Dim TotalSeconds As Double = ex.TotalSeconds
        If glbGhiLogDB = 1 Then
            If TotalSeconds > glbThoiGianGhiLogDB Then
                LogDBSql(TimeStart, CLng(TotalSeconds), cmdID.CommandText)
            End If
        End If
    End Sub

#Region " Registry "


    Public Sub SaveSetHLM(ByVal AppName As String, ByVal Section As String, ByVal Key As String, ByVal Value As Object)
        ' Writes under HKEY_LOCAL_MACHINE at Software\EVTARO\<AppName>\<Section>, creating the key
        ' when needed; the value is stored as its CStr text, so a number is saved as a string.
        RegWriteRegistryWin(RegistryHive.LocalMachine, "Software\EVTARO\" & AppName & "\" & Section, Key, CStr(Value))
    End Sub
    Public Function GetSetHLM(ByVal sAppName As String, ByVal sSection As String, ByVal sKey As String, Optional ByVal sDefault As String = "") As String
        GetSetHLM = RegReadRegistryWin(RegistryHive.LocalMachine, "Software\EVTARO\" & sAppName & "\" & sSection, sKey)
        ' A missing key, missing value, empty value or read error all come back as "", and each of
        ' these is replaced by sDefault.
        If GetSetHLM = "" Then GetSetHLM = sDefault

    End Function

    Public Sub SaveSetHLU(ByVal AppName As String, ByVal Section As String, ByVal Key As String, ByVal Value As Object)
        ' Same as SaveSetHLM but under the current user's hive.
        RegWriteRegistryWin(RegistryHive.CurrentUser, "Software\EVTARO\" & AppName & "\" & Section, Key, CStr(Value))
    End Sub
    Public Function GetSetHLU(ByVal sAppName As String, ByVal sSection As String, _
                              ByVal sKey As String, _
                              Optional ByVal sDefault As String = "") As String
        ' Mirrors GetSetHLM under HKEY_CURRENT_USER, with "" replaced by sDefault.
        GetSetHLU = RegReadRegistryWin(RegistryHive.CurrentUser, "Software\EVTARO\" & sAppName & "\" & sSection, sKey)
        If GetSetHLU = "" Then GetSetHLU = sDefault
    End Function

    Public Function GetSetHLU_XML(ByVal sAppName As String, ByVal sSection As String, _
                              ByVal sKey As String, _
                              Optional ByVal sDefault As String = "") As String

        ' Only sKey is used; sAppName and sSection play no part, and the value is read from the
        ' XML config file in the startup folder at the node CONFIG_NODE_ECUSVAR plus sKey.
        Dim RetVal As String
        Dim configDoc = New System.Xml.XmlDocument
        Dim configFileExists As Boolean = False
        ' createFileConfigIfNotExists is called before Load, which reads the file from
        ' AppStartupPath; the document is reloaded from disk on every call.
        createFileConfigIfNotExists(configFileExists)
        configDoc.Load(AppStartupPath & "\" & CONFIG_FILE)
        RetVal = readFormFileConfig(configDoc, CONFIG_NODE_ECUSVAR & sKey)
        ' An empty result is replaced by sDefault, and the key with the returned value is written
        ' through LogData.
        If RetVal = "" Then RetVal = sDefault
        LogData(CONFIG_NODE_ECUSVAR & sKey, RetVal, "GetSetHLU_XML")
        Return RetVal
    End Function

    ''' <summary>
    ''' Maps the hive to its root key, opens the subkey read-only and returns the value as text; a
    ''' hive matching no case keeps the ClassesRoot start value, and a missing subkey or value gives
    ''' "" because CStr of Nothing is "".
    ''' </summary>
    Public Function RegReadRegistryWin(ByVal Hive As RegistryHive, ByVal SubKeyName As String, ByVal ValueName As String) As String
        Try
            Dim ParentKey As RegistryKey = Registry.ClassesRoot
            Dim SubKey As RegistryKey
            Dim strValue As String = ""
            Select Case Hive
                Case RegistryHive.ClassesRoot
                    ParentKey = Registry.ClassesRoot
                Case RegistryHive.CurrentConfig
                    ParentKey = Registry.CurrentConfig
                Case RegistryHive.CurrentUser
                    ParentKey = Registry.CurrentUser
                Case RegistryHive.DynData
                    ParentKey = Registry.DynData
                Case RegistryHive.LocalMachine
                    ParentKey = Registry.LocalMachine
                Case RegistryHive.PerformanceData
                    ParentKey = Registry.PerformanceData
                Case RegistryHive.Users
                    ParentKey = Registry.Users
            End Select
            SubKey = ParentKey.OpenSubKey(SubKeyName)
            If SubKey IsNot Nothing Then
                strValue = CStr(SubKey.GetValue(ValueName))
                SubKey.Close()
            End If
            Return strValue
        Catch ex As Exception
            ' The error is reported through ErrHandle inside its own Try, so a failure while
            ' reporting cannot escape; the caller then gets "".
            Try
                ErrHandle(ex, "RegReadRegistryWin", "")
            Catch ex1 As Exception
            End Try
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Opens the subkey for writing, creating it if absent, and sets the value; returns True on
    ''' success, or False after reporting any exception through ErrHandle.
    ''' </summary>
    Public Function RegWriteRegistryWin(ByVal ParentKeyHive As RegistryHive, ByVal SubKeyName As String, ByVal ValueName As String, ByVal Value As Object) As Boolean
        ' SubKey is declared outside the Try so the Finally block can close whatever key was
        ' opened or created, on success and on failure.
        Dim SubKey As RegistryKey
        Dim ParentKey As RegistryKey = Registry.ClassesRoot
        Try
            Dim bResult As Boolean
            Select Case ParentKeyHive
                Case RegistryHive.ClassesRoot
                    ParentKey = Registry.ClassesRoot
                Case RegistryHive.CurrentConfig
                    ParentKey = Registry.CurrentConfig
                Case RegistryHive.CurrentUser
                    ParentKey = Registry.CurrentUser
                Case RegistryHive.DynData
                    ParentKey = Registry.DynData
                Case RegistryHive.LocalMachine
                    ParentKey = Registry.LocalMachine
                Case RegistryHive.PerformanceData
                    ParentKey = Registry.PerformanceData
                Case RegistryHive.Users
                    ParentKey = Registry.Users
            End Select
            SubKey = ParentKey.OpenSubKey(SubKeyName, True)
            If SubKey Is Nothing Then SubKey = ParentKey.CreateSubKey(SubKeyName)
            SubKey.SetValue(ValueName, Value)
            bResult = True
            Return bResult
        Catch ex As Exception
            Try
                ErrHandle(ex, "RegWriteRegistryWin", "")
            Catch ex1 As Exception
            End Try
            Return False
        Finally
            If SubKey IsNot Nothing Then SubKey.Close()
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Rebuilds indexes by running the ReIndexAll stored procedure on glbConn, then tells the user
    ''' it finished; any error goes to ErrHandle.
    ''' </summary>
    Public Sub ToiUuCSDL(Optional ByVal cmdTimeOut As Int32 = 60)
        ' The TimeOut setting from the XML config overrides cmdTimeOut only when it reads as a
        ' number above 0; a stored 300 gives a 300-second timeout, while anything reading as 0 or
        ' less keeps the argument, 60 by default.
        Dim commandTimeOutAgruments As Int64 = CLng(CheckNullNumber(GetSetHLU_XML(APP_NAME, Reg_Key_UserInfo, "TimeOut", "")))
        If commandTimeOutAgruments > 0 Then cmdTimeOut = CInt(commandTimeOutAgruments)

        Dim cmd As New SqlCommand()

        Try

            cmd = glbConn.CreateCommand()
            cmd.CommandText = "ReIndexAll"
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = cmdTimeOut
            cmd.ExecuteNonQuery()
            MsgBox("Đã thực hiện xong")
        Catch ex As Exception
            ErrHandle(ex, "ToiUuCSDL", "")

        End Try

    End Sub
    ''' <summary>
    ''' Reads one per-user parameter for glbUser and unit Key_MADN, where rows with no unit also
    ''' match.
    ''' </summary>
    Public Function GetSYSPARA_User_Setting(ByVal PARA_NAME As String) As String
        Dim ds As DataSet
        Dim ds1 As DataSet
        ' The sys.tables check comes first; when SYSPARA_USER does not exist the result is "0",
        ' while an existing table with no matching row gives "".
        ds1 = SQLOpenDataSet("select 1 from sys.tables where name ='SYSPARA_USER'", "SYSPARA_USER", 60)
        'Đọc ra các giá trị các tham số hê thống (System Parameter table data)
        If ds1.Tables(0).Rows.Count > 0 Then

            ' No ORDER BY is given, so when both a unit row and a row with null MA_DV match, which
            ' one lands in Rows(0) is left to the server.
            ds = SQLOpenDataSet("SELECT PARA_VALUE FROM  SYSPARA_USER WHERE UserName='" & SqlLiteral(glbUser) & "' And PARA_NAME='" & SqlLiteral(PARA_NAME) & "' AND (MA_DV = '" & SqlLiteral(Key_MADN) & "' Or MA_DV is null)", "SYSPARA", 60)
            If ds.Tables(0).Rows.Count = 0 Then
                GetSYSPARA_User_Setting = ""
                LogData(PARA_NAME, "", "GetSYSPARA_User_Setting")
            Else
                GetSYSPARA_User_Setting = CheckNullString(ds.Tables(0).Rows(0)("PARA_VALUE"))
                LogData(PARA_NAME, GetSYSPARA_User_Setting, "GetSYSPARA_User_Setting")
            End If
            ds = Nothing
        Else
            GetSYSPARA_User_Setting = "0"
        End If

    End Function
    ''' <summary>
    ''' Saves one per-user parameter: nothing happens when SYSPARA_USER is missing or the query
    ''' returns Nothing; otherwise the first matching row is updated, or a new row is added when
    ''' none matches.
    ''' </summary>
    Public Sub SetSYSPARA_User_Setting(ByVal PARA_NAME As String, ByVal PARA_VALUE As String)
        Dim ds As DataSet
        Dim ds1 As DataSet
        ds1 = SQLOpenDataSet("select 1 from sys.tables where name ='SYSPARA_USER'", "SYSPARA_USER", 60)
        If ds1.Tables(0).Rows.Count > 0 Then

            ds = SQLOpenDataSet("SELECT * FROM  SYSPARA_USER WHERE UserName='" & SqlLiteral(glbUser) & "' And PARA_NAME='" & SqlLiteral(PARA_NAME) & "' AND (MA_DV = '" & SqlLiteral(Key_MADN) & "' Or MA_DV is null)", "SYSPARA", 60)

            If ds Is Nothing Then Exit Sub

            If ds.Tables(0).Rows.Count = 0 Then
                'nếu là chưa có trong csdl thì thêm mới
                ds.Tables(0).Rows.Add()
                ds.Tables(0).Rows(0)("PARA_NAME") = PARA_NAME
            End If

            ' Value, unit and user are set on every save, so a matched row whose MA_DV was null is
            ' stamped with the current Key_MADN.
            ds.Tables(0).Rows(0)("PARA_VALUE") = PARA_VALUE
            ds.Tables(0).Rows(0)("MA_DV") = Key_MADN
            ds.Tables(0).Rows(0)("UserName") = glbUser
            ' The edited dataset is passed to SQLUpdateDataset together with a select on user and
            ' parameter name for writing back.
            SQLUpdateDataset("SELECT * FROM  SYSPARA_USER WHERE UserName='" & SqlLiteral(glbUser) & "' And PARA_NAME='" & SqlLiteral(PARA_NAME) & "'  ", "SYSPARA", ds)
            ds = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Reads the text value of a global parameter by Code from the first matching SYSPARA row, with
    ''' no unit filter.
    ''' </summary>
    Public Function GetSYSPARA_String(ByVal strCode As String) As String
        Dim ds As DataSet
        'Đọc ra các giá trị các tham số hê thống (System Parameter table data)
        ds = SQLOpenDataSet("SELECT * FROM  SYSPARA WHERE Code='" & SqlLiteral(strCode) & "' ", "SYSPARA", 60)

        If ds.Tables(0).Rows.Count = 0 Then
            GetSYSPARA_String = ""
        Else
            ' A DBNull value gives "", as in the ByDN readers.
            GetSYSPARA_String = CheckNullString(ds.Tables(0).Rows(0)("ECUSString"))
        End If
        ds = Nothing

    End Function
    ''' <summary>
    ''' Inserts or updates the ECUSString of the SYSPARA row with this Code; when several rows share
    ''' the Code, only the first one returned is changed.
    ''' </summary>
    Public Sub SetSYSPARA_String(ByVal strCode As String, ByVal stringValue As String)
        Dim ds As DataSet

        ds = SQLOpenDataSet("SELECT * FROM  SYSPARA WHERE Code='" & SqlLiteral(strCode) & "' ", "SYSPARA", 60)

        If ds.Tables(0).Rows.Count = 0 Then
            'nếu là chưa có trong csdl thì thêm mới
            ds.Tables(0).Rows.Add()
            ds.Tables(0).Rows(0)("Code") = strCode

        End If

        ds.Tables(0).Rows(0)("ECUSString") = stringValue

        SQLUpdateDataset("SELECT * FROM  SYSPARA WHERE Code='" & SqlLiteral(strCode) & "' ", "SYSPARA", ds)
        ds = Nothing

    End Sub


    ''' <summary>
    ''' Numeric counterpart of GetSYSPARA_String, reading the ECUSNumber column.
    ''' </summary>
    Public Function GetSYSPARA_Number(ByVal strCode As String) As Double
        Dim ds As DataSet
        'Đọc ra các giá trị các tham số hê thống (System Parameter table data)
        ds = SQLOpenDataSet("SELECT * FROM  SYSPARA WHERE Code='" & SqlLiteral(strCode) & "' ", "SYSPARA", 60)

        If ds.Tables(0).Rows.Count = 0 Then
            GetSYSPARA_Number = 0
        Else
            ' A missing row gives 0, and a row holding DBNull is read through CheckNullNumber.
            GetSYSPARA_Number = CheckNullNumber(ds.Tables(0).Rows(0)("ECUSNumber"))
        End If
        ds = Nothing

    End Function

    ''' <summary>
    ''' The value arrives as a string and is assigned straight to ECUSNumber, so turning it into the
    ''' column's type is left to the DataRow.
    ''' </summary>
    Public Sub SetSYSPARA_Number(ByVal strCode As String, ByVal stringValue As String)
        Dim ds As DataSet

        ds = SQLOpenDataSet("SELECT * FROM  SYSPARA WHERE Code='" & SqlLiteral(strCode) & "' ", "SYSPARA", 60)

        If ds.Tables(0).Rows.Count = 0 Then
            'nếu là chưa có trong csdl thì thêm mới
            ds.Tables(0).Rows.Add()
            ds.Tables(0).Rows(0)("Code") = strCode
        End If

        ds.Tables(0).Rows(0)("ECUSNumber") = stringValue
        SQLUpdateDataset("SELECT * FROM  SYSPARA WHERE Code='" & SqlLiteral(strCode) & "' ", "SYSPARA", ds)
        ds = Nothing

    End Sub

    ''' <summary>
    ''' Reads a parameter for the current unit, where rows with null MA_DV also match; a dataset of
    ''' Nothing is treated like no rows, and the value found, or "", is logged.
    ''' </summary>
    Public Function GetSYSPARA_String_ByDN(ByVal strCode As String) As String
        Dim ds As DataSet
        Dim count As Int32 = 0
        'Đọc ra các giá trị các tham số hê thống (System Parameter table data)
        ds = SQLOpenDataSet("SELECT * FROM  SYSPARA WHERE Code='" & SqlLiteral(strCode) & "' AND (MA_DV = '" & SqlLiteral(Key_MADN) & "' Or MA_DV is null)", "SYSPARA", 60)

        If ds IsNot Nothing Then count = ds.Tables(0).Rows.Count
        If count = 0 Then
            GetSYSPARA_String_ByDN = ""
            LogData(strCode, "", "GetSYSPARA_String_ByDN")
        Else
            ' Concatenating with "" turns a DBNull value into "".
            GetSYSPARA_String_ByDN = ds.Tables(0).Rows(0)("ECUSString") & ""
            LogData(strCode, GetSYSPARA_String_ByDN, "GetSYSPARA_String_ByDN")
        End If
        ds = Nothing
    End Function

    ''' <summary>
    ''' Same lookup as GetSYSPARA_String_ByDN, but defaultValue is returned only when no row
    ''' matches; a matching row with a null or empty value still gives "".
    ''' </summary>
    Public Function GetSYSPARA_String_ByDNWithDefault(ByVal strCode As String, Optional ByVal defaultValue As String = "") As String
        Dim ds As DataSet
        Dim count As Int32 = 0
        'Đọc ra các giá trị các tham số hê thống (System Parameter table data)
        ds = SQLOpenDataSet("SELECT * FROM  SYSPARA WHERE Code='" & SqlLiteral(strCode) & "' AND (MA_DV = '" & SqlLiteral(Key_MADN) & "' Or MA_DV is null)", "SYSPARA", 60)

        If ds IsNot Nothing Then count = ds.Tables(0).Rows.Count
        If count = 0 Then
            GetSYSPARA_String_ByDNWithDefault = defaultValue
            LogData(strCode, "", "GetSYSPARA_String_ByDN")
        Else
            GetSYSPARA_String_ByDNWithDefault = ds.Tables(0).Rows(0)("ECUSString") & ""
            LogData(strCode, GetSYSPARA_String_ByDNWithDefault, "GetSYSPARA_String_ByDNWithDefault")
        End If
        ds = Nothing
    End Function

    ''' <summary>
    ''' Inserts or updates the parameter for the current unit and sets MA_DV to Key_MADN on every
    ''' save, so a matched row whose MA_DV was null becomes tied to this unit.
    ''' </summary>
    Public Sub SetSYSPARA_String_ByDN(ByVal strCode As String, ByVal stringValue As String)
        Dim ds As DataSet
        ds = SQLOpenDataSet("SELECT * FROM  SYSPARA WHERE Code='" & SqlLiteral(strCode) & "' AND (MA_DV = '" & SqlLiteral(Key_MADN) & "' Or MA_DV is null)", "SYSPARA", 60)

        If ds Is Nothing Then Exit Sub

        If ds.Tables(0).Rows.Count = 0 Then
            'nếu là chưa có trong csdl thì thêm mới
            ds.Tables(0).Rows.Add()
            ds.Tables(0).Rows(0)("Code") = strCode
        End If

        ds.Tables(0).Rows(0)("ECUSString") = stringValue
        ds.Tables(0).Rows(0)("MA_DV") = Key_MADN
        SQLUpdateDataset("SELECT * FROM  SYSPARA WHERE Code='" & SqlLiteral(strCode) & "' ", "SYSPARA", ds)
        ds = Nothing

    End Sub


End Class
