''' <summary>
''' The SQL helpers of each connection (main, CRM, Orther, SQLImport) round-tripping rows through
''' the stand-in, LogActionUser, and the rules they rest on: the slow-query log, service mode and
''' the error dialog of a failing query.
''' </summary>
Public Class SqlHelperTests
    Implements IClassFixture(Of StandInFixture)

    Private ReadOnly _fixture As StandInFixture

    Public Sub New(fixture As StandInFixture)
        _fixture = fixture
    End Sub

    ''' <summary>
    ''' This gives a snapshot of SYSPARA as "Code=ECUSString" pairs sorted by Code and joined with
    ''' commas; an empty table gives "". It reads over its own connection, so it sees what was
    ''' actually stored.
    ''' </summary>
    Private Shared Function Codes(cs As String) As String
        Return String.Join(",", StandInFixture.Query(cs, "SELECT Code, ECUSString FROM SYSPARA ORDER BY Code").Rows.Cast(Of DataRow).Select(Function(r) r("Code") & "=" & r("ECUSString")))
    End Function

    <Fact>
    Public Sub MainConnection_RoundTripsRows()
        Dim cs As String = Nothing
        Using driver As New DialogDriver()
            Dim app As clsMyApp = _fixture.ConnectedApp(cs)
            ' The parameters are Nothing and the timeout is 60; the result is the number of rows
            ' affected.
            Assert.Equal(1, app.SQLExecuteSQL("INSERT INTO SYSPARA (Code, ECUSString) VALUES ('A', 'mot')", Nothing, 60))
            Dim firstId As Long = app.SQLGetLastID("SYSPARA")
            Assert.Equal(1, app.SQLExecuteSQL("INSERT INTO SYSPARA (Code, ECUSString) VALUES ('B', 'hai')", Nothing, 60))
            ' SQLGetLastID after each insert rises by exactly one, as the identity advances.
            Assert.Equal(firstId + 1, app.SQLGetLastID("SYSPARA"))
            Assert.Equal(2, CInt(app.SQLExecuteScalar("SELECT COUNT(*) FROM SYSPARA")))
            Assert.Equal("hai", app.SQLOpenFirstDataRow("SELECT * FROM SYSPARA WHERE Code = 'B'", "SYSPARA")("ECUSString"))

            Dim ds As DataSet = app.SQLOpenDataSet("SELECT * FROM SYSPARA ORDER BY Code", "SYSPARA", 60)
            ds.Tables("SYSPARA").Rows(0)("ECUSString") = "MOT"
            ds.Tables("SYSPARA").Rows(1).Delete()
            ds.Tables("SYSPARA").Rows.Add(DBNull.Value, Nothing, "C", "ba")
            Assert.Equal(3, app.SQLUpdateDataset("SELECT * FROM SYSPARA", "SYSPARA", ds))
            Assert.Equal("A=MOT,C=ba", Codes(cs))
            Assert.Equal(2, app.SQLOpenDataTable("SELECT * FROM SYSPARA", "SYSPARA").Rows.Count)
            ' Without a command, adapter or connection the call gives Nothing.
            Assert.Null(app.SQLExecuteWithTransaction("SELECT 1", clsMyAppParent.TypeExecuteSQL.ExecuteScalar, Nothing, Nothing, Nothing))
            Assert.Empty(driver.Unexpected)
        End Using
    End Sub

    <Fact>
    Public Sub CrmConnection_RoundTripsRows()
        Dim cs As String = Nothing
        Using driver As New DialogDriver()
            ' LoadedApp is used instead of ConnectedApp so the test opens the CRM connection
            ' itself while the slow-query log is on.
            Dim app As clsMyApp = _fixture.LoadedApp(cs)
            ' With the slow-query log on, the date format statement of the open shows in the log.
            Dim logPath As String = Path.Combine(Application.StartupPath, "LOGDB.txt")
            If File.Exists(logPath) Then File.Delete(logPath)
            app.glbGhiLogDB = 1
            ' With a threshold of -1, the test relies on every timed statement being written,
            ' including the one issued by the open.
            app.glbThoiGianGhiLogDB = -1
            Assert.True(app.CRM_SQLOpenConn())
            Assert.Contains("Set dateformat  ymd", File.ReadAllText(logPath))
            ' Logging is turned off again before the CRM calls. A fresh adapter and builder are
            ' assigned before any CRM dataset call.
            app.glbGhiLogDB = 0
            app.CRM_glbDataAdapter = New SqlDataAdapter
            app.CRM_glbBuilder = New SqlCommandBuilder

            Assert.Equal(1, app.CRM_SQLExecuteSQL("INSERT INTO SYSPARA (Code, ECUSString) VALUES ('A', 'mot')"))
            Dim ds As DataSet = app.CRM_SQLOpenDataSet("SELECT * FROM SYSPARA", "SYSPARA")
            ds.Tables("SYSPARA").Rows(0)("ECUSString") = "MOT"
            ' Only one row is changed, so one row is affected.
            Assert.Equal(1, app.CRM_SQLUpdateDataset("SELECT * FROM SYSPARA", "SYSPARA", ds))
            Assert.Equal("A=MOT", Codes(cs))
            Assert.Empty(driver.Unexpected)
        End Using
    End Sub

    <Fact>
    Public Sub OrtherConnection_RoundTripsRows()
        Dim cs As String = Nothing
        Using driver As New DialogDriver()
            Dim app As clsMyApp = _fixture.ConnectedApp(cs)
            ' The Orther connection is pointed at the main server and database, so Codes(cs) sees
            ' its writes.
            app.Orther_glbDatabaseServer = app.glbDatabaseServer
            app.Orther_glbDatabaseName = app.glbDatabaseName
            app.Orther_glbDatabaseUser = "sa"
            Assert.True(app.Orther_SQLOpenConn())
            app.Orther_glbDataAdapter = New SqlDataAdapter
            app.Orther_glbBuilder = New SqlCommandBuilder

            Assert.Equal(1, app.Orther_SQLExecuteSQL("INSERT INTO SYSPARA (Code, ECUSString) VALUES ('A', 'mot')"))
            Assert.Equal("mot", app.Orther_SQLExecuteScalar("SELECT ECUSString FROM SYSPARA WHERE Code = 'A'"))
            Dim ds As DataSet = app.Orther_SQLOpenDataSet("SELECT * FROM SYSPARA", "SYSPARA")
            ds.Tables("SYSPARA").Rows.Add(DBNull.Value, Nothing, "B", "hai")
            ' This connection's update helper is spelled Other_SQLUpdateDataset.
            Assert.Equal(1, app.Other_SQLUpdateDataset("SELECT * FROM SYSPARA", "SYSPARA", ds))
            Assert.Equal("A=mot,B=hai", Codes(cs))
            Assert.Empty(driver.Unexpected)
        End Using
    End Sub

    <Fact>
    Public Sub SqlImportConnection_RoundTripsRows()
        Dim cs As String = Nothing
        Using driver As New DialogDriver()
            Dim app As clsMyApp = _fixture.ConnectedApp(cs)
            ' The SQLImport connection targets the same database, for the same reason as the
            ' Orther test.
            app.glb_SQLDatabaseServer = app.glbDatabaseServer
            app.glb_SQLDatabaseName = app.glbDatabaseName
            app.glb_SQLDatabaseUser = "sa"
            Assert.True(app.SQLImport_OpenConn())
            app.glb_SQLDataAdapter = New SqlDataAdapter
            app.glb_SQLBuilder = New SqlCommandBuilder

            Assert.Equal(1, app.SQLImport_ExecuteSQL("INSERT INTO SYSPARA (Code, ECUSString) VALUES ('A', 'mot')"))
            Assert.Equal(1, CInt(app.SQLImport_ExecuteScalar("SELECT COUNT(*) FROM SYSPARA")))
            Assert.Equal("mot", app.SQLImport_OpenDataTable("SELECT * FROM SYSPARA", "SYSPARA").Rows(0)("ECUSString"))
            Dim ds As DataSet = app.SQLImport_OpenDataSet("SELECT * FROM SYSPARA", "SYSPARA")
            ds.Tables("SYSPARA").Rows(0).Delete()
            Assert.Equal(1, app.SQLImport_UpdateDataset("SELECT * FROM SYSPARA", "SYSPARA", ds))
            ' Deleting the only row leaves SYSPARA empty, so Codes gives "".
            Assert.Equal("", Codes(cs))
            Assert.Empty(driver.Unexpected)
        End Using
    End Sub

    <Fact>
    Public Sub LogActionUser_WritesARowToSysUserLog()
        Dim cs As String = Nothing
        Using driver As New DialogDriver()
            Dim app As clsMyApp = _fixture.ConnectedApp(cs)
            app.glbSessionID = "S1"
            app.LogActionUser("THEM_HD", "Root", "Hóa đơn 0000001", app.glbSessionID, "HD-1", "ghi chú")
            Assert.Empty(driver.Unexpected)
        End Using
        Dim log As DataTable = StandInFixture.Query(cs, "SELECT * FROM SYSUSERLOG")
        Assert.Equal(1, log.Rows.Count)
        Dim row As DataRow = log.Rows(0)
        Assert.Equal({"Root", "THEM_HD", "Hóa đơn 0000001", "HD-1", "ghi chú", "S1"},
                     {row("USERNAME"), row("THAO_TAC"), row("MUC_VIEC"), row("CHUNG_TU"), row("GHI_CHU"), row("SESSIONID")})
        ' The five-minute window tolerates clock differences between the test and the database
        ' server.
        Assert.InRange(CDate(row("THOI_GIAN")), Date.Now.AddMinutes(-5), Date.Now.AddMinutes(5))
    End Sub

    <Fact>
    Public Sub SlowQueries_AreLoggedOnlyWhenLoggingIsOn()
        Dim cs As String = Nothing
        Dim marker As String = Guid.NewGuid().ToString("N")
        Dim logPath As String = Path.Combine(Application.StartupPath, "LOGDB.txt")
        Using driver As New DialogDriver()
            Dim app As clsMyApp = _fixture.ConnectedApp(cs)
            ' Every query is timed over the -1 threshold. The first runs before logging is
            ' switched on, the second after, so only the second may reach LOGDB.txt.
            app.glbThoiGianGhiLogDB = -1
            app.SQLOpenDataTable("SELECT 'off" & marker & "'", "T")
            app.glbGhiLogDB = 1
            app.SQLOpenDataSet("SELECT 'on" & marker & "'", "T", 60)
            Assert.Empty(driver.Unexpected)
        End Using
        Dim log As String = File.ReadAllText(logPath)
        ' The logged line has "s - " directly before the SQL text.
        Assert.Contains("s - SELECT 'on" & marker & "'", log)
        Assert.DoesNotContain("off" & marker, log)
    End Sub

    <Fact>
    Public Sub ServiceMode_SendsNoSql()
        Dim cs As String = Nothing
        Using driver As New DialogDriver()
            Dim app As clsMyApp = _fixture.ConnectedApp(cs)
            app.glbIsUsingService = " IsService "
            Assert.Equal(0, app.SQLExecuteSQL("INSERT INTO SYSPARA (Code) VALUES ('A')", Nothing, 60))
            ' Service mode gives an empty DataSet and an empty DataTable, not Nothing.
            Assert.Equal(0, app.SQLOpenDataSet("SELECT * FROM SYSPARA", "SYSPARA", 60).Tables.Count)
            Assert.Equal(0, app.SQLOpenDataTable("SELECT * FROM SYSPARA", "SYSPARA").Columns.Count)
            Assert.Empty(driver.Unexpected)
        End Using
        Assert.Equal("", Codes(cs))
    End Sub

    <Fact>
    Public Sub FailingQuery_ShowsTheErrorDialogAndGivesNothing()
        Dim cs As String = Nothing
        Dim description As String = ""
        Dim ds As DataSet
        Using driver As New DialogDriver(Function(f)
                                             If f.Name <> "frmErrHandle" Then Return False
                                             description = DialogDriver.Text(f, "txtErrorDescription")
                                             DialogDriver.Click(f, "cmdDong")
                                             Return True
                                         End Function)
            Dim app As clsMyApp = _fixture.ConnectedApp(cs)
            ds = app.SQLOpenDataSet("SELECT * FROM KHONG_CO_BANG", "T", 60)
            ' Exactly one dialog opens for the failing query.
            Assert.Equal({"frmErrHandle"}, driver.Seen)
        End Using
        Assert.Null(ds)
        ' The description starts the failing SQL with "SQL error: ".
        Assert.Contains("SQL error: SELECT * FROM KHONG_CO_BANG", description)
    End Sub

End Class
