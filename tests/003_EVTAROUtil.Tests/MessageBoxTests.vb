''' <summary>
''' The four message boxes open, show their text and the buttons of their style, and return the
''' button that was chosen.
''' </summary>
Public Class MessageBoxTests

    ''' <summary>
    ''' Find searches the whole control tree. Indexing (0) throws when no control has that name, so
    ''' a renamed button fails the test instead of passing silently.
    ''' </summary>
    Private Shared Function Visible(f As Form, name As String) As Boolean
        Return f.Controls.Find(name, True)(0).Visible
    End Function

    <Fact>
    Public Sub MsgBox_YesNo_ShowsYesAndNoAndReturnsTheButtonClicked()
        Dim app As New clsMyApp
        Dim label As String = "", buttons As String = ""
        Using driver As New DialogDriver(Function(f)
                                             If f.Name <> "frmMsgBox" Then Return False
                                             label = DialogDriver.Text(f, "lblMsg")
                                             ' This lists, in fixed order, which of the four
                                             ' buttons the style left visible. The expected
                                             ' "cmdYes,cmdNo" means OK and Cancel are hidden for
                                             ' YesNo.
                                             buttons = String.Join(",", {"cmdOK", "cmdYes", "cmdNo", "cmdCancel"}.Where(Function(n) Visible(f, n)))
                                             DialogDriver.Click(f, "cmdNo")
                                             Return True
                                         End Function)
            ' MsgBox returns a Long, so the expected MsgBoxResult is widened with CLng so that
            ' Equal compares values of the same type.
            Assert.Equal(CLng(MsgBoxResult.No), app.MsgBox("Lưu hóa đơn?", ComfirmStyle.YesNo))
            Assert.Empty(driver.Unexpected)
        End Using
        Assert.Equal("Lưu hóa đơn?", label)
        Assert.Equal("cmdYes,cmdNo", buttons)
    End Sub

    <Fact>
    Public Sub MsgBox_DefaultButton_IsTheAcceptButton()
        Dim app As New clsMyApp
        Dim accept As String = ""
        Using driver As New DialogDriver(Function(f)
                                             ' There is no name filter here, so whatever box opens
                                             ' gets its AcceptButton clicked. The cast to Control
                                             ' is needed to read Name from the IButtonControl. A
                                             ' Cancel result shows that btnCancel made cmdCancel
                                             ' the accept button.
                                             accept = CType(f.AcceptButton, Control).Name
                                             DialogDriver.Click(f, accept)
                                             Return True
                                         End Function)
            Assert.Equal(CLng(MsgBoxResult.Cancel), app.MsgBox("Xóa?", ComfirmStyle.YesNoCancel, False, ComfirmButtonDefault.btnCancel))
        End Using
        Assert.Equal("cmdCancel", accept)
    End Sub

    <Fact>
    Public Sub MsgBoxHybird_Pos_OpensThePosBox()
        Dim app As New clsMyApp
        ' Any form other than frmMsgBoxPOS counts as unexpected, so this test proves that passing
        ' True to MsgBoxHybird selects the POS box.
        Using driver As New DialogDriver(Function(f)
                                             If f.Name <> "frmMsgBoxPOS" Then Return False
                                             DialogDriver.Click(f, "cmdYes")
                                             Return True
                                         End Function)
            Assert.Equal(CLng(MsgBoxResult.Yes), app.MsgBoxHybird("In hóa đơn?", True, MsgBoxStyle.YesNoCancel))
            Assert.Empty(driver.Unexpected)
        End Using
    End Sub

    <Fact>
    Public Sub MsgBoxTooltip_ShowsTheNextStepAndReturnsOk()
        Dim app As New clsMyApp
        Dim nextStep As String = ""
        Using driver As New DialogDriver(Function(f)
                                             If f.Name <> "frmMsgBoxTooltip" Then Return False
                                             nextStep = DialogDriver.Text(f, "lblNextStep")
                                             DialogDriver.Click(f, "cmdOK")
                                             Return True
                                         End Function)
            ' vbOK is widened with CLng, the same way the MsgBoxResult values are, to match the
            ' Long result.
            Assert.Equal(CLng(vbOK), app.MsgBoxTooltip("Đã lưu", 0, "Bấm Xuất hóa đơn"))
            Assert.Empty(driver.Unexpected)
        End Using
        ' The next-step text is kept in its own label, lblNextStep, apart from the message.
        Assert.Equal("Bấm Xuất hóa đơn", nextStep.Trim())
    End Sub

    <Fact>
    Public Sub MsgBoxPOS_DefaultButton2_MakesNoTheAcceptButton()
        Dim app As New clsMyApp
        Dim accept As String = ""
        Using driver As New DialogDriver(Function(f)
                                             If f.Name <> "frmMsgBoxPOS" Then Return False
                                             accept = CType(f.AcceptButton, Control).Name
                                             DialogDriver.Click(f, accept)
                                             Return True
                                         End Function)
            ' DefaultButton2 on a YesNo style makes the second button, cmdNo, the accept button,
            ' so clicking the accept button returns No.
            Assert.Equal(CLng(MsgBoxResult.No), app.MsgBoxPOS("Thanh toán?", MsgBoxStyle.YesNo, MsgBoxStyle.DefaultButton2))
            Assert.Empty(driver.Unexpected)
        End Using
        Assert.Equal("cmdNo", accept)
    End Sub

End Class
