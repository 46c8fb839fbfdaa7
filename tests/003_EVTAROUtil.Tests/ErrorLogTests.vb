''' <summary>
''' ErrHandle logs the error and shows its dialog, whose send button opens the error-report form,
''' which posts the report to the error-report service; LogData and LogDataGrab append to their log
''' files beside the program.
''' </summary>
Public Class ErrorLogTests

    ''' <summary>
    ''' Reads a log from the program's startup folder, where the logging calls write. A missing file
    ''' gives "", so a later Contains assertion fails with a message instead of throwing.
    ''' </summary>
    Private Shared Function LogText(fileName As String) As String
        Dim p As String = Path.Combine(Application.StartupPath, fileName)
        Return If(File.Exists(p), File.ReadAllText(p), "")
    End Function

    ''' <summary>
    ''' Walks a chain of three nested modal dialogs. Each case below fills in its form and queues a
    ''' click. The driver's timer then picks up the next form once that click opens it, so the
    ''' expected Seen order is the order of nesting.
    ''' </summary>
    <Fact>
    Public Sub ErrHandle_LogsShowsTheErrorAndItsSendButtonSendsTheReport()
        Dim app As New clsMyApp
        ' A fresh GUID in the message tells this run's entry apart from older entries in the
        ' shared ERRORLOG.txt.
        Dim marker As String = "Lỗi " & Guid.NewGuid().ToString("N")
        Dim description As String = "", technical As String = "", answer As String = ""
        Dim sendForm As Form = Nothing
        Dim configPath As String = Path.Combine(Application.StartupPath, "config.xml")
        Dim hadConfig As Boolean = File.Exists(configPath)
        Dim port As Integer = TestSupport.Loopback.FreePort()
        ' The previous default proxy is kept so it can be put back once ErrHandle returns.
        ' Otherwise later web requests in the process would still go to this port.
        Dim proxy As System.Net.IWebProxy = System.Net.WebRequest.DefaultWebProxy
        ' The form posts to the vendor's address; the proxy setting (http_proxy when run by hand) takes it to the stand-in.
        System.Net.WebRequest.DefaultWebProxy = New System.Net.WebProxy("http://127.0.0.1:" & port)
        Using service As New ErrorReportService.ErrorReportServer(port)
            ' Returning True marks the three expected forms. Case Else returns False, so the
            ' driver closes any other form and records its text in Unexpected.
            Using driver As New DialogDriver(Function(f)
                                                 Select Case f.Name
                                                     Case "frmErrHandle"
                                                         ' The text can still be read after Click, because
                                                         ' Click only queues the button press with
                                                         ' BeginInvoke and the form stays open until the tick
                                                         ' returns.
                                                         description = DialogDriver.Text(f, "txtErrorDescription")
                                                         DialogDriver.Click(f, "cmdGuiLoi")
                                                     Case "frmSendError"
                                                         sendForm = f
                                                         technical = DialogDriver.Text(f, "txtErrTechnical")
                                                         f.Controls.Find("txtNguoiLienHe", True)(0).Text = "Nguyễn Văn A"
                                                         f.Controls.Find("txtDienThoai", True)(0).Text = "0900000001"
                                                         f.Controls.Find("txtErrComment", True)(0).Text = "Bấm Lưu thì báo lỗi"
                                                         DialogDriver.Click(f, "cmdGuiLoi")
                                                     Case "frmMsgBox"
                                                         answer = DialogDriver.Text(f, "lblMsg")
                                                         DialogDriver.Click(f, "cmdOK")
                                                         ' Only the message box's OK is pressed, so the test
                                                         ' closes the send form itself. Queuing the Close
                                                         ' ends that dialog, which lets ErrHandle return
                                                         ' instead of the test hanging.
                                                         sendForm.BeginInvoke(New Action(AddressOf sendForm.Close))
                                                     Case Else
                                                         Return False
                                                 End Select
                                                 Return True
                                             End Function)
                ' ErrHandle blocks in ShowDialog until the whole chain closes. All three handler
                ' cases run on this thread, inside those modal loops, via the timer.
                app.ErrHandle(New InvalidOperationException(marker), "LuuHoaDon", "Không lưu được")
                ' The proxy is restored before any assertion, so a failing assertion cannot leave
                ' it set.
                System.Net.WebRequest.DefaultWebProxy = proxy
                Assert.Empty(driver.Unexpected)
                Assert.Equal({"frmErrHandle", "frmSendError", "frmMsgBox"}, driver.Seen)
            End Using
            Assert.Equal("Đã gửi xong, cám ơn bạn đã gửi thông tin lỗi đến nhà cung cấp", answer.Trim())
            ' Single requires exactly one posted report; no post or a second post fails here.
            Dim report As Xml.XmlDocument = service.Reports.Single()
            Assert.Contains("Nguoi lien he: <B>Nguyễn Văn A</B><BR>Dien thoai: <B>0900000001</B>", report.SelectSingleNode("/root/moTaLoi").InnerText)
            Assert.EndsWith("Bấm Lưu thì báo lỗi", report.SelectSingleNode("/root/moTaLoi").InnerText)
            Assert.Equal(technical, report.SelectSingleNode("/root/errorDescription").InnerText)
        End Using
        ' This runs after the server is disposed but before the remaining assertions, so a failure
        ' below still leaves the folder as it was.
        If Not hadConfig Then File.Delete(configPath)

        Assert.Contains("Không lưu được", description)
        Assert.Contains(marker, description)
        Assert.Equal(description, technical)
        Dim log As String = LogText("ERRORLOG.txt")
        ' An entry is laid out as a title line, a message line, and then the exception message,
        ' each joined by CRLF.
        Assert.Contains("#Title: LuuHoaDon" & vbCrLf & "#Message: Không lưu được" & vbCrLf & marker, log)
    End Sub

    <Fact>
    Public Sub LogData_And_LogDataGrab_AppendToTheirOwnFiles()
        Dim app As New clsMyApp
        Dim marker As String = Guid.NewGuid().ToString("N")
        app.LogData("msg " & marker, "trace", "Data")
        app.LogDataGrab("grab " & marker, "trace", "Grab")
        app.LogData("again " & marker, "trace", "Data")

        Dim errorLog As String = LogText("ERRORLOG.txt")
        Assert.Contains("#Title: Data" & vbCrLf & "#Message: msg " & marker & vbCrLf & "#StackTrace: trace", errorLog)
        ' The second LogData lands after the first, so the calls append rather than overwrite.
        Assert.True(errorLog.IndexOf("msg " & marker) < errorLog.IndexOf("again " & marker))
        ' The grab entry must reach ERROR_EXCEL.txt only, never ERRORLOG.txt.
        Assert.DoesNotContain("grab " & marker, errorLog)
        Assert.Contains("#Message: grab " & marker, LogText("ERROR_EXCEL.txt"))
    End Sub

End Class
