Imports System.Net
Imports System.Threading
Imports BRAVOVIA_WS
Imports TestSupport

''' <summary>
''' The local database on the SQL Server stand-in, and the web host (002's host/start) serving, against
''' it, 002's DongBoService and the stand-ins of the central sync server and the database gateway.
''' </summary>
Public NotInheritable Class HostFixture
    Implements IDisposable

    ''' <summary>
    ''' Sql is public so tests can reach the database directly. The host only reaches it through the
    ''' database it was started with.
    ''' </summary>
    Public ReadOnly Sql As SqlStandIn
    Private ReadOnly host As WebHost

    ''' <summary>
    ''' The SQL server must start first, because the host is started against the "LOCALDB" database
    ''' created on it.
    ''' </summary>
    Public Sub New()
        Sql = SqlStandIn.Start()
        host = WebHost.Start(Sql.CreateDatabase("LOCALDB", "local"))
    End Sub

    ''' <summary>
    ''' Url maps a service file name such as "SSDBConnection.asmx" to its address on the running
    ''' host.
    ''' </summary>
    Public Function Url(ByVal asmx As String) As String
        Return host.Url(asmx)
    End Function

    ''' <summary>
    ''' Disposal runs in reverse start order, so the host stops before the database it serves goes
    ''' away.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        host.Dispose()
        Sql.Dispose()
    End Sub
End Class

''' <summary>Each proxy of the library against its server, as the host serves it.</summary>
Public Class HostedServiceTests
    Implements IClassFixture(Of HostFixture)

    ''' <summary>
    ''' IClassFixture shares one HostFixture across every test in the class. Rows written by one
    ''' test stay for the others, which is why each test uses its own GUID and series.
    ''' </summary>
    Private ReadOnly web As HostFixture

    Public Sub New(ByVal web As HostFixture)
        Me.web = web
    End Sub

    ''' <summary>
    ''' Gateway builds a new proxy on each call, all pointing at the same endpoint.
    ''' </summary>
    Private Function Gateway() As SSDBConnection.SSDBConnection
        Return New SSDBConnection.SSDBConnection() With {.Url = web.Url("SSDBConnection.asmx")}
    End Function

    <Fact>
    Public Sub DongBoWebsite_GivesTheProductKeyAndRefusesALicensedMethodWithoutALicence()
        Dim service As New DONG_BO_WEBSITE.DongBoService() With {.Url = web.Url("DongBoService.asmx")}
        service.AuthenticationValue = New Bravovia.DongBo.Authentication With {.userName = "dongbo", .password = "dongbo"}

        ' The product key must end with the tax code "0100000001".
        Assert.EndsWith("0100000001", service.LayThongTinHeThong())
        ' Without a licence the call still answers rather than throwing. It echoes TransactionId,
        ' and returns TransactionStatus 0 and error code "002".
        Dim refused = service.DongBoThongTinHoaDon(New Bravovia.DongBo.DongBoHoaDonRequest With {.TransactionId = "T-8"})

        Assert.Equal("T-8", refused.TransactionId)
        Assert.Equal(0, refused.TransactionStatus)
        Assert.Equal("002", refused.MsgError.Code)
    End Sub

    <Fact>
    Public Sub CentralServer_AnswersABillWithItsTransactionAndTheRowsItReceived()
        Dim service As New BRAVOVIA.DongBoService() With {.Url = web.Url("CentralDongBoService.asmx")}
        service.AuthenticationValue = New BRAVOVIA.Authentication With {.userName = "dongbo", .password = "dongbo"}
        Dim bills As New DataSet("Bill")
        bills.Tables.Add("DBILL").Columns.Add("SO_BILL")
        bills.Tables(0).Rows.Add("B-1")
        bills.Tables(0).Rows.Add("B-2")

        ' Two rows are sent, B-1 and B-2. The reply echoes the transaction and tax code, gives
        ' status 1, and gives the reference "2", the count of rows received.
        Dim res = service.DongBoBill(New BRAVOVIA.DongBoBillRequest With {.TransactionId = "T-5", .MaSoThue = "0100000002", .DataHoaDon = bills})

        Assert.Equal("T-5", res.TransactionId)
        Assert.Equal("0100000002", res.MaSoThue)
        Assert.Equal(1, res.TransactionStatus)
        Assert.Equal("2", res.DongBoBillReference)
    End Sub

    <Fact>
    Public Sub Gateway_WritesADataSetWithItsNewIdentityAndReadsItBack()
        Const columns As String = "SELECT DHOADONID, GUID_DHOADON, MAU_SO, KY_HIEU, BEN_BAN_MA_DV FROM DHOADON"
        ' "WHERE 1 = 0" returns no rows but still gives the table schema. That lets a row be added
        ' with matching columns, with Nothing for the DHOADONID identity.
        Dim ds = Gateway().SQLOpenDataSet(columns & " WHERE 1 = 0", "DHOADON", Nothing)
        ds.Tables("DHOADON").Rows.Add(Nothing, "G-40", "1", "C24TAA", "0100000004")

        ' The returned identity is what the read-back query filters on. A wrong id would make
        ' Single fail.
        Dim id = Gateway().SQLUpdateDatasetGetID(columns, "DHOADON", ds, Nothing)

        Dim back = Gateway().SQLOpenDataSet(columns & " WHERE DHOADONID = " & id, "DHOADON", Nothing).Tables("DHOADON")
        Assert.Equal("G-40", back.Rows.Cast(Of DataRow)().Single()("GUID_DHOADON"))
    End Sub

    <Fact>
    Public Sub Gateway_isCheckHoaDonAsync_RaisesItsCompletedEventWithTheInvoiceRowsAnswer()
        Gateway().SQLExecuteSQL("INSERT INTO DHOADON (GUID_DHOADON, MA_LOAI_HOA_DON, MAU_SO, KY_HIEU, BEN_BAN_MA_DV) VALUES ('G-41', '01', '1', 'C24TBB', '0100000005')", Nothing)
        ' The row is inserted with plain SQL, so its identity is looked up by its GUID.
        Dim id = CLng(Gateway().SQLExecuteScalar("SELECT DHOADONID FROM DHOADON WHERE GUID_DHOADON = 'G-41'", Nothing))
        Dim gateway1 = Gateway()
        Dim answers As New List(Of SSDBConnection.isCheckHoaDonCompletedEventArgs)
        ' The count is 2, one for each async call below. The handler locks the list because the
        ' two completions may run on different threads.
        Dim done As New CountdownEvent(2)
        AddHandler gateway1.isCheckHoaDonCompleted, Sub(sender, e)
                                                        SyncLock answers
                                                            answers.Add(e)
                                                        End SyncLock
                                                        done.Signal()
                                                    End Sub

        ' The two calls differ only in series (C24TBB matches the inserted row, C24TXX does not)
        ' and in user state. The user state is how each answer is matched back to its call.
        gateway1.isCheckHoaDonAsync(id, "01", "C24TBB", "1", "0100000005", "same")
        gateway1.isCheckHoaDonAsync(id, "01", "C24TXX", "1", "0100000005", "other series")

        ' The wait is bounded at 60 seconds, so a completion event that never fires fails the test
        ' instead of hanging it.
        Assert.True(done.Wait(60000))
        Assert.All(answers, Sub(e) Assert.Null(e.Error))
        Assert.True(answers.Single(Function(e) e.UserState = "same").Result)
        Assert.False(answers.Single(Function(e) e.UserState = "other series").Result)
    End Sub
End Class
