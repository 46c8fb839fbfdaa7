' Runs SQL through one shared SQL Server connection (glbConn) and the command, adapter and builder
' made for it, and logs statements slower than a set threshold. It also maps text between
' Vietnamese character tables, writes user actions and errors to logs, and loads or saves settings
' in an XML config file and the registry. LoadApp sets the server, login and service globals that
' SQLOpenConn reads. SQLOpenConn sets glbIsConnnected, and without it the query helpers return
' early. The helpers create a new glbCommand whenever they run SQL, and most failures pass through
' ErrHandle, which logs and then blocks on a modal error form.
#Region " IMPORTS "

Imports System.IO
Imports System.Xml

Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.DataTable


Imports System.Security.Cryptography
Imports System.Text

#End Region


Partial Public Class clsMyAppParent

#Region " REGION_2: SQL "

#Region "1. Ham ho tro tren SQL"

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a '...' SQL literal; for example it's
    ''' becomes it''s. A Nothing input gives an empty string rather than Nothing, and no other
    ''' characters are changed.
    ''' </summary>
    Public Function SQLStdString(ByVal sqlValue As String) As String

        Dim strNewValue As String = String.Empty
        Try
            If Not IsNothing(sqlValue) Then
                strNewValue = sqlValue.Replace("'", "''")
            End If
        Catch ex As Exception
            ErrHandle(ex, "SQLStdString")
        End Try
        Return strNewValue
    End Function

    Public Function SQLGetLastID(ByVal tableName As String) As Int64

        Dim invoiceNumber As Int64 = 0
        Dim strSQL As String = String.Empty
        Try
            strSQL = String.Format("SELECT @@IDENTITY as ID")

            invoiceNumber = CheckNullNumber(SQLExecuteScalar(strSQL))

        Catch myException As Exception
            invoiceNumber = -1
            Throw myException
        Finally

        End Try

        Return invoiceNumber
    End Function

    ''' <summary>
    ''' Fills a new DataTable from strSQL on the shared connection, names it strTableName, and times
    ''' the call for the slow-query log. Unlike SQLOpenDataSet it rethrows after ErrHandle, so a
    ''' failing query both shows the error form and reaches the caller's catch. Before that it rolls
    ''' back any transaction on glbCommand.
    ''' </summary>
    Public Function SQLOpenDataTable(ByVal strSQL As String, ByVal strTableName As String) As DataTable

        Dim dtbResult As New DataTable
        Try

            If glbIsUsingService.Trim() = "IsService" Then
            Else

                ' Dung DB
                If glbIsConnnected = False Then
                    ' Returns Nothing, not an empty table, when SQLOpenConn has not succeeded, so
                    ' callers have to test for Nothing before reading Rows.
                    Return Nothing
                End If

                ' check glbConn is closed, open before using again
                If glbConn.State = ConnectionState.Closed Then
                    ' glbConn is shared and may have been closed since SQLOpenConn, so it is
                    ' reopened here rather than letting the command fail.
                    glbConn.Open()
                End If

                ' 2. Ket noi de doc du lieu
                Dim dtmNow As DateTime = DateTime.Now()
                ' The transaction on the previous glbCommand is carried over to the new command.
                ' SqlClient refuses to run a command without it while a local transaction is
                ' pending on the connection, so a read made in the middle of a transaction started
                ' elsewhere would otherwise throw.
                Dim tran As SqlClient.SqlTransaction = Nothing
                If Not glbCommand.Transaction Is Nothing Then
                    tran = glbCommand.Transaction
                End If

                glbCommand = glbConn.CreateCommand()
                ' set lai tran vao command
                If Not tran Is Nothing Then
                    glbCommand.Transaction = tran
                End If

                glbCommand.CommandText = strSQL
                glbCommand.Connection = glbConn
                glbDataAdapter.SelectCommand = glbCommand
                ' Fill closes the connection afterwards only when it opened it itself; the
                ' connection was opened above, so it stays open after this call.
                glbDataAdapter.Fill(dtbResult)  ' Goi 1 dong de thuc hien lenh SQL phia tren
                dtbResult.TableName = strTableName

                Dim dtmNowEnd As DateTime = DateTime.Now()
                ' Elapsed wall-clock seconds. With glbGhiLogDB = 1 and glbThoiGianGhiLogDB = 2, a
                ' fill taking 3.5 s is logged and one taking 1.9 s is not; the test is strictly
                ' greater than.
                Dim timeExecute As Double = (dtmNowEnd - dtmNow).TotalSeconds
                If glbGhiLogDB = 1 Then
                    If timeExecute > glbThoiGianGhiLogDB Then
                        LogDBSql(dtmNow, timeExecute, strSQL)
                    End If
                End If

            End If

        Catch myException As Exception

            ' Rolls back whatever transaction the current glbCommand carries, so a failed read
            ' inside a caller's transaction undoes the whole transaction, not just this statement.
            If glbCommand.Transaction Is Nothing Then
            Else
                glbCommand.Transaction.Rollback()
            End If

            dtbResult = Nothing
            ErrHandle(myException, "SQLOpenDataTable", "SQL error: " & strSQL)
            ' Rethrown after the error form closes, so the caller still sees the original
            ' exception.
            Throw myException
        End Try

        Return dtbResult

    End Function

    ''' <summary>
    ''' Opens the main connection from glbDatabaseServer, glbDatabaseName, glbDatabaseUser and
    ''' glbDatabasePassword, and sets the command, adapter and builder that the main helpers use.
    ''' Any failure gives False and leaves glbIsConnnected as it was.
    ''' </summary>
    Public Function SQLOpenConn() As Boolean
        Dim isConnected As Boolean = False
        glbSqlConnectionString = String.Empty

        Try
            ' glbConn is replaced at the start of every attempt, so a failed call leaves a new
            ' unopened connection in place of any earlier one.
            glbConn = New SqlConnection
            ' Builds an SQL Server login from the globals LoadApp fills. Trusted_Connection=False
            ' makes the server check User ID and Password rather than the Windows account.
            glbSqlConnectionString = String.Format("Server={0};Database={1};User ID={2};Password={3};Trusted_Connection=False;", glbDatabaseServer, glbDatabaseName, glbDatabaseUser, glbDatabasePassword)
            glbConn.ConnectionString = glbSqlConnectionString
            glbConn.Open()
            ' The command, adapter and builder are created only here, so the helpers that use
            ' glbDataAdapter and glbBuilder depend on this method having run.
            glbCommand = glbConn.CreateCommand
            glbDataAdapter = New SqlDataAdapter
            glbBuilder = New SqlCommandBuilder
            ' Set before the SET statement below because SQLExecuteSQL returns without running
            ' anything while glbIsConnnected is False.
            glbIsConnnected = True
            ' Makes the session read text dates in later queries year first, then month, then day,
            ' whatever the login's language default. The result is not checked: a failure here is
            ' shown by ErrHandle inside SQLExecuteSQL, but the method still returns True.
            SQLExecuteSQL("Set dateformat  ymd ", Nothing, 60)
            isConnected = True

        Catch ex As Exception

        End Try

        Return isConnected
    End Function

    ''' <summary>
    ''' Fills a new DataSet with one table named strTableName and uses timeOut as the command
    ''' timeout in seconds; in SqlClient, 0 waits without limit. Errors are shown through ErrHandle
    ''' and give Nothing without a rethrow, so callers test the result. No transaction is attached
    ''' to the new command.
    ''' </summary>
    Public Function SQLOpenDataSet(ByVal strSQL As String, ByVal strTableName As String, ByVal timeOut As Integer) As DataSet
        Dim ds As New DataSet
        Try
            If glbIsUsingService.Trim() = "IsService" Then
            Else
                If Not glbIsConnnected Then Return Nothing
                If glbConn.State = ConnectionState.Closed Then
                    glbConn.Open()
                End If

                Dim dtmNow As DateTime = DateTime.Now()
                glbCommand = glbConn.CreateCommand
                glbCommand.CommandText = strSQL
                glbCommand.CommandTimeout = timeOut
                glbDataAdapter.SelectCommand = glbCommand
                glbDataAdapter.Fill(ds, strTableName)

                Dim timeExecute As Double = (DateTime.Now() - dtmNow).TotalSeconds
                If glbGhiLogDB = 1 Then
                    If timeExecute > glbThoiGianGhiLogDB Then
                        LogDBSql(dtmNow, timeExecute, strSQL)
                    End If
                End If
            End If
        Catch ex As Exception
            ds = Nothing
            ErrHandle(ex, "SQLOpenDataSet", "SQL error: " & strSQL)
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Runs a statement that returns no rows and gives ExecuteNonQuery's count of affected rows;
    ''' trans, when given, has to belong to glbConn. The value is 0 when not connected and -1 after
    ''' an error that ErrHandle has already shown. ExecuteNonQuery also returns -1 for statements
    ''' such as SET that report no row count, so -1 alone does not mean failure.
    ''' </summary>
    Public Function SQLExecuteSQL(ByVal strSQL As String, ByVal trans As SqlTransaction, ByVal timeOut As Integer) As Integer
        Dim RetVal As Integer = 0
        Try
            If glbIsUsingService.Trim() = "IsService" Then
            Else
                If Not glbIsConnnected Then Return RetVal
                If glbConn.State = ConnectionState.Closed Then
                    glbConn.Open()
                End If

                Dim dtmNow As DateTime = DateTime.Now()
                glbCommand = glbConn.CreateCommand
                If Not trans Is Nothing Then
                    glbCommand.Transaction = trans
                End If
                glbCommand.CommandText = strSQL
                glbCommand.CommandTimeout = timeOut
                RetVal = glbCommand.ExecuteNonQuery

                Dim timeExecute As Double = (DateTime.Now() - dtmNow).TotalSeconds
                If glbGhiLogDB = 1 Then
                    If timeExecute > glbThoiGianGhiLogDB Then
                        LogDBSql(dtmNow, timeExecute, strSQL)
                    End If
                End If
            End If
        Catch ex As Exception
            RetVal = -1
            ErrHandle(ex, "SQLExecuteSQL", "SQL error: " & strSQL)
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Returns the first column of the first row, DBNull.Value when that cell is NULL, and Nothing
    ''' when there are no rows or no connection. The command uses SqlCommand's default 30-second
    ''' timeout, carries no transaction, and is not timed for the slow-query log. After an error the
    ''' return value is the plain Object created at the start.
    ''' </summary>
    Public Function SQLExecuteScalar(ByVal strSQL As String) As Object
        Dim RetVal As New Object
        Try
            If glbIsUsingService.Trim() = "IsService" Then
            Else
                If Not glbIsConnnected Then Return Nothing
                If glbConn.State = ConnectionState.Closed Then
                    glbConn.Open()
                End If
                glbCommand = glbConn.CreateCommand
                glbCommand.CommandText = strSQL
                RetVal = glbCommand.ExecuteScalar
            End If
        Catch ex As Exception
            ErrHandle(ex, "SQLExecuteScalar", "SQL error: " & strSQL)
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Saves the added, changed and deleted rows of dsData's strTableName table. strSQL serves only
    ''' as the SELECT from which the builder derives INSERT, UPDATE and DELETE, and the SELECT needs
    ''' a primary key or unique column for updates and deletes to be generated. Returns the
    ''' adapter's updated-row count, or -1 after an error, and does not check glbIsConnnected.
    ''' </summary>
    Public Function SQLUpdateDataset(ByVal strSQL As String, ByVal strTableName As String, ByVal dsData As DataSet) As Integer
        Dim RetVal As Integer = -1
        Try
            If glbIsUsingService.Trim() = "IsService" Then
            Else
                glbBuilder.Dispose()
                glbCommand = glbConn.CreateCommand
                glbCommand.CommandText = strSQL

                glbDataAdapter.SelectCommand = glbCommand
                glbBuilder.DataAdapter = glbDataAdapter
                ' OverwriteChanges builds WHERE clauses on the key columns only, so a row changed
                ' by someone else since it was read is overwritten instead of raising a
                ' concurrency error. The brackets quote table and column names that contain spaces
                ' or reserved words.
                glbBuilder.ConflictOption = ConflictOption.OverwriteChanges
                glbBuilder.QuotePrefix = "["
                glbBuilder.QuoteSuffix = "]"
                Dim dtmNow As DateTime = DateTime.Now()
                ' Asking for the insert command makes the builder generate its statements now; its
                ' text replaces strSQL only so that the slow-query log shows the generated INSERT.
                strSQL = glbBuilder.GetInsertCommand().CommandText

                ' Update runs the matching generated command for each row according to its
                ' RowState and accepts each successful row, so those rows become Unchanged in
                ' dsData.
                RetVal = glbDataAdapter.Update(dsData, strTableName)
                Dim timeExecute As Double = (DateTime.Now() - dtmNow).TotalSeconds
                If glbGhiLogDB = 1 Then
                    If timeExecute > glbThoiGianGhiLogDB Then
                        LogDBSql(dtmNow, timeExecute, "SQLUpdateDataset:" & strSQL)
                    End If
                End If
            End If
        Catch ex As Exception
            ErrHandle(ex, "SQLUpdateDataset", "Table name: " & strTableName)
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Writes a query that ran longer than glbThoiGianGhiLogDB seconds to the LOGDB.txt log.
    ''' </summary>
    Public Sub LogDBSql(ByVal dtmStart As DateTime, ByVal timeExecute As Double, ByVal strSQL As String)
        ' Each entry is the start time in day/month/year 24-hour form, the elapsed seconds in the
        ' current culture's default Double format followed by s, then the SQL text, handed to
        ' WriteToLog with the file name LOGDB.txt.
        WriteToLog(dtmStart.ToString("dd/MM/yyyy HH:mm:ss") & " - " & timeExecute & "s - " & strSQL, "LOGDB.txt")
    End Sub

    ''' <summary>
    ''' Returns the first row of SQLOpenDataTable's result, or Nothing when the query has no rows.
    ''' The row stays usable after dtbResult is cleared because it keeps its own reference to its
    ''' table. A query error is shown twice: once by SQLOpenDataTable's ErrHandle and again here
    ''' after its rethrow.
    ''' </summary>
    Public Function SQLOpenFirstDataRow(ByVal strSQL As String, ByVal strTableName As String) As DataRow

        Dim dtbResult As New DataTable
        Dim drResult As DataRow
        Try

            dtbResult = SQLOpenDataTable(strSQL, strTableName)

            If dtbResult.Rows.Count > 0 Then
                If dtbResult.Rows.Count > 0 Then
                    drResult = dtbResult.Rows(0)
                End If
            End If

        Catch ex As Exception
            ErrHandle(ex, "SQLOpenFirstDataRow", "SQL error: " & strSQL)
        Finally
            dtbResult = Nothing
        End Try

        Return drResult

    End Function

    ''' <summary>
    ''' Thuc hien cac cau lenh truy van du lieu, cap nhat CSDL (co tra ra Object)
    ''' </summary>
    Public Function SQLExecuteWithTransaction(ByVal strSQL As String, ByVal typeExecuteSQL As TypeExecuteSQL _
                            , ByVal sqlCommand As DbCommand, ByVal sqlDataAdapter As DbDataAdapter, ByVal sqlConnect As DbConnection) As Object

        ' Runs strSQL on caller-supplied objects and chooses ExecuteScalar, ExecuteNonQuery or an
        ' adapter Fill by typeExecuteSQL. The command runs in whatever transaction the caller set
        ' on sqlCommand, since none is assigned here. The Finally block disposes sqlDataAdapter
        ' and sqlCommand, even on the early return, so callers pass fresh ones each time. The
        ' connection is left open and stays the caller's to close.
        Dim objResult As Object = New Object
        Dim dsResult As New DataSet
        Dim dtbResult As New DataTable
        Dim timeExecute As Double = 0

        Try
            ' Kiem tra Null
            If Not sqlConnect Is Nothing AndAlso Not sqlCommand Is Nothing AndAlso Not sqlDataAdapter Is Nothing Then
                ' All are ok, Go next
            Else
                ' Any one missing object gives Nothing without running anything, but the Finally
                ' below still disposes whichever of the command and adapter were supplied.
                objResult = Nothing
                Return objResult
            End If

            sqlCommand.CommandText = strSQL
            sqlCommand.Connection = sqlConnect

            ' Ket noi de doc du lieu, thuc hien Insert delete update 
            Dim dtmNow As DateTime = DateTime.Now()
            ' ExecuteScalar gives the first cell (Nothing for no rows), ExecuteNonQuery gives the
            ' affected-row count boxed as an Integer, and the two Fill cases give a new DataSet or
            ' DataTable. The caller casts the Object back according to the type it asked for.
            Select Case typeExecuteSQL
                Case TypeExecuteSQL.ExecuteScalar
                    objResult = sqlCommand.ExecuteScalar()    ' Goi 1 dong de thuc hien lenh SQL theo typeExecuteSQL, de nhu nay toi uu du lieu hon
                Case TypeExecuteSQL.ExecuteNonQuery
                    objResult = sqlCommand.ExecuteNonQuery()    ' Goi 1 dong de thuc hien lenh SQL theo typeExecuteSQL, de nhu nay toi uu du lieu hon
                Case TypeExecuteSQL.ExecuteReturnDataset
                    sqlDataAdapter.SelectCommand = sqlCommand
                    sqlDataAdapter.Fill(dsResult)  ' Goi 1 dong de thuc hien lenh SQL theo typeExecuteSQL, de nhu nay toi uu du lieu hon
                    objResult = dsResult
                Case TypeExecuteSQL.ExecuteReturnDatatable
                    sqlDataAdapter.SelectCommand = sqlCommand
                    sqlDataAdapter.Fill(dtbResult)  ' Goi 1 dong de thuc hien lenh SQL theo typeExecuteSQL, de nhu nay toi uu du lieu hon
                    objResult = dtbResult
                ' Any other TypeExecuteSQL value shows a message box and returns Nothing; the
                ' timing and slow-query check below still run.
                Case Else
                    MsgBox("^ ^ chưa thực hiện.", 0, False, 0)
                    objResult = Nothing
            End Select

            Dim dtmNowEnd As DateTime = DateTime.Now()
            timeExecute = (dtmNowEnd - dtmNow).TotalSeconds
            If glbGhiLogDB = 1 Then
                If timeExecute > glbThoiGianGhiLogDB Then
                    LogDBSql(dtmNow, timeExecute, strSQL)
                End If
            End If

        Catch myException As Exception

            ' Logged together with the SQL text under a constant title rather than through
            ' ErrHandle, so no modal form appears; the caller receives the original exception from
            ' the rethrow.
            WriteToErrorLog(myException.Message & vbCrLf & strSQL, myException.StackTrace, "Lỗi thực hiện truy vấn")

            Select Case typeExecuteSQL
                Case TypeExecuteSQL.ExecuteScalar
                    objResult = -1
                Case TypeExecuteSQL.ExecuteNonQuery
                    objResult = -1
                Case TypeExecuteSQL.ExecuteReturnDataset
                    objResult = Nothing
                Case TypeExecuteSQL.ExecuteReturnDatatable
                    objResult = Nothing
                Case Else
                    objResult = Nothing
            End Select

            Throw myException
        Finally
            ' Giai phong cac doi tuong
            dsResult = Nothing
            ' Clearing these locals does not affect the returned object, which objResult still
            ' references.
            dtbResult = Nothing
            If Not sqlDataAdapter Is Nothing Then sqlDataAdapter.Dispose()
            If Not sqlCommand Is Nothing Then sqlCommand.Dispose()

        End Try

        Return objResult

    End Function

#End Region


#End Region

#Region " REGION_1 KHAI BAO BIEN "

    ''' <summary>
    ''' Rewrites each character found in the first lookup string as the character at the same index
    ''' in the second and leaves every other character as it is; the two strings are aligned
    ''' position for position. When a character occurs more than once in the lookup string, IndexOf
    ''' picks its first position. An empty string or Nothing gives an empty string, because VB
    ''' compares Nothing as equal to "".
    ''' </summary>
    Public Function ConvertFontTCVN2Unicode(ByVal strValue As String) As String

        Dim strResult As String = String.Empty
        Dim i, pos As Integer
        Try
            If strValue = "" Then
                Return ""
            End If

            Dim filter As New StringBuilder(strValue.Length)
            For i = 0 To strValue.Length - 1
                pos = ("¸µ¶·¹¨¾»¼½Æ©ÊÇÈÉËÐÌÎÏÑªÕÒÓÔÖÝ×ØÜÞãßáâä«èåæçé¬íêëìîóïñòô" & ChrW(173) & "øõö÷ùýúûüþ®¸µ¶·¹¡¾»¼½Æ¢ÊÇÈÉËÐÌÎÏÑ£ÕÒÓÔÖÝ×ØÜÞãßáâä¤èåæçé¥íêëìîóïñòô¦øõö÷ùýúûüþ§§").IndexOf(strValue.Chars(i))
                If pos >= 0 Then
                    ' The second string needs a character at every index the first can return;
                    ' otherwise Chars throws, ErrHandle runs, and the empty strResult is returned.
                    filter.Append("áàảãạăắằẳẵặâấầẩẫậéèẻẽẹêếềểễệíìỉĩịóòỏõọôốồổỗộơớờởỡợúùủũụưứừửữựýỳỷỹỵđÁÀẢÃẠĂẮẰẲẴẶÂẤẦẨẪẬÉÈẺẼẸÊẾỀỂỄỆÍÌỈĨỊÓÒỎÕỌÔỐỒỔỖỘƠỚỜỞỠỢÚÙỦŨỤƯỨỪỬỮỰÝỲỶỸỴĐÐ".Chars(pos))
                Else
                    filter.Append(strValue.Chars(i))
                End If
            Next

            strResult = filter.ToString()
        Catch ex As Exception
            ErrHandle(ex, "ConvertFontTCVN2Unicode")
        End Try

        Return strResult

    End Function

    ''' <summary>
    ''' Goes the other way from ConvertFontTCVN2Unicode, using the same two strings with their roles
    ''' swapped, with the same handling of empty input and unmatched characters.
    ''' </summary>
    Public Function ConvertFontUnicode2TCVN(ByVal strValue As String) As String

        Dim strResult As String = String.Empty
        Dim i, pos As Integer
        Try
            If strValue = "" Then
                Return ""
            End If

            Dim filter As New StringBuilder(strValue.Length)
            For i = 0 To strValue.Length - 1
                pos = "áàảãạăắằẳẵặâấầẩẫậéèẻẽẹêếềểễệíìỉĩịóòỏõọôốồổỗộơớờởỡợúùủũụưứừửữựýỳỷỹỵđÁÀẢÃẠĂẮẰẲẴẶÂẤẦẨẪẬÉÈẺẼẸÊẾỀỂỄỆÍÌỈĨỊÓÒỎÕỌÔỐỒỔỖỘƠỚỜỞỠỢÚÙỦŨỤƯỨỪỬỮỰÝỲỶỸỴĐÐ".IndexOf(strValue.Chars(i))
                If pos >= 0 Then
                    filter.Append(("¸µ¶·¹¨¾»¼½Æ©ÊÇÈÉËÐÌÎÏÑªÕÒÓÔÖÝ×ØÜÞãßáâä«èåæçé¬íêëìîóïñòô" & ChrW(173) & "øõö÷ùýúûüþ®¸µ¶·¹¡¾»¼½Æ¢ÊÇÈÉËÐÌÎÏÑ£ÕÒÓÔÖÝ×ØÜÞãßáâä¤èåæçé¥íêëìîóïñòô¦øõö÷ùýúûüþ§§").Chars(pos))
                Else
                    filter.Append(strValue.Chars(i))
                End If
            Next

            strResult = filter.ToString()
        Catch ex As Exception
            ErrHandle(ex, "ConvertFontUnicode2TCVN")
        End Try

        Return strResult

    End Function

    ''' <summary>
    ''' Strips Vietnamese diacritics by mapping each accented letter to the plain letter at the same
    ''' index, so Hà Nội becomes Ha Noi. Characters outside the table, plain ASCII included, pass
    ''' through, so the output always has the input's length.
    ''' </summary>
    Public Function ConvertFontUnicode2Unsigned(ByVal strValue As String) As String

        Dim strResult As String = String.Empty
        Dim i, pos As Integer
        Try
            If strValue = "" Then
                Return ""
            End If

            Dim filter As New StringBuilder(strValue.Length)
            For i = 0 To strValue.Length - 1
                pos = "áàảãạăắằẳẵặâấầẩẫậéèẻẽẹêếềểễệíìỉĩịóòỏõọôốồổỗộơớờởỡợúùủũụưứừửữựýỳỷỹỵđÁÀẢÃẠĂẮẰẲẴẶÂẤẦẨẪẬÉÈẺẼẸÊẾỀỂỄỆÍÌỈĨỊÓÒỎÕỌÔỐỒỔỖỘƠỚỜỞỠỢÚÙỦŨỤƯỨỪỬỮỰÝỲỶỸỴĐÐ".IndexOf(strValue.Chars(i))
                If pos >= 0 Then
                    filter.Append("aaaaaaaaaaaaaaaaaeeeeeeeeeeeiiiiiooooooooooooooooouuuuuuuuuuuyyyyydAAAAAAAAAAAAAAAAAEEEEEEEEEEEIIIIIOOOOOOOOOOOOOOOOOUUUUUUUUUUUYYYYYDD".Chars(pos))
                Else
                    filter.Append(strValue.Chars(i))
                End If
            Next

            strResult = filter.ToString()
        Catch ex As Exception
            ErrHandle(ex, "ConvertFontUnicode2Unsigned")
        End Try

        Return strResult

    End Function

    ''' <summary>
    ''' GHI LOG THAO TAC USER
    ''' </summary>
    Public Sub LogActionUser(ByVal strActionCode As String, ByVal strUserName As String _
                            , ByVal strNoiDung As String, ByVal strSessionID As String _
                            , Optional ByVal strDescription As String = "" _
                            , Optional ByVal strGhichu As String = "")

        Try
            ' Inserts one SYSUSERLOG row with the server's GETDATE() as its time and
            ' glbComputerName and glbSessionID as machine and session. Each text value goes
            ' through SQLStdString because it sits inside quotes. strSQL is not declared in this
            ' method, so this overwrites a variable shared outside it. Nothing is written while
            ' not connected, since SQLExecuteSQL then returns 0.
            strSQL = "Insert into SYSUSERLOG(USERNAME, THAO_TAC, MUC_VIEC, CHUNG_TU, THOI_GIAN, GHI_CHU, PC_NAME, SESSIONID) " & _
                    "Values ('" & SQLStdString(strUserName) & "','" & SQLStdString(strActionCode) & "', '" & SQLStdString(strNoiDung) & "', '" & SQLStdString(strDescription) & "', Getdate(), '" & SQLStdString(strGhichu) & "', '" & SQLStdString(glbComputerName) & "', '" & SQLStdString(glbSessionID) & "')"
            SQLExecuteSQL(strSQL, Nothing, 60)
        Catch ex As Exception
            ErrHandle(ex, "LogActionUser")
        End Try

    End Sub

    ''' <summary>
    ''' Ghi log loi va hien thi thong bao loi
    ''' </summary>
    ''' <param name="exEception">Loi xay ra</param>
    ''' <param name="strTitle">Ten chuc nang</param>
    ''' <param name="strErrorMessage">Thong bao bo sung</param>
    Public Sub ErrHandle(ByVal exEception As Exception, ByVal strTitle As String, Optional ByVal strErrorMessage As String = "")

        ' The extra message, the exception message and the stack trace reach the error log before
        ' the dialog appears. ShowDialog then holds the caller until the user closes the form,
        ' which is disposed afterwards.
        WriteToErrorLog(strErrorMessage & vbCrLf & exEception.Message, exEception.StackTrace, strTitle)
        Dim frm As New frmErrHandle
        frm.title = strTitle
        frm.ex = exEception
        frm.msgError = strErrorMessage
        ' Font settings are checked before SetFontTitleForm applies them to the form.
        CheckFont()
        SetFontTitleForm(frm, False)
        frm.ShowDialog()
        frm.Dispose()

    End Sub

    Public Sub LogData(ByVal strMSG As String, ByVal strTrace As String, ByVal strTitleFunction As String)

        ' Writes to the error log only, with no dialog, unlike ErrHandle.
        WriteToErrorLog(strMSG, strTrace, strTitleFunction)
    End Sub

    Public Sub LogDataGrab(ByVal strMSG As String, ByVal strTrace As String, ByVal strTitleFunction As String)

        ' Same as LogData but through the separate writer WriteToErrorLogGrab.
        WriteToErrorLogGrab(strMSG, strTrace, strTitleFunction)
    End Sub

    ''' <summary>
    ''' SAVE THONG TIN DOANH NGHIEP
    ''' </summary>
    Public Sub SaveThongTinDN()
        ' Writes the company globals into the UserInfo section of the config and saves the file.
        ' LoadApp reads these nodes back into the same variables, except DiaChiDNGC, which is
        ' written but not read there. A failure at any step leaves the file unsaved and is shown
        ' by ErrHandle.
        Try
            Dim xml As New XmlDocument
            Dim needCreateNew As Boolean = False
            ' Makes sure the file exists so that Load below does not fail on a first run.
            createFileConfigIfNotExists(needCreateNew)
            xml.Load(AppStartupPath & "\" & CONFIG_FILE)

            'DN
            WriteToFileConfig(xml, CONFIG_NODE_UserInfo & "Key_MADN", Key_MADN)
            WriteToFileConfig(xml, CONFIG_NODE_UserInfo & "Key_TenDN", Key_TENDN)

            WriteToFileConfig(xml, CONFIG_NODE_UserInfo & "DiaChiDNGCCurr", Key_DIA_CHIDN)
            WriteToFileConfig(xml, CONFIG_NODE_UserInfo & "DTFAXDNGCCurr", Key_DIEN_THOAIDN)

            WriteToFileConfig(xml, CONFIG_NODE_UserInfo & "DiaChiDNGC", Key_DIA_CHIDN)
            WriteToFileConfig(xml, CONFIG_NODE_UserInfo & "DTFAXDNGC", Key_FAXDN)
            WriteToFileConfig(xml, CONFIG_NODE_UserInfo & "EMail", Key_EMAILDN)
            WriteToFileConfig(xml, CONFIG_NODE_UserInfo & "DT_NLH", Key_DIEN_THOAI_NGUOI_LIEN_HE)
            WriteToFileConfig(xml, CONFIG_NODE_UserInfo & "NguoiLH", Key_TEN_NGUOI_LIEN_HE)


            WriteToFileConfig(xml, CONFIG_NODE_UserInfo & "Nguoi_DaiDienPL", Key_TEN_NGUOI_DAI_DIENDN)

            WriteToFileConfig(xml, CONFIG_NODE_UserInfo & "Key_SoTKNH", Key_TEN_TAI_KHOANDN)
            WriteToFileConfig(xml, CONFIG_NODE_UserInfo & "Key_TenNH", Key_TEN_NGAN_HANGDN)
            WriteToFileConfig(xml, CONFIG_NODE_UserInfo & "Key_TenTKNH", Key_CHU_TAI_KHOANDN)

            WriteToFileConfig(xml, CONFIG_NODE_UserInfo & "Key_MaCoQuanThue", Key_MA_CO_QUAN_THUE_DN)
            WriteToFileConfig(xml, CONFIG_NODE_UserInfo & "Key_TenCoQuanThue", Key_TEN_CO_QUAN_THUE_DN)

            xml.Save(AppStartupPath & "\" & CONFIG_FILE)
        Catch ex As Exception
            ErrHandle(ex, "SaveThongTinDN")
        End Try
    End Sub

    ''' <summary>
    ''' LOAD THONG TIN OPTION
    ''' </summary>
    Public Sub LoadApp()

        ' Loads settings in one order: company details from the config, import defaults from the
        ' registry, a run of the DLL install script when needed, the database and service logins,
        ' backup, FTP and ProductKey, version and signing values from the registry, then constant
        ' rounding digits. Values written to the in-memory XML reach disk only at the single Save
        ' near the end. An exception skips every later setting and leaves those globals unchanged.
        Try
            Dim xml As New XmlDocument
            Dim needCreateNew As Boolean = False
            createFileConfigIfNotExists(needCreateNew)
            xml.Load(AppStartupPath & "\" & CONFIG_FILE)

            Key_MADN = readFormFileConfig(xml, CONFIG_NODE_UserInfo & "Key_MADN")
            Key_TENDN = readFormFileConfig(xml, CONFIG_NODE_UserInfo & "Key_TenDN")
            Key_DIA_CHIDN = readFormFileConfig(xml, CONFIG_NODE_UserInfo & "DiaChiDNGCCurr")
            Key_DIEN_THOAIDN = readFormFileConfig(xml, CONFIG_NODE_UserInfo & "DTFAXDNGCCurr")
            Key_FAXDN = readFormFileConfig(xml, CONFIG_NODE_UserInfo & "DTFAXDNGC")
            Key_EMAILDN = readFormFileConfig(xml, CONFIG_NODE_UserInfo & "EMail")
            Key_DIEN_THOAI_NGUOI_LIEN_HE = readFormFileConfig(xml, CONFIG_NODE_UserInfo & "DT_NLH")
            Key_TEN_NGUOI_LIEN_HE = readFormFileConfig(xml, CONFIG_NODE_UserInfo & "NguoiLH")
            Key_TEN_NGUOI_DAI_DIENDN = readFormFileConfig(xml, CONFIG_NODE_UserInfo & "Nguoi_DaiDienPL")
            Key_TEN_TAI_KHOANDN = readFormFileConfig(xml, CONFIG_NODE_UserInfo & "Key_SoTKNH")
            Key_TEN_NGAN_HANGDN = readFormFileConfig(xml, CONFIG_NODE_UserInfo & "Key_TenNH")
            Key_CHU_TAI_KHOANDN = readFormFileConfig(xml, CONFIG_NODE_UserInfo & "Key_TenTKNH")

            ' Lay thong tin mau dinh danh mau so, ky hieu hoa don, ma ngoai te ty gia khi import file
            Key_IMPORT_MAU_SO = RegReadRegistry(APP_NAME, "EINVOICEVAR", "Key_MAU_SO_IMPORT", "")
            Key_IMPORT_KY_HIEU = RegReadRegistry(APP_NAME, "EINVOICEVAR", "Key_KY_HIEU_IMPORT", "")
            Key_IMPORT_MA_NT = RegReadRegistry(APP_NAME, "EINVOICEVAR", "Key_MA_NT_IMPORT", "")
            Key_IMPORT_TYGIA = CheckNullNumber(RegReadRegistry(APP_NAME, "EINVOICEVAR", "Key_TYGIA_IMPORT", ""))

            glbIsHienThiChonMauHoaDon = RegReadRegistry(APP_NAME, "EINVOICEVAR", "Chon_Mau_Hoa_Don_Import", "0") ' bien dung ktra hien thi man hinh chon mau hoa don hay ko

            ' Gan du lieu
            Dim glbKEY_INSTALL_DLL, glbKey_INSTALL_DLL_Update As String
            ' These two markers record the folder and the glbLastUpdate stamp the install script
            ' last ran for; comparing them with the current values decides whether to run it
            ' again.
            glbKEY_INSTALL_DLL = readFormFileConfig(xml, "Root/ECUSVAR/KEY_INSTALL_DLL")

            glbKey_INSTALL_DLL_Update = readFormFileConfig(xml, "Root/ECUSVAR/glbKey_INSTALL_DLL_Update")
            glbLastUpdateService = readFormFileConfig(xml, "Root/ECUSVAR/glbLastUpdateService")

            ' Neu ket qua null thi set mac dinh la 29/05/2014
            If glbKey_INSTALL_DLL_Update = "" Then
                ' A missing stamp is replaced by a constant one, so the check below reruns the
                ' script whenever that constant differs from glbLastUpdate.
                glbKey_INSTALL_DLL_Update = "29/05/2014"
            End If

            ' Update dll Chay
            If (glbKEY_INSTALL_DLL = "" Or glbKEY_INSTALL_DLL <> AppStartupPath Or glbKey_INSTALL_DLL_Update <> glbLastUpdate) Then
                ' Kiem tra duong dan va folder phai co file Install.bat
                Dim strPath As String = AppStartupPath & "\Bin\Install.bat"
                ' Only Install.bat's presence is checked, but in a 64-bit process (IntPtr.Size =
                ' 8) Install64.bat is the script started.
                If System.IO.File.Exists(strPath) Then
                    If (IntPtr.Size = 8) Then
                        Shell(AppStartupPath & "\Bin\Install64.bat", AppWinStyle.Hide, False, -1)
                    Else
                        Shell(AppStartupPath & "\Bin\Install.bat", AppWinStyle.Hide, False, -1)
                    End If
                    ' Shell starts the script hidden and returns at once; the one-second pause
                    ' gives it a head start but does not wait for it to finish.
                    System.Threading.Thread.Sleep(1000)
                    ' Recording the current folder and glbLastUpdate makes later starts skip the
                    ' script until the program moves or glbLastUpdate changes.
                    glbKEY_INSTALL_DLL = AppStartupPath
                    WriteToFileConfig(xml, "Root/ECUSVAR/KEY_INSTALL_DLL", glbKEY_INSTALL_DLL)
                    glbKey_INSTALL_DLL_Update = glbLastUpdate
                    WriteToFileConfig(xml, "Root/ECUSVAR/glbKey_INSTALL_DLL_Update", glbKey_INSTALL_DLL_Update)
                End If
            End If


            ' CO QUAN THUE
            Key_MA_CO_QUAN_THUE_DN = readFormFileConfig(xml, CONFIG_NODE_UserInfo & "Key_MaCoQuanThue")
            Key_TEN_CO_QUAN_THUE_DN = readFormFileConfig(xml, CONFIG_NODE_UserInfo & "Key_TenCoQuanThue")

            ' DB CRM
            CRM_glbDatabaseName = CheckNullValueSetDefault(readFormFileConfig(xml, CONFIG_NODE_Login_CRM & "DataBaseName"), "BRAVOVIA")
            CRM_glbDatabaseServer = CheckNullValueSetDefault(readFormFileConfig(xml, CONFIG_NODE_Login_CRM & "DBServerName"), glbComputerName)
            CRM_glbDatabaseUser = CheckNullValueSetDefault(readFormFileConfig(xml, CONFIG_NODE_Login_CRM & "UserID"), "sa")
            CRM_glbDatabasePassword = mdMaHoa.GiaiMa(readFormFileConfig(xml, CONFIG_NODE_Login_CRM & "txtDatabasePassword"), Key_MaHoa)


            ' DATABASE
            glbDatabaseName = CheckNullValueSetDefault(readFormFileConfig(xml, CONFIG_NODE_Login & "DataBaseName"), "BRAVOVIA")
            glbDatabaseServer = CheckNullValueSetDefault(readFormFileConfig(xml, CONFIG_NODE_Login & "DBServerName"), glbComputerName)
            glbDatabaseUser = CheckNullValueSetDefault(readFormFileConfig(xml, CONFIG_NODE_Login & "UserID"), "sa")
            glbUser = CheckNullValueSetDefault(readFormFileConfig(xml, CONFIG_NODE_Login & "gsUserName"), "Root")
            glbDatabaseFile = readFormFileConfig(xml, CONFIG_NODE_Login & "txtFileAccess")
            glbDatabasePassword = mdMaHoa.GiaiMa(readFormFileConfig(xml, CONFIG_NODE_Login & "txtDatabasePassword"), Key_MaHoa)

            ' Service - web
            glbIsUsingService = CheckNullValueSetDefault(readFormFileConfig(xml, CONFIG_NODE_Login & "IsService"), "").Trim()
            glbUrlService = mdMaHoa.GiaiMa(CheckNullValueSetDefault(readFormFileConfig(xml, CONFIG_NODE_Login & "UrlService"), ""), Key_MaHoa)

            'Load cac tham so Orther
            Orther_MAU_SO = CheckNullValueSetDefault(readNodeFileConfig(CONFIG_NODE_Orther & "Orther_MAU_SO"), "")
            Orther_KY_HIEU = CheckNullValueSetDefault(readNodeFileConfig(CONFIG_NODE_Orther & "Orther_KY_HIEU"), "")
            Orther_MA_HINHTHUCTT = CheckNullValueSetDefault(readNodeFileConfig(CONFIG_NODE_Orther & "Orther_MA_HINHTHUCTT"), "")

            Dim passPreDefine As String = mdMaHoa.GiaiMa("BPl9kfrroIU=", Key_MaHoa)

            If glbDatabaseFile = "" Then
                glbDatabaseFile = "BRAVOVIA.mdb"
            End If

            ' IIf evaluates both branches, so the node is read twice whichever way the test goes;
            ' a blank value becomes 7 and 1 respectively.
            Key_KhoangThoiGianBackup = IIf(Trim(readFormFileConfig(xml, CONFIG_NODE_Backup & "KhoangThoiGianBackUp")) = "", "7", readFormFileConfig(xml, CONFIG_NODE_Backup & "KhoangThoiGianBackUp"))
            Key_NhacNhoBackup = IIf(Trim(readFormFileConfig(xml, CONFIG_NODE_Backup & "NhacNhoBackUp")) = "", "1", readFormFileConfig(xml, CONFIG_NODE_Backup & "NhacNhoBackUp"))
            glbDateStartUse = readFormFileConfig(xml, CONFIG_NODE_Backup & "DateStartUse")
            ' The fallback to today's date in dd/MM/yyyy form is kept only in memory and is not
            ' written to the config.
            If String.IsNullOrEmpty(glbDateStartUse) Then
                glbDateStartUse = Now.ToString("dd/MM/yyyy")
            End If

            glbFTPServer = readFormFileConfig(xml, CONFIG_NODE_ECUSVAR & "FTPServer")
            glbFTPPort = readFormFileConfig(xml, CONFIG_NODE_ECUSVAR & "FTPPort")
            glbFTPUser = readFormFileConfig(xml, CONFIG_NODE_ECUSVAR & "FTPUser")
            glbFTPPassword = readFormFileConfig(xml, CONFIG_NODE_ECUSVAR & "FTPPassword")
            glbFTPLinkServices = readFormFileConfig(xml, CONFIG_NODE_ECUSVAR & "FTPLinkServices")
            glbPassiveMode = readFormFileConfig(xml, CONFIG_NODE_ECUSVAR & "FTPPassiveMode")
            glbBinaryMode = readFormFileConfig(xml, CONFIG_NODE_ECUSVAR & "FTPBinaryMode")

            ProductKey = readFormFileConfig(xml, CONFIG_NODE_Key & "ProductKey")


            ' Lay version software tu Registry
            If RegReadRegistry(Reg_Key_LocalMachine, Reg_Key_Login, "isVersion2", "") = "" Then
                isVersion = 4 'Mac dinh tra ve phien ban khong hop le
            Else
                isVersion = CheckNullNumber(RegReadRegistry(Reg_Key_LocalMachine, Reg_Key_Login, "isVersion2", ""))
            End If

            'lay gia tri hien thi khu vuc danh sach ho so
            isShowHSList = readFormFileConfig(xml, CONFIG_NODE_UserInfo & "isShowHSList")

            'Chi luu trong file config.xml
            xml.Save(AppStartupPath & "\" & CONFIG_FILE)

            ' The signing flag and modes come from HKEY_LOCAL_MACHINE\UserInfo; a missing flag
            ' counts as "0", and the mode values go through CheckNullNumberInt.
            glbIsSignDigital = RegReadRegistry(Microsoft.Win32.RegistryHive.LocalMachine, "UserInfo", "Key_sign", "")
            If glbIsSignDigital = "" Then
                glbIsSignDigital = "0"
            End If

            glbSign_Client = CheckNullNumberInt(RegReadRegistry(Microsoft.Win32.RegistryHive.LocalMachine, "UserInfo", "Key_sign_Client", ""))
            glbSign_Server = CheckNullNumberInt(RegReadRegistry(Microsoft.Win32.RegistryHive.LocalMachine, "UserInfo", "Key_sign_Server", ""))
            glbSign_Service = CheckNullNumberInt(RegReadRegistry(Microsoft.Win32.RegistryHive.LocalMachine, "UserInfo", "Key_sign_Service", ""))
            glbSign_Service_Url = CheckNullString(GetSYSPARA_String_ByDN("Key_sign_Service_Url"))

            ' So le lam tron (tam thoi fix cung)
            glbLAM_TRON_LUONG = 2
            glbLAM_TRON_DGIAKB = 4
            glbLAM_TRON_TRIGIA_KB = 4
            glbLAM_TRON_DGIA_TT = 4
            glbLAM_TRON_TRIGIA_TT = 0
            glbLAM_TRON_DINHMUC = 6
            glbLAM_TRON_PHANBOPHI = 4
            glbLAM_TRON_KHAC = 4
            glbCHU_HOA = "1"
            glbLamTron = glbLAM_TRON_KHAC

            ' Tham so thong tin hop dong
            glbSO_HOP_DONG_IN = CheckNullValueSetDefault(readFormFileConfig(xml, CONFIG_NODE_EINVOICE & "SO_HOP_DONG_IN"), "")
            glbNGAY_HOP_DONG_IN = CheckNullValueSetDefault(readFormFileConfig(xml, CONFIG_NODE_EINVOICE & "NGAY_HOP_DONG_IN"), "")

            ' The current glbGuiBanTheHien is passed as text into GetSetHLU_XML together with the
            ' key name, and the result is converted back to a number.
            glbGuiBanTheHien = CheckNullNumber(GetSetHLU_XML(APP_NAME, CStr(glbGuiBanTheHien), "GUI_BAN_THE_HIEN", ""))

            CheckFont()

        Catch ex As Exception
            ErrHandle(ex, "LoadApp")
        End Try
    End Sub

#End Region

End Class
