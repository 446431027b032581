Imports Microsoft.Win32
Imports SKYPECHATREMOVE.functions
Imports Xunit

''' <summary>
''' Covers helpers that read numbers and dates in one LCID and write them in another, along with
''' formatText, culture names, rounding and GetMIMEType. Tests that switch the thread culture
''' restore it in Finally, and the MIME test adds a registry key for a made-up type and deletes it
''' afterwards.
''' </summary>
Public Class CultureAndMimeTests
    Private Const german As Integer = 1031, english As Integer = 1033

    <Fact>
    Public Sub NumbersAndDatesChangeCulture()
        ' changeThreadCulture returns the previous LCID, which before keeps for the Finally block.
        Dim before As Integer = changeThreadCulture(english)
        Try
            Assert.Equal(english, changeThreadCulture(german))
            Assert.Equal("1.5", convertCultureNumber("1,5", german, english))
            ' Unparsable text gives an empty string here, while convertCultureDateToDate gives
            ' DateTime.MinValue for the same kind of input.
            Assert.Equal("", convertCultureNumber("x", german, english))
            Assert.Equal("1,5", convertNumberToCultureString(1.5, english, german))
            Assert.Equal(1.5, convertCultureNumberToDouble("1,5", german, english))
            Assert.Equal(1.5F, convertCultureNumberToSingle("1,5", german, english))
            Assert.Equal("$1,234.50", convertCultureCurrency("1234,5", german, english))
            Assert.Equal(german, Threading.Thread.CurrentThread.CurrentCulture.LCID)

            Dim born As New DateTime(1815, 12, 10)
            Assert.Equal("10.12.1815", convertDateToCultureString(born, english, german))
            Assert.Equal("10.12.1815", convertCultureDate("12/10/1815", english, german))
            Assert.Equal(born, convertCultureDateToDate("10.12.1815", german, english))
            Assert.Equal(DateTime.MinValue, convertCultureDateToDate("x", german, english))
            ' The string and a time 300 ms later compare as equal, so sub-second parts do not
            ' count here.
            Assert.True(compareStringDate("1815-12-10T08:30:00", born.AddHours(8.5).AddMilliseconds(300)))
            Assert.Equal(born, getDateOnly(born.AddHours(8.5)))
        Finally
            changeThreadCulture(before)
        End Try
    End Sub

    <Fact>
    Public Sub TextIsFormattedAndCulturesAreNamed()
        Assert.Equal("1,234.50", formatText("N2", 1234.5, english))
        Assert.Equal("1.234,50", formatText("N2", 1234.5, New Globalization.CultureInfo(german)))
        Assert.Equal("10.12.1815", formatText("d", New DateTime(1815, 12, 10), german))
        Assert.Equal("x", formatText("N2", "x"))
        Assert.Equal(english, getCultureID(" EN-us "))
        Assert.Equal(0, getCultureID("no-such-culture"))
        Assert.Equal("de-de", getCulture(german))
        Assert.Equal(1200.0, round(1234, -2))
        ' 2.5 rounds to 2 rather than 3, and a negative digit count rounds to hundreds, so 1234
        ' becomes 1200.
        Assert.Equal(2.0, round(2.5, 0))
    End Sub

    <Fact>
    Public Sub MimeTypesComeFromTheRegistry()
        Const types As String = "MIME\Database\Content Type"
        Using key As RegistryKey = Registry.ClassesRoot.CreateSubKey(types & "\application-x-backend-test")
            key.SetValue("Extension", ".bkt")
        End Using
        Try
            ' The extension matches without regard to case and the path before it is ignored; an
            ' unknown extension gives text/plain unless a default is passed.
            Assert.Equal("application-x-backend-test", GetMIMEType("/tmp/report.BKT"))
            Assert.Equal("text/plain", GetMIMEType("report.none"))
            Assert.Equal("application/octet-stream", GetMIMEType("report.none", "application/octet-stream"))
        Finally
            Registry.ClassesRoot.DeleteSubKeyTree(types & "\application-x-backend-test")
        End Try
    End Sub
End Class
