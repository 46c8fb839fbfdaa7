''' <summary>
''' ErrHandle logs the error and shows its dialog, whose send button opens the error-report form;
''' LogData and LogDataGrab append to their log files beside the program.
''' </summary>
Public Class ErrorLogTests

    Private Shared Function LogText(fileName As String) As String
        Dim p As String = Path.Combine(Application.StartupPath, fileName)
        Return If(File.Exists(p), File.ReadAllText(p), "")
    End Function

    <Fact>
    Public Sub ErrHandle_LogsShowsTheErrorAndItsSendButtonOpensTheReportForm()
        Dim app As New clsMyApp
        Dim marker As String = "Lỗi " & Guid.NewGuid().ToString("N")
        Dim description As String = "", technical As String = ""
        Dim configPath As String = Path.Combine(Application.StartupPath, "config.xml")
        Dim hadConfig As Boolean = File.Exists(configPath)
        Using driver As New DialogDriver(Function(f)
                                             Select Case f.Name
                                                 Case "frmErrHandle"
                                                     description = DialogDriver.Text(f, "txtErrorDescription")
                                                     DialogDriver.Click(f, "cmdGuiLoi")
                                                 Case "frmSendError"
                                                     technical = DialogDriver.Text(f, "txtErrTechnical")
                                                     DialogDriver.Click(f, "cmdDong")
                                                 Case Else
                                                     Return False
                                             End Select
                                             Return True
                                         End Function)
            app.ErrHandle(New InvalidOperationException(marker), "LuuHoaDon", "Không lưu được")
            Assert.Empty(driver.Unexpected)
            Assert.Equal({"frmErrHandle", "frmSendError"}, driver.Seen)
        End Using
        If Not hadConfig Then File.Delete(configPath)

        Assert.Contains("Không lưu được", description)
        Assert.Contains(marker, description)
        Assert.Equal(description, technical)
        Dim log As String = LogText("ERRORLOG.txt")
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
        Assert.True(errorLog.IndexOf("msg " & marker) < errorLog.IndexOf("again " & marker))
        Assert.DoesNotContain("grab " & marker, errorLog)
        Assert.Contains("#Message: grab " & marker, LogText("ERROR_EXCEL.txt"))
    End Sub

End Class
