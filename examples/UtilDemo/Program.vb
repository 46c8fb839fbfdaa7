' Example of the desktop program's part with EVTARO.Util: it points the config file beside the
' program at the local database (arguments: server and database, e.g. "127.0.0.1,1433" LOCALDB),
' loads the settings (LoadApp from the config file, SQLOpenConn, LoadMyAppConfig from SYSPARA)
' and shows them in the library's message box.
Module Program

    Sub Main(ByVal args As String())
        Dim app As New clsMyApp
        If args.Length >= 2 Then
            app.writeNodeFileConfig(app.CONFIG_NODE_Login & "DBServerName", args(0))
            app.writeNodeFileConfig(app.CONFIG_NODE_Login & "DataBaseName", args(1))
        End If
        app.LoadApp()
        If Not app.SQLOpenConn() Then
            app.MsgBox("Không kết nối được cơ sở dữ liệu " & app.glbDatabaseName & " trên " & app.glbDatabaseServer, ComfirmStyle.OKOnly, True)
            Environment.Exit(1)
        End If
        app.LoadMyAppConfig()
        app.MsgBox("Đã nạp thiết lập của " & app.glbDatabaseName & vbCr &
                   "Phân cách thập phân: " & app.glbPhanNganCachThapPhan & vbCr &
                   "Thời gian chờ: " & app.glbThoiGianTimeOut & " giây", ComfirmStyle.OKOnly)
    End Sub

End Module
