''' <summary>
''' Text conversions between Unicode, TCVN3 and unsigned Vietnamese, the CheckNull* rules and the
''' date helpers.
''' </summary>
Public Class TextTests

    ''' <summary>
    ''' The test pins a round trip. Converting to TCVN3 and back must give the original text, so
    ''' either mapping can change only if the two stay inverse for these letters. The unsigned form
    ''' drops every mark, and Nothing comes back as an empty string rather than raising an error.
    ''' </summary>
    <Fact>
    Public Sub FontConversions_MapUnicodeTcvn3AndUnsigned()
        Dim app As New clsMyApp
        Dim tcvn As String = app.ConvertFontUnicode2TCVN("Hóa đơn GTGT Đà Nẵng")
        Assert.Equal("Hãa ®¬n GTGT §µ N½ng", tcvn)
        Assert.Equal("Hóa đơn GTGT Đà Nẵng", app.ConvertFontTCVN2Unicode(tcvn))
        Assert.Equal("Hoa don GTGT Da Nang", app.ConvertFontUnicode2Unsigned("Hóa đơn GTGT Đà Nẵng"))
        ' Uppercase letters with stacked marks, and the look-alike Ð in the last word, must also
        ' come out as plain letters, so "THỰC ĐỰC Ð" gives "THUC DUC D".
        Assert.Equal("THUC DUC D", app.ConvertFontUnicode2Unsigned("THỰC ĐỰC Ð"))
        Assert.Equal("", app.ConvertFontUnicode2TCVN(Nothing))
    End Sub

    <Fact>
    Public Sub CheckNull_TurnsNothingDbNullAndTextIntoDefaults()
        Dim app As New clsMyApp
        Assert.Equal("", app.CheckNullString(DBNull.Value))
        Assert.Equal("12", app.CheckNullString(12))
        ' Text that does not parse gives 0 rather than an error. "1.5" gives 1.5, and "2.5"
        ' through CheckNullNumberInt gives 2.
        Assert.Equal(0.0, app.CheckNullNumber("abc"))
        Assert.Equal(1.5, app.CheckNullNumber("1.5"))
        Assert.Equal(0, app.CheckNullNumberInt(DBNull.Value))
        Assert.Equal(2, app.CheckNullNumberInt("2.5"))
        ' CheckNullTyGia maps 0 to 1, while a real value such as "23500" passes through as 23500.
        Assert.Equal(1D, app.CheckNullTyGia(0))
        Assert.Equal(23500D, app.CheckNullTyGia("23500"))
        Assert.True(app.CheckNullBoolean(1))
        ' 1 counts as True, but the string "True" gives False.
        Assert.False(app.CheckNullBoolean("True"))
        ' DBNull, Nothing and "" all fall back to the default inside the DialogDriver scope. An
        ' empty Unexpected list means no unexpected dialog came up for them.
        Using driver As New DialogDriver()
            Assert.Equal("x", app.CheckNullValueSetDefault(DBNull.Value, "x"))
            Assert.Equal("x", app.CheckNullValueSetDefault(Nothing, "x"))
            Assert.Equal("x", app.CheckNullValueSetDefault("", "x"))
            Assert.Empty(driver.Unexpected)
        End Using
        Assert.Equal("v", app.CheckNullValueSetDefault("v", "x"))
        Assert.Equal("", app.CheckNullSetEmpty(DBNull.Value))
        Assert.Equal(0.0, app.CheckNumber(Nothing))
    End Sub

    ''' <summary>
    ''' The helper decides which part is the day. "5/1/2024" reads as 5 January through the DDMMYYYY
    ''' helper and as 1 May through the MMDDYYYY one. Unpadded parts stay unpadded ("2024-1-5"), and
    ''' padded input stays padded.
    ''' </summary>
    <Fact>
    Public Sub DateHelpers_ReorderTheDateParts()
        Dim app As New clsMyApp
        Assert.Equal(New Date(2023, 12, 25), app.StringToDate("25/12/2023", "DD/MM/YYYY"))
        Assert.Equal(New Date(2024, 12, 25, 14, 30, 5), app.StringToDateTimeYYYYMMDDHHMMSS("20241225143005"))
        Assert.Equal("2024-01-05 10:30:00", app.StringDateYYYYMMDDHHMMSSToStringDate("20240105103000"))
        Assert.Equal("2024-1-5", app.StrDateDDMMYYYYToStrDateYYYYMMDD("5/1/2024"))
        Assert.Equal("2024-05-01", app.StrDateDDMMYYYYToStrDateYYYYMMDD("01-05-2024"))
        Assert.Equal("2024-5-1", app.StrDateMMDDYYYYToStrDateYYYYMMDD("5/1/2024"))
    End Sub

End Class
