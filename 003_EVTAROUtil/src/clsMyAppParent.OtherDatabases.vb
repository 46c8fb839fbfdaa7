' Loads one company's invoice-authentication settings and mail-server settings into global fields,
' and provides SQL Server helpers for four separate connections: CRM, Asia, Orther and the EVTARO
' import link. Each link has its own shared connection, command, data adapter, command builder and
' connected flag. The open-connection function for a link has to run first, because it sets the
' flag that every other helper checks before touching the database. When the flag is set, the
' helpers reopen a closed connection and route each statement through the link's shared command
' and adapter. Failures are handled differently per link: CRM rethrows, while the others pass the
' error to ErrHandle and return Nothing or -1, and Orther and the import link also retry once on
' transport-level errors.
Option Strict Off
Option Explicit On

Imports System
Imports VB = Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Text
Imports System.Security
Imports System.Security.Cryptography

Partial Public Class clsMyAppParent
#Region " ACCESS CONNECTION VARIABLES "


    'SQL

    'SQL

#End Region


    ''' <summary>
    ''' The values are numbered explicitly so the integers stored or compared elsewhere stay fixed
    ''' if members are reordered.
    ''' </summary>
    Public Enum ThongTu
        TT32 = 0
        TT68 = 1
        TT32KhuyenNghi = 2
        TT78 = 3
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so a variable left at its default of 0 matches no member.
    ''' </summary>
    Public Enum TypeExecuteSQL
        ExecuteScalar = 1
        ExecuteNonQuery = 2
        ExecuteReturnDataset = 3
        ExecuteReturnDatatable = 4
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so an unset value of 0 matches no member.
    ''' </summary>
    Public Enum MyDataType
        StringType = 1
        NumericType = 2
        DateType = 3
        NumericType0 = 4
    End Enum

    ''' <summary>
    ''' Finds the DCONFIG_XACTHUC row for the company in Key_MADN and copies its columns into
    ''' globals. If the query returns Nothing or no rows, the globals keep their previous values.
    ''' </summary>
    Public Sub LoadHoaDonXacThucConfig()
        ' Single quotes in the key are doubled so the value stays inside the quoted literal; for
        ' example, O'B is sent as O''B.
        strSQL = "select * from DCONFIG_XACTHUC where MA_SO_THUE ='" & Replace(Key_MADN, "'", "''") & "'"
        Dim ds As DataSet = SQLOpenDataSet(strSQL, "TABLE", 60)
        If ds Is Nothing Then
            Exit Sub
        End If

        ' Only the first row is read. Concatenating a field with "" turns DBNull into an empty
        ' string, so a NULL column never throws here.
        If ds.Tables(0).Rows.Count > 0 Then
            If ds.Tables(0).Rows(0)("PRE_SYSTEMCODE") & "" <> "" Then glbPRE_SYSTEMCODE = ds.Tables(0).Rows(0)("PRE_SYSTEMCODE") & ""
            glbCHUOI_BAO_MAT = ds.Tables(0).Rows(0)("CHUOI_BAO_MAT") & ""
            ' CheckNullNumber is applied first so that CLng gets a number for a NULL MAX_INV.
            glbMaxInvoiceTransaction = CLng(CheckNullNumber(ds.Tables(0).Rows(0)("MAX_INV")))
            glbPRE_SYSTEMCODE = CheckNullString(ds.Tables(0).Rows(0)("PRE_SYSTEMCODE"))
            EVTARO_SYSTEMCODE = CheckNullString(ds.Tables(0).Rows(0)("SYSTEM_CODE"))
        End If
    End Sub

    ''' <summary>
    ''' Reads the SERVERMAIL row for the company into the mail globals. A missing row blanks all
    ''' four globals, while a failed query (Nothing) leaves them as they were.
    ''' </summary>
    Public Sub LoadMailServerConfig()
        Dim Tb As New DataTable
        Try
            strSQL = "select * from SERVERMAIL where MA_DV='" + Replace(Key_MADN, "'", "''") + "'"
            Tb = SQLOpenDataTable(strSQL, "TABLE")
            If Tb Is Nothing Then
                Exit Sub
            End If
            If Tb.Rows.Count > 0 Then
                glbHost_Mail = Tb.Rows(0)("ServerMailIP") & ""
                glbServerMailName = Tb.Rows(0)("ServerMailAddress") & ""
                ' The password column is held as Base64 and is decoded here. If decoding fails,
                ' the password becomes an empty string, but the other three values are still set.
                glbServerMailPass = ConvertBase64StringToString(Tb.Rows(0)("ServerMailPassword") & "")
                ' The port is kept as text and is not converted to a number at this point.
                glbHost_Port = Tb.Rows(0)("ServerMailPort") & ""
            Else
                glbHost_Mail = ""
                glbServerMailName = ""
                glbServerMailPass = ""
                ' All four values are cleared together, so a company with no mail row does not
                ' inherit settings loaded for an earlier company.
                glbHost_Port = ""
            End If
        Catch ex As Exception

            ErrHandle(ex, "LoadMailServerConfig", "")
        End Try
    End Sub


    ''' <summary>
    ''' Decodes Base64 and reads the bytes as ASCII; for example, "QUJD" gives bytes 65, 66, 67,
    ''' which is "ABC". Bytes above 127 become "?". Malformed input is reported through ErrHandle,
    ''' and the function returns an empty string instead of throwing.
    ''' </summary>
    Public Function ConvertBase64StringToString(ByVal strInput As String) As String
        Dim strResult As String = String.Empty

        Try
            Dim base64EncodedBytes = System.Convert.FromBase64String(strInput)
            strResult = System.Text.Encoding.ASCII.GetString(base64EncodedBytes)
        Catch Ex As Exception
            ErrHandle(Ex, "ConvertBase64StringToString", "")
        End Try

        Return strResult
    End Function

#Region "KIỂU KHỞI TẠO"

#Region "SQL SERVER"

    ''' <summary>
    ''' Builds a SQL-authentication connection string from the four CRM_glb fields and opens a new
    ''' connection, replacing any earlier one. Any failure is rethrown, so a call that returns at
    ''' all returns True.
    ''' </summary>
    Public Function CRM_SQLOpenConn() As Boolean


        Dim isConnected As Boolean = False
        CRM_glbSqlConnectionString = String.Empty

        Try
            CRM_glbConn = New SqlConnection
            CRM_glbSqlConnectionString = String.Format("Server={0};Database={1};User ID={2};Password={3};Trusted_Connection=False;", CRM_glbDatabaseServer, CRM_glbDatabaseName, CRM_glbDatabaseUser, CRM_glbDatabasePassword)
            CRM_glbConn.ConnectionString = CRM_glbSqlConnectionString
            CRM_glbConn.Open()
            isConnected = True

            ' The flag has to be set before the next call, because CRM_SQLExecuteSQL returns 0
            ' without running anything while the flag is False.
            CRM_glbIsConnnected = isConnected
            ' Setting the session date format to year-month-day makes date literals embedded in
            ' later SQL strings parse the same way whatever the server's language setting is.
            CRM_SQLExecuteSQL("Set dateformat  ymd ", Nothing)

        Catch ex As Exception
            Throw ex
        End Try

        Return isConnected
    End Function

    ''' <summary>
    ''' Fills a new DataSet through the shared CRM adapter, putting the rows under strTableName. It
    ''' returns Nothing when the link was never opened, and rethrows any database error to the
    ''' caller.
    ''' </summary>
    Public Function CRM_SQLOpenDataSet(ByVal strSQL As String, ByVal strTableName As String) As DataSet
        Dim ds As New DataSet

        ' ghi thoi gian doc data
        Dim iTimeStart As DateTime
        Dim iTimeEnd As DateTime
        Try
            ' A link that was never opened gives Nothing instead of an exception, so callers must
            ' check for Nothing.
            If CRM_glbIsConnnected = False Then Return Nothing
            'Nếu đóng thì mở
            If Not CRM_glbConn.State = ConnectionState.Closed Then
            Else
                CRM_glbConn.Open()
            End If
            iTimeStart = DateTime.Now

            ' A new command is created on each call, and it replaces the shared CRM_glbCommand
            ' that CRM_SQLUpdateDataset later reuses.
            CRM_glbCommand = CRM_glbConn.CreateCommand
            CRM_glbCommand.CommandText = strSQL
            CRM_glbCommand.Connection = CRM_glbConn

            CRM_glbDataAdapter.SelectCommand = CRM_glbCommand
            CRM_glbDataAdapter.Fill(ds, strTableName)

            iTimeEnd = DateTime.Now
            ' Elapsed time is measured in seconds. With logging on (glbGhiLogDB = 1) and a
            ' threshold of 2, a 2.6-second query is logged and CLng rounds its duration to 3; a
            ' 1.9-second query is not logged.
            Dim iDiff As Double = (iTimeEnd - iTimeStart).TotalSeconds
            If glbGhiLogDB = 1 Then
                If iDiff > glbThoiGianGhiLogDB Then
                    LogDBSql(iTimeStart, CLng(iDiff), strSQL)
                End If
            End If
        Catch ex As Exception
            ds = Nothing
            Throw (ex)
        End Try

        Return ds
    End Function
    ''' <summary>
    ''' Writes the pending changes in dsData.Tables(strTableName) back to the CRM database, using
    ''' commands the builder derives from strSQL. It returns the number of rows updated, or -1 after
    ''' ErrHandle on any error. It does not check the connected flag and does not reopen the
    ''' connection.
    ''' </summary>
    Public Function CRM_SQLUpdateDataset(ByVal strSQL As String, ByVal strTableName As String, ByVal dsData As DataSet) As Integer
        Dim RetVal As Integer = -1

        ' ghi thoi gian doc data
        Dim iTimeStart As DateTime
        Try
            'Dispose bin
            CRM_glbBuilder.Dispose()
            ' This reuses the command object left by the last CRM open or execute call, so one of
            ' those must have run first.
            CRM_glbCommand.CommandText = strSQL
            CRM_glbCommand.Connection = CRM_glbConn

            ' The command builder generates its INSERT, UPDATE and DELETE statements from this
            ' select, so strSQL must select from a single table and include its key columns.
            CRM_glbDataAdapter.SelectCommand = CRM_glbCommand
            CRM_glbBuilder.DataAdapter = CRM_glbDataAdapter
            ' With OverwriteChanges, the generated UPDATE and DELETE statements match rows by
            ' primary key only, so a row changed by someone else since it was read is still
            ' overwritten.
            CRM_glbBuilder.ConflictOption = ConflictOption.OverwriteChanges
            ' The bracket quoting lets column names that contain spaces or reserved words appear
            ' in the generated statements.
            CRM_glbBuilder.QuotePrefix = "["
            CRM_glbBuilder.QuoteSuffix = "]"

            ' Requesting the insert command makes the builder generate its commands from the
            ' schema of the select before Update runs. The generated text replaces strSQL.
            strSQL = CRM_glbBuilder.GetInsertCommand().CommandText

            iTimeStart = DateTime.Now

            RetVal = CRM_glbDataAdapter.Update(dsData, strTableName)
        Catch ex As Exception
            ErrHandle(ex, "SQLUpdateDataset", "Table name: " & strTableName)
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Runs a statement that returns no rows and gives back its row count. The count is -1 for
    ''' statements such as SET. It returns 0 when the link was never opened, which callers cannot
    ''' tell apart from zero affected rows. Errors are rethrown.
    ''' </summary>
    Public Function CRM_SQLExecuteSQL(ByVal strSQL As String, Optional ByVal trans As SqlTransaction = Nothing) As Integer
        Dim RetVal = 0
        ' ghi thoi gian doc data
        Dim iTimeStart As DateTime
        Dim iTimeEnd As DateTime
        Try
            If CRM_glbIsConnnected = False Then Return RetVal
            'Nếu đóng thì mở
            If Not CRM_glbConn.State = ConnectionState.Closed Then
            Else
                CRM_glbConn.Open()
            End If

            CRM_glbCommand = CRM_glbConn.CreateCommand
            ' A transaction is attached only when one is passed; it must belong to CRM_glbConn.
            If Not trans Is Nothing Then
                CRM_glbCommand.Transaction = trans
            End If

            iTimeStart = DateTime.Now
            CRM_glbCommand.CommandText = strSQL
            RetVal = CRM_glbCommand.ExecuteNonQuery
            iTimeEnd = DateTime.Now
            Dim iDiff As Double = (iTimeEnd - iTimeStart).TotalSeconds
            ' Slow statements are logged using the same rule as CRM_SQLOpenDataSet.
            If glbGhiLogDB = 1 Then
                If iDiff > glbThoiGianGhiLogDB Then
                    LogDBSql(iTimeStart, CLng(iDiff), strSQL)
                End If
            End If
        Catch ex As Exception
            RetVal = -1
            Throw (ex)
        End Try

        Return RetVal
    End Function

#End Region

#Region "Asia SQL Database"

    ''' <summary>
    ''' Fills a new DataTable from the Asia connection and then names it strTableName. A link that
    ''' was never opened and a failed query both return Nothing; only the failure is also reported
    ''' through ErrHandle.
    ''' </summary>
    Public Function Asia_SQLOpenDataTable(ByVal strSQL As String, ByVal strTableName As String) As DataTable
        Dim tb As New DataTable
        Try
            If Not Asia_glbIsConnnected Then Return Nothing
            If Asia_glbConn.State = ConnectionState.Closed Then
                Asia_glbConn.Open()
            End If
            Asia_glbCommand = Asia_glbConn.CreateCommand
            Asia_glbCommand.CommandText = strSQL
            Asia_glbCommand.Connection = Asia_glbConn
            Asia_glbDataAdapter.SelectCommand = Asia_glbCommand
            Asia_glbDataAdapter.Fill(tb)
            tb.TableName = strTableName
        Catch ex As Exception
            tb = Nothing
            ErrHandle(ex, "SQLOpenDataTable", "SQL error: " & strSQL)
        End Try
        Return tb
    End Function


#End Region

#Region "Orther SQL Database"
    ''' <summary>
    ''' Returns the first column of the first row: Nothing when the query yields no rows, and DBNull
    ''' when that value is NULL. It also returns Nothing when the link was never opened.
    ''' </summary>
    Public Function Orther_SQLExecuteScalar(ByVal strSQL As String) As Object
        ' Because RetVal starts as a new plain Object, a failed query returns that non-Nothing
        ' Object after ErrHandle, not Nothing.
        Dim RetVal As New Object
        Try
            If Not Orther_glbIsConnnected Then Return Nothing

            If Not Orther_glbConn.State = ConnectionState.Closed Then
            Else
                Orther_glbConn.Open()
            End If
            Orther_glbCommand = Orther_glbConn.CreateCommand
            Orther_glbCommand.CommandText = strSQL
            RetVal = Orther_glbCommand.ExecuteScalar
        Catch ex As Exception
            ErrHandle(ex, "Orther_SQLExecuteScalar", "SQL error: " & strSQL)
        End Try

        Return RetVal
    End Function
    ''' <summary>
    ''' Behaves like CRM_SQLExecuteSQL, except that errors are not rethrown: one retry is made for
    ''' transport-level failures, and every other error gives -1.
    ''' </summary>
    Public Function Orther_SQLExecuteSQL(ByVal strSQL As String, Optional ByVal trans As SqlTransaction = Nothing) As Integer
        Dim RetVal = 0
        Try
            If Not Orther_glbIsConnnected Then
                Return RetVal
            End If

            If Not Orther_glbConn.State = ConnectionState.Closed Then
            Else
                Orther_glbConn.Open()
            End If
            Orther_glbCommand = Orther_glbConn.CreateCommand
            If Not trans Is Nothing Then
                Orther_glbCommand.Transaction = trans
            End If

            Orther_glbCommand.CommandText = strSQL
            RetVal = Orther_glbCommand.ExecuteNonQuery
        Catch ex As Exception
            ' Only a failure whose message text contains "A transport-level" is retried. It is
            ' retried once, on a fresh command after reopening the dropped connection. If the retry
            ' fails, that error is not caught here and reaches the caller without going through
            ' ErrHandle.
            If ex.Message.Contains("A transport-level") Then
                ' The connection is reopened only if the failure left it closed. Opening a
                ' connection that is already open would throw.
                If Orther_glbConn.State = ConnectionState.Closed Then Orther_glbConn.Open()
                Orther_glbCommand = Orther_glbConn.CreateCommand
                If Not trans Is Nothing Then
                    Orther_glbCommand.Transaction = trans
                End If

                Orther_glbCommand.CommandText = strSQL
                RetVal = Orther_glbCommand.ExecuteNonQuery
                Return RetVal
            End If

            ' For errors other than a transport-level failure, the caller gets -1 and the SQL text
            ' is passed to ErrHandle.
            RetVal = -1
            ErrHandle(ex, "SQLExecuteSQL", "SQL error: " & strSQL)
        End Try
        Return RetVal
    End Function
    ''' <summary>
    ''' Fills a DataSet from the Orther connection under strTableName. It returns Nothing if the
    ''' link was never opened or the query fails.
    ''' </summary>
    Public Function Orther_SQLOpenDataSet(ByVal strSQL As String, ByVal strTableName As String) As DataSet
        Dim ds As New DataSet
        Try

            If Not Orther_glbIsConnnected Then Return Nothing
            If Not Orther_glbConn.State = ConnectionState.Closed Then
            Else
                Orther_glbConn.Open()
            End If

            Orther_glbCommand = Orther_glbConn.CreateCommand
            Orther_glbCommand.CommandText = strSQL
            Orther_glbCommand.Connection = Orther_glbConn

            Orther_glbDataAdapter.SelectCommand = Orther_glbCommand
            Orther_glbDataAdapter.Fill(ds, strTableName)
        Catch ex As Exception
            ' On a transport-level failure, the connection is reopened and the same command is run
            ' once more, filling the same DataSet. Any exception raised during this retry
            ' propagates to the caller.
            If ex.Message.Contains("A transport-level") Then
                Orther_glbConn.Open()

                Orther_glbCommand.CommandText = strSQL
                Orther_glbCommand.Connection = Orther_glbConn

                Orther_glbDataAdapter.SelectCommand = Orther_glbCommand
                Orther_glbDataAdapter.Fill(ds, strTableName)
                Return ds
            End If

            ds = Nothing
            ErrHandle(ex, "SQLOpenDataSet", "SQL error: " & strSQL)
        End Try

        Return ds
    End Function
    ''' <summary>
    ''' Runs the named stored procedure with the given parameters. Each result set goes into its own
    ''' table, named by the adapter's defaults: "Table", "Table1" and so on.
    ''' </summary>
    Public Function Orther_SQLOpenDataSetByStored(ByVal StoredName As String, ByVal Para() As SqlParameter) As DataSet
        Dim ds As New DataSet
        Try

            If Not Orther_glbIsConnnected Then Return Nothing
            If Not Orther_glbConn.State = ConnectionState.Closed Then
            Else
                Orther_glbConn.Open()
            End If

            Orther_glbCommand = Orther_glbConn.CreateCommand
            Orther_glbCommand.CommandText = StoredName
            Orther_glbCommand.CommandType = CommandType.StoredProcedure
            ' Para must be an array. An empty array adds no parameters, while Nothing throws
            ' inside the Try, which ends in ErrHandle and a Nothing result.
            If Para.Length > 0 Then
                For Each _P As SqlParameter In Para
                    Orther_glbCommand.Parameters.Add(_P)
                Next
            End If
            Orther_glbCommand.Connection = Orther_glbConn

            Orther_glbDataAdapter.SelectCommand = Orther_glbCommand
            Orther_glbDataAdapter.Fill(ds)
        Catch ex As Exception
            ' The retry reuses the command from the first attempt, so its CommandType and
            ' parameters are still set when Fill runs again.
            If ex.Message.Contains("A transport-level") Then
                Orther_glbConn.Open()

                Orther_glbCommand.CommandText = StoredName
                Orther_glbCommand.Connection = Orther_glbConn

                Orther_glbDataAdapter.SelectCommand = Orther_glbCommand
                Orther_glbDataAdapter.Fill(ds)
                Return ds
            End If

            ds = Nothing
            ErrHandle(ex, "SQLOpenDataSet", "SQL error: " & strSQL)
        End Try

        Return ds
    End Function
    ''' <summary>
    ''' Orther counterpart of CRM_SQLUpdateDataset: it returns the number of rows updated, or -1
    ''' after ErrHandle, and it also logs slow updates.
    ''' </summary>
    Public Function Other_SQLUpdateDataset(ByVal strSQL As String, ByVal strTableName As String, ByVal dsData As DataSet) As Integer
        Dim RetVal As Integer = -1

        ' ghi thoi gian doc data
        Dim iTimeStart As DateTime
        Dim iTimeEnd As DateTime
        Try
            'Dispose bin
            Orther_glbBuilder.Dispose()
            Orther_glbCommand.CommandText = strSQL
            Orther_glbCommand.Connection = Orther_glbConn
            ' CommandTimeout is measured in seconds, so this allows the select to run for up to
            ' 60000 seconds, about 16.7 hours.
            Orther_glbCommand.CommandTimeout = 60000

            Orther_glbDataAdapter.SelectCommand = Orther_glbCommand
            Orther_glbBuilder.DataAdapter = Orther_glbDataAdapter
            Orther_glbBuilder.ConflictOption = ConflictOption.OverwriteChanges
            Orther_glbBuilder.QuotePrefix = "["
            Orther_glbBuilder.QuoteSuffix = "]"
            ' Timing starts before the builder generates its commands, so the logged duration
            ' includes that generation as well as the Update.
            iTimeStart = DateTime.Now
            strSQL = Orther_glbBuilder.GetInsertCommand().CommandText

            RetVal = Orther_glbDataAdapter.Update(dsData, strTableName)
            iTimeEnd = DateTime.Now
            Dim iDiff As Double = (iTimeEnd - iTimeStart).TotalSeconds
            If glbGhiLogDB = 1 Then
                If iDiff > glbThoiGianGhiLogDB Then

                    ' The logged text is the generated INSERT statement, not the select, prefixed
                    ' with the method name so these entries can be told apart in the log.
                    LogDBSql(iTimeStart, CLng(iDiff), "Other_SQLUpdateDataset:" & strSQL)
                End If
            End If
        Catch ex As Exception
            ErrHandle(ex, "Other_SQLUpdateDataset", "Table name: " & strTableName)
        End Try
        Return RetVal
    End Function
    ''' <summary>
    ''' Opens a new Orther connection and sets the date format, in the same order as
    ''' CRM_SQLOpenConn. Unlike that function, any exception is discarded and the function returns
    ''' False.
    ''' </summary>
    Public Function Orther_SQLOpenConn() As Boolean
        Dim isConnected As Boolean = False
        Orther_glbSqlConnectionString = String.Empty

        Try
            Orther_glbConn = New SqlConnection
            Orther_glbSqlConnectionString = String.Format("Server={0};Database={1};User ID={2};Password={3};Trusted_Connection=False;", Orther_glbDatabaseServer, Orther_glbDatabaseName, Orther_glbDatabaseUser, Orther_glbDatabasePassword)
            Orther_glbConn.ConnectionString = Orther_glbSqlConnectionString
            Orther_glbConn.Open()
            isConnected = True

            ' The flag is written only after Open succeeds; if Open fails, the flag keeps whatever
            ' value it already had.
            Orther_glbIsConnnected = isConnected
            ' If this SET statement fails, Orther_SQLExecuteSQL handles the error itself, so the
            ' function still returns True.
            Orther_SQLExecuteSQL("Set dateformat  ymd ", Nothing)

        Catch ex As Exception

        End Try

        Return isConnected
    End Function

#End Region

#Region "SQL EVTARO Database"

    ''' <summary>
    ''' Same flow as Asia_SQLOpenDataTable, but on the import connection.
    ''' </summary>
    Public Function SQLImport_OpenDataTable(ByVal strSQL As String, ByVal strTableName As String) As DataTable
        Dim tb As New DataTable
        Try
            If Not glb_SQLIsConnnected Then Return Nothing
            If glb_SQLConn.State = ConnectionState.Closed Then
                glb_SQLConn.Open()
            End If
            glb_SQLCommand = glb_SQLConn.CreateCommand
            glb_SQLCommand.CommandText = strSQL
            glb_SQLCommand.Connection = glb_SQLConn
            glb_SQLDataAdapter.SelectCommand = glb_SQLCommand
            glb_SQLDataAdapter.Fill(tb)
            tb.TableName = strTableName
        Catch ex As Exception
            tb = Nothing
            ErrHandle(ex, "SQLImport_OpenDataTable", "SQL error: " & strSQL)
        End Try
        Return tb
    End Function
    ''' <summary>
    ''' Same result rules as Orther_SQLExecuteScalar: Nothing for a link that was never opened or
    ''' for no rows, and a plain non-Nothing Object after an error.
    ''' </summary>
    Public Function SQLImport_ExecuteScalar(ByVal strSQL As String) As Object
        Dim RetVal As New Object
        Try
            If Not glb_SQLIsConnnected Then Return Nothing

            If Not glb_SQLConn.State = ConnectionState.Closed Then
            Else
                glb_SQLConn.Open()
            End If
            glb_SQLCommand = glb_SQLConn.CreateCommand
            glb_SQLCommand.CommandText = strSQL
            RetVal = glb_SQLCommand.ExecuteScalar
        Catch ex As Exception
            ErrHandle(ex, "SQLImport_ExecuteScalar", "SQL error: " & strSQL)
        End Try

        Return RetVal
    End Function
    ''' <summary>
    ''' Import-link version of Orther_SQLExecuteSQL: it returns 0 when the link was never opened,
    ''' the row count on success, and -1 after ErrHandle for errors other than a transport-level
    ''' failure.
    ''' </summary>
    Public Function SQLImport_ExecuteSQL(ByVal strSQL As String, Optional ByVal trans As SqlTransaction = Nothing) As Integer
        Dim RetVal = 0
        Try
            If Not glb_SQLIsConnnected Then
                Return RetVal
            End If

            If Not glb_SQLConn.State = ConnectionState.Closed Then
            Else
                glb_SQLConn.Open()
            End If
            glb_SQLCommand = glb_SQLConn.CreateCommand
            If Not trans Is Nothing Then
                glb_SQLCommand.Transaction = trans
            End If

            glb_SQLCommand.CommandText = strSQL
            RetVal = glb_SQLCommand.ExecuteNonQuery
        Catch ex As Exception
            ' This gives one retry after reopening the dropped connection, matched on the message
            ' text. A second failure propagates to the caller instead of returning -1.
            If ex.Message.Contains("A transport-level") Then
                If glb_SQLConn.State = ConnectionState.Closed Then glb_SQLConn.Open()
                glb_SQLCommand = glb_SQLConn.CreateCommand
                If Not trans Is Nothing Then
                    glb_SQLCommand.Transaction = trans
                End If

                glb_SQLCommand.CommandText = strSQL
                RetVal = glb_SQLCommand.ExecuteNonQuery
                Return RetVal
            End If

            ' The -1 result and the ErrHandle report apply only to errors other than a
            ' transport-level failure.
            RetVal = -1
            ErrHandle(ex, "SQLExecuteSQL", "SQL error: " & strSQL)
        End Try
        Return RetVal
    End Function
    ''' <summary>
    ''' Same flow as Orther_SQLOpenDataSet, including the single retry that propagates any exception
    ''' raised during it.
    ''' </summary>
    Public Function SQLImport_OpenDataSet(ByVal strSQL As String, ByVal strTableName As String) As DataSet
        Dim ds As New DataSet
        Try

            If Not glb_SQLIsConnnected Then Return Nothing
            If Not glb_SQLConn.State = ConnectionState.Closed Then
            Else
                glb_SQLConn.Open()
            End If

            glb_SQLCommand = glb_SQLConn.CreateCommand
            glb_SQLCommand.CommandText = strSQL
            glb_SQLCommand.Connection = glb_SQLConn

            glb_SQLDataAdapter.SelectCommand = glb_SQLCommand
            glb_SQLDataAdapter.Fill(ds, strTableName)
        Catch ex As Exception
            ' Retries once on the same command after reopening the connection; a second failure is
            ' not caught here.
            If ex.Message.Contains("A transport-level") Then
                glb_SQLConn.Open()

                glb_SQLCommand.CommandText = strSQL
                glb_SQLCommand.Connection = glb_SQLConn

                glb_SQLDataAdapter.SelectCommand = glb_SQLCommand
                glb_SQLDataAdapter.Fill(ds, strTableName)
                Return ds
            End If

            ds = Nothing
            ErrHandle(ex, "SQLImport_OpenDataSet", "SQL error: " & strSQL)
        End Try

        Return ds
    End Function
    ''' <summary>
    ''' Stored-procedure fill on the import connection. The rules for Para and the retry behaviour
    ''' are the same as in Orther_SQLOpenDataSetByStored.
    ''' </summary>
    Public Function SQLImport_OpenDataSetByStored(ByVal StoredName As String, ByVal Para() As SqlParameter) As DataSet
        Dim ds As New DataSet
        Try

            If Not glb_SQLIsConnnected Then Return Nothing
            If Not glb_SQLConn.State = ConnectionState.Closed Then
            Else
                glb_SQLConn.Open()
            End If

            glb_SQLCommand = glb_SQLConn.CreateCommand
            glb_SQLCommand.CommandText = StoredName
            glb_SQLCommand.CommandType = CommandType.StoredProcedure
            If Para.Length > 0 Then
                For Each _P As SqlParameter In Para
                    glb_SQLCommand.Parameters.Add(_P)
                Next
            End If
            glb_SQLCommand.Connection = glb_SQLConn

            glb_SQLDataAdapter.SelectCommand = glb_SQLCommand
            glb_SQLDataAdapter.Fill(ds)
        Catch ex As Exception
            ' The retry keeps the parameters already attached to the command from the first
            ' attempt.
            If ex.Message.Contains("A transport-level") Then
                glb_SQLConn.Open()

                glb_SQLCommand.CommandText = StoredName
                glb_SQLCommand.Connection = glb_SQLConn

                glb_SQLDataAdapter.SelectCommand = glb_SQLCommand
                glb_SQLDataAdapter.Fill(ds)
                Return ds
            End If

            ds = Nothing
            ErrHandle(ex, "SQLImport_OpenDataSetByStored", "SQL error: " & strSQL)
        End Try

        Return ds
    End Function
    ''' <summary>
    ''' Import-link counterpart of Other_SQLUpdateDataset, using the same builder setup,
    ''' 60000-second timeout and slow-update logging. It returns -1 after ErrHandle on any error.
    ''' </summary>
    Public Function SQLImport_UpdateDataset(ByVal strSQL As String, ByVal strTableName As String, ByVal dsData As DataSet) As Integer
        Dim RetVal As Integer = -1

        ' ghi thoi gian doc data
        Dim iTimeStart As DateTime
        Dim iTimeEnd As DateTime
        Try
            'Dispose bin
            glb_SQLBuilder.Dispose()
            glb_SQLCommand.CommandText = strSQL
            glb_SQLCommand.Connection = glb_SQLConn
            glb_SQLCommand.CommandTimeout = 60000

            glb_SQLDataAdapter.SelectCommand = glb_SQLCommand
            glb_SQLBuilder.DataAdapter = glb_SQLDataAdapter
            glb_SQLBuilder.ConflictOption = ConflictOption.OverwriteChanges
            glb_SQLBuilder.QuotePrefix = "["
            glb_SQLBuilder.QuoteSuffix = "]"
            iTimeStart = DateTime.Now
            ' Generating the insert command here also replaces strSQL, so the slow-update log
            ' records the INSERT text.
            strSQL = glb_SQLBuilder.GetInsertCommand().CommandText

            RetVal = glb_SQLDataAdapter.Update(dsData, strTableName)
            iTimeEnd = DateTime.Now
            Dim iDiff As Double = (iTimeEnd - iTimeStart).TotalSeconds
            If glbGhiLogDB = 1 Then
                If iDiff > glbThoiGianGhiLogDB Then

                    LogDBSql(iTimeStart, CLng(iDiff), "SQLImport_UpdateDataset:" & strSQL)
                End If
            End If
        Catch ex As Exception
            ErrHandle(ex, "SQLImport_UpdateDataset", "Table name: " & strTableName)
        End Try
        Return RetVal
    End Function
    ''' <summary>
    ''' Opens the import connection, sets its flag and then the date format, swallowing any error so
    ''' that failure returns False. The other SQLImport helpers do nothing until this has succeeded.
    ''' </summary>
    Public Function SQLImport_OpenConn() As Boolean
        Dim isConnected As Boolean = False
        glb_SQLSqlConnectionString = String.Empty

        Try
            glb_SQLConn = New SqlConnection
            glb_SQLSqlConnectionString = String.Format("Server={0};Database={1};User ID={2};Password={3};Trusted_Connection=False;", glb_SQLDatabaseServer, glb_SQLDatabaseName, glb_SQLDatabaseUser, glb_SQLDatabasePassword)
            glb_SQLConn.ConnectionString = glb_SQLSqlConnectionString
            glb_SQLConn.Open()
            isConnected = True

            glb_SQLIsConnnected = isConnected
            ' This must run after the flag is set, because SQLImport_ExecuteSQL returns 0 without
            ' running anything while the flag is False.
            SQLImport_ExecuteSQL("Set dateformat  ymd ", Nothing)

        Catch ex As Exception

        End Try

        Return isConnected
    End Function

#End Region

#End Region


End Class
