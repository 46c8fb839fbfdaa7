''' <summary>
''' The XML config file beside the program: created with its defaults, nodes read and written, the
''' registry kept inside it, and LoadApp reading the company and database settings back.
''' </summary>
Public Class ConfigTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own folder and config.xml;
    ''' Dispose removes the folder and everything in it.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "evtaro-config-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_dir)
    End Sub

    Private Function NewApp() As clsMyApp
        ' Pointing AppStartupPath at the temporary folder puts config.xml there instead of beside
        ' the test runner.
        Return New clsMyApp With {.AppStartupPath = _dir}
    End Function

    <Fact>
    Public Sub ConfigFile_IsCreatedWithDefaults_AndNodesAreWrittenAndReadBack()
        Dim app As clsMyApp = NewApp()
        Dim created As Boolean = False
        ' The ByRef flag reports whether the call wrote the file; the defaults read next come from
        ' that new file.
        app.createFileConfigIfNotExists(created)
        Assert.True(created)
        Assert.True(File.Exists(Path.Combine(_dir, "config.xml")))
        Assert.Equal("BRAVOVIAV2", app.readNodeFileConfig(app.CONFIG_NODE_Login & "DataBaseName"))
        Assert.Equal("7", app.readNodeFileConfig(app.CONFIG_NODE_Backup & "KhoangThoiGianBackUp"))

        app.writeNodeFileConfig(app.CONFIG_NODE_Login & "DataBaseName", "LOCALDB")
        app.writeNodeFileConfig(app.CONFIG_NODE_ECUSVAR & "SHOW_NOTIFY", "1")

        ' A fresh instance on the same folder reads the values back, so the writes outlive the
        ' instance that made them.
        Dim other As clsMyApp = NewApp()
        Assert.Equal("LOCALDB", other.readNodeFileConfig(other.CONFIG_NODE_Login & "DataBaseName"))
        Assert.Equal("1", other.readNodeFileConfig(other.CONFIG_NODE_ECUSVAR & "SHOW_NOTIFY"))
        ' A node that is not in the file reads as Nothing, not as an empty string.
        Assert.Null(other.readNodeFileConfig(other.CONFIG_NODE_ECUSVAR & "MISSING"))
        created = False
        ' On a file that already exists, the call leaves the flag False.
        other.createFileConfigIfNotExists(created)
        Assert.False(created)
    End Sub

    <Fact>
    Public Sub XmlRegistry_WritesUnderRootRegistry_AndReadsCaseInsensitively()
        Dim app As clsMyApp = NewApp()
        Assert.True(app.RegWriteRegistry(app.Reg_Key_Hive, app.Reg_Key_SendError, "Email", "ketoan@example.vn"))
        app.RegWriteRegistry(app.Reg_Key_Hive, app.Reg_Key_SendError, "Email", "hotro@example.vn")

        ' The hive is passed as Nothing and the key and value names differ in case, yet the value
        ' is still found.
        Assert.Equal("hotro@example.vn", app.RegReadRegistry(Nothing, "sendError", "EMAIL", "x"))
        ' A value name that is absent returns the default given as the last argument.
        Assert.Equal("x", app.RegReadRegistry(Nothing, "SendError", "DienThoai", "x"))
        Dim xml As String = File.ReadAllText(Path.Combine(_dir, "config.xml"))
        ' Counts "<EMAIL>" by how much shorter the text gets with it removed. For one occurrence,
        ' 7 characters go and 7 \ 7 = 1.
        Assert.Equal(1, (xml.Length - xml.Replace("<EMAIL>", "").Length) \ "<EMAIL>".Length)
        ' Spaces and line breaks are stripped so the file's indentation does not matter. The key
        ' and value names appear upper-cased under REGISTRY.
        Assert.Contains("<REGISTRY><SENDERROR><EMAIL>hotro@example.vn</EMAIL></SENDERROR></REGISTRY>", xml.Replace(vbCr, "").Replace(vbLf, "").Replace(" ", ""))
    End Sub

    <Fact>
    Public Sub LoadApp_ReadsBackTheCompanyAndDatabaseSettings()
        Dim writer As clsMyApp = NewApp()
        writer.Key_MADN = "0101234567"
        writer.Key_TENDN = "Công ty Mẫu"
        writer.Key_DIA_CHIDN = "Hà Nội"
        writer.Key_EMAILDN = "ketoan@example.vn"
        ' SaveThongTinDN writes the four company fields so that the second instance can read them
        ' back.
        writer.SaveThongTinDN()
        writer.writeNodeFileConfig(writer.CONFIG_NODE_Login & "DBServerName", "127.0.0.1,14330")
        writer.writeNodeFileConfig(writer.CONFIG_NODE_ECUSVAR & "FTPServer", "127.0.0.1")

        Dim app As clsMyApp = NewApp()
        Using driver As New DialogDriver()
            app.LoadApp()
            ' LoadApp must finish without any dialog the driver counts as unexpected.
            Assert.Empty(driver.Unexpected)
        End Using
        Assert.Equal("0101234567", app.Key_MADN)
        Assert.Equal("Công ty Mẫu", app.Key_TENDN)
        Assert.Equal("Hà Nội", app.Key_DIA_CHIDN)
        Assert.Equal("ketoan@example.vn", app.Key_EMAILDN)
        ' Only the server was written; the database name was not, so it reads back as the file's
        ' default.
        Assert.Equal("127.0.0.1,14330", app.glbDatabaseServer)
        Assert.Equal("BRAVOVIAV2", app.glbDatabaseName)
        Assert.Equal("sa", app.glbDatabaseUser)
        Assert.Equal("Root", app.glbUser)
        Assert.Equal("", app.glbIsUsingService)
        Assert.Equal("127.0.0.1", app.glbFTPServer)
        Assert.Equal("7", app.Key_KhoangThoiGianBackup)
        Assert.Equal(4, app.isVersion)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_dir, True)
    End Sub
End Class
