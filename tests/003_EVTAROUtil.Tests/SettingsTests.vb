''' <summary>
''' The settings of the desktop program read from the database through the stand-in: SYSPARA of
''' the company, the user's SYSPARA_USER, DCONFIG_XACTHUC and SERVERMAIL, and their writers.
''' </summary>
Public Class SettingsTests
    Implements IClassFixture(Of StandInFixture)

    ''' <summary>
    ''' xUnit shares one fixture across the class's tests; each test still gets its own database
    ''' through ConnectedApp.
    ''' </summary>
    Private ReadOnly _fixture As StandInFixture

    Public Sub New(fixture As StandInFixture)
        _fixture = fixture
    End Sub

    ''' <summary>
    ''' maDv defaults to the company code that LoadedApp sets. Passing Nothing stores NULL, because
    ''' Execute maps Nothing to DBNull.
    ''' </summary>
    Private Shared Sub AddSyspara(cs As String, code As String, value As String, Optional maDv As String = "0101234567")
        StandInFixture.Execute(cs, "INSERT INTO SYSPARA (MA_DV, Code, ECUSString) VALUES (@p0, @p1, @p2)", maDv, code, value)
    End Sub

    <Fact>
    Public Sub LoadMyAppConfig_ReadsTheCompanyAndUserSettings()
        ' ConnectedApp fills cs ByRef with the connection string of the test's own database. The
        ' test uses it to insert and query rows directly.
        Dim cs As String = Nothing
        Using driver As New DialogDriver()
            Dim app As clsMyApp = _fixture.ConnectedApp(cs)
            AddSyspara(cs, "ISNGOAITE", "1")
            AddSyspara(cs, "PHAN_NGAN_CACH_THAP_PHAN", ".", Nothing)
            AddSyspara(cs, "URL_WEB_TRA_CUU", "http://127.0.0.1/tracuu")
            AddSyspara(cs, "URL_WEB_TRA_CUU", "http://127.0.0.1/other", "0109999999")
            AddSyspara(cs, "SO_LUONG_HANG_TREN_HOA_DON", "0")
            AddSyspara(cs, "SO_LUONG_HD_OFFLINE", "25")
            StandInFixture.Execute(cs, "INSERT INTO SYSPARA_USER (UserName, PARA_NAME, PARA_VALUE, MA_DV) VALUES ('Root', 'EMAIL_IS_SU_DUNG', '1', NULL)")
            app.writeNodeFileConfig(app.CONFIG_NODE_ECUSVAR & "Chon_Mau_Hoa_Don_Import", "1")
            app.writeNodeFileConfig(app.CONFIG_NODE_ECUSVAR & "SHOW_NOTIFY", "0")
            app.SaveSetHLU(app.APP_NAME, app.Reg_Key_UserInfo, "GUI_BAN_THE_HIEN", 1)

            app.LoadMyAppConfig()

            Assert.Empty(driver.Unexpected)
            Assert.Equal(1, app.glbIsNgoaiTe)
            Assert.Equal(".", app.glbPhanNganCachThapPhan)
            Assert.Equal("http://127.0.0.1/tracuu", app.glbUrlWebTraCuu)
            Assert.Equal(3, app.glbSoLuongHangTren1HoaDon)
            Assert.Equal(25, app.glbSoLuongHDOffline)
            ' No row sets a timeout, so the 60 comes from LoadMyAppConfig itself.
            Assert.Equal(60, app.glbThoiGianTimeOut)
            Assert.Equal(1, app.glbGuiEMailTructiep)
            Assert.Equal(1, app.glbIsHienThiChonMauHoaDon)
            Assert.Equal(0, app.glbShowNotify)
            Assert.Equal("0", app.Key_LOCAL_IS_SERVER)
            Assert.Equal(1, app.glbGuiBanTheHien)
        End Using
    End Sub

    <Fact>
    Public Sub LoadHoaDonXacThucConfig_And_LoadMailServerConfig_ReadTheCompanyRows()
        Dim cs As String = Nothing
        Using driver As New DialogDriver()
            Dim app As clsMyApp = _fixture.ConnectedApp(cs)
            StandInFixture.Execute(cs, "INSERT INTO DCONFIG_XACTHUC (MA_SO_THUE, PRE_SYSTEMCODE, CHUOI_BAO_MAT, MAX_INV, SYSTEM_CODE) VALUES ('0101234567', 'PRE', 'chuoi', 50, 'SYS01')")
            StandInFixture.Execute(cs, "INSERT INTO SERVERMAIL (MA_DV, ServerMailIP, ServerMailAddress, ServerMailPassword, ServerMailPort) VALUES ('0101234567', '127.0.0.1', 'hoadon@example.vn', @p0, '25')", Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("matkhau")))

            app.LoadHoaDonXacThucConfig()
            app.LoadMailServerConfig()

            Assert.Empty(driver.Unexpected)
            Assert.Equal("PRE", app.glbPRE_SYSTEMCODE)
            Assert.Equal("chuoi", app.glbCHUOI_BAO_MAT)
            Assert.Equal(50, app.glbMaxInvoiceTransaction)
            Assert.Equal("SYS01", app.EVTARO_SYSTEMCODE)
            Assert.Equal("127.0.0.1", app.glbHost_Mail)
            Assert.Equal("hoadon@example.vn", app.glbServerMailName)
            Assert.Equal("matkhau", app.glbServerMailPass)
            Assert.Equal("25", app.glbHost_Port)

            ' A company with no SERVERMAIL row clears glbHost_Mail to "" instead of keeping the
            ' earlier host.
            app.Key_MADN = "0109999999"
            app.LoadMailServerConfig()
            Assert.Equal("", app.glbHost_Mail)
        End Using
    End Sub

    <Fact>
    Public Sub SetSyspara_WritesRowsThatGetSysparaReadsBack()
        Dim cs As String = Nothing
        Using driver As New DialogDriver()
            Dim app As clsMyApp = _fixture.ConnectedApp(cs)
            app.SetSYSPARA_String("DUONG_DAN", "C:\HoaDon")
            app.SetSYSPARA_String("DUONG_DAN", "D:\HoaDon")
            app.SetSYSPARA_Number("SO_NGAY", "15")
            AddSyspara(cs, "TU_DONG_IN", "0", Nothing)
            app.SetSYSPARA_String_ByDN("TU_DONG_IN", "1")
            StandInFixture.Execute(cs, "INSERT INTO SYSPARA (Code) VALUES ('TRONG')")

            Assert.Empty(driver.Unexpected)
            Assert.Equal("D:\HoaDon", app.GetSYSPARA_String("DUONG_DAN"))
            Assert.Equal(15.0, app.GetSYSPARA_Number("SO_NGAY"))
            Assert.Equal("1", app.GetSYSPARA_String_ByDN("TU_DONG_IN"))
            Assert.Equal("mac dinh", app.GetSYSPARA_String_ByDNWithDefault("KHONG_CO", "mac dinh"))
            Assert.Equal("", app.GetSYSPARA_String("KHONG_CO"))
            Assert.Equal("", app.GetSYSPARA_String("TRONG"))
            Assert.Equal(0.0, app.GetSYSPARA_Number("TRONG"))
            Dim rows As DataTable = StandInFixture.Query(cs, "SELECT Code, MA_DV FROM SYSPARA WHERE Code IN ('DUONG_DAN', 'TU_DONG_IN') ORDER BY Code")
            Assert.Equal(2, rows.Rows.Count)
            ' Rows(1) is TU_DONG_IN because the query orders by Code.
            Assert.Equal("0101234567", rows.Rows(1)("MA_DV"))
        End Using
    End Sub

    <Fact>
    Public Sub SetSysparaUserSetting_IsKeptPerUser()
        Dim cs As String = Nothing
        Using driver As New DialogDriver()
            Dim app As clsMyApp = _fixture.ConnectedApp(cs)
            app.SetSYSPARA_User_Setting("EMAIL_IS_SU_DUNG", "1")
            app.SetSYSPARA_User_Setting("EMAIL_IS_SU_DUNG", "0")
            Assert.Equal("0", app.GetSYSPARA_User_Setting("EMAIL_IS_SU_DUNG"))
            ' Under another user name the same setting reads as "", so settings are kept per user.
            app.glbUser = "KeToan"
            Assert.Equal("", app.GetSYSPARA_User_Setting("EMAIL_IS_SU_DUNG"))
            Assert.Empty(driver.Unexpected)
        End Using
        ' This runs after the Using; the database is still there to be queried.
        Dim rows As DataTable = StandInFixture.Query(cs, "SELECT UserName, MA_DV FROM SYSPARA_USER")
        Assert.Equal(1, rows.Rows.Count)
        Assert.Equal("Root", rows.Rows(0)("UserName"))
        Assert.Equal("0101234567", rows.Rows(0)("MA_DV"))
    End Sub

End Class
