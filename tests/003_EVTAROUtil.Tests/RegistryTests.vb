Imports Microsoft.Win32

''' <summary>
''' The settings kept in the Windows registry (Mono's registry here) and the caption font that
''' CheckFont reads from Control Panel\Desktop\WindowMetrics.
''' </summary>
Public Class RegistryTests

    <Fact>
    Public Sub UserAndMachineSettings_RoundTripThroughTheRegistry()
        Dim app As New clsMyApp
        Dim section As String = "Test" & Guid.NewGuid().ToString("N")
        app.SaveSetHLU(app.APP_NAME, section, "Key_Webservice", "http://127.0.0.1/ws")
        app.SaveSetHLM(app.APP_NAME, section, "Key_sign", 1)

        ' A second instance does the reading, so the values must come from the registry and not
        ' from fields held by app.
        Dim other As New clsMyApp
        Assert.Equal("http://127.0.0.1/ws", other.GetSetHLU(other.APP_NAME, section, "Key_Webservice", "x"))
        ' The number 1 written by SaveSetHLM comes back as the string "1".
        Assert.Equal("1", other.GetSetHLM(other.APP_NAME, section, "Key_sign"))
        ' A missing value gives back the default passed in.
        Assert.Equal("x", other.GetSetHLU(other.APP_NAME, section, "Missing", "x"))
        Dim keyPath As String = "Software\EVTARO\" & app.APP_NAME & "\" & section
        Assert.True(other.RegistryCheck(RegistryHive.CurrentUser, keyPath))
        Assert.Equal("http://127.0.0.1/ws", other.GetRegistryKey(RegistryHive.CurrentUser, keyPath, "Key_Webservice"))
        Assert.False(other.RegistryCheck(RegistryHive.CurrentUser, keyPath & "\Missing"))

        ' keyPath is deleted from both hives to undo the user write and the machine write made
        ' above.
        Registry.CurrentUser.DeleteSubKeyTree(keyPath)
        Registry.LocalMachine.DeleteSubKeyTree(keyPath)
    End Sub

    <Fact>
    Public Sub CheckFont_ReadsTheCaptionFontOfWindowMetrics()
        Dim app As New clsMyApp
        Using driver As New DialogDriver()
            ' The bytes come back as space-separated hex pairs; only the prefix is checked.
            Assert.StartsWith("F4 FF FF FF 00 ", app.RegReadRegistry_Binary(RegistryHive.CurrentUser, "Control Panel\Desktop\WindowMetrics", "CaptionFont"))
            ' The driver has no handler, so any dialog CheckFont shows is closed and recorded as
            ' unexpected.
            app.CheckFont()
            Assert.Empty(driver.Unexpected)
        End Using
        Assert.True(app.glbIsFontUnicode_FormTitle)
        Assert.True(app.glbIsFontUnicode_ToolTip)
        Assert.False(app.glbIsFontUnicodeTCVN3_FormTitle)
        Using tip As New ToolTip(), button As New Button()
            app.SetToolTipFontControl(tip, button, "Lưu hóa đơn")
            Assert.Equal("Lưu hóa đơn", tip.GetToolTip(button))
        End Using
    End Sub

End Class
