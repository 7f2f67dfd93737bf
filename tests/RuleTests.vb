Imports System.Globalization
Imports CommABPM
Imports Xunit

''' <summary>
''' The rules of modABPM that every job rests on.
''' </summary>
Public Class RuleTests

    <Fact>
    Public Sub BccIsTheSumOfTheBytesAfterTheFirstModulo256()
        ' An STX frame whose last byte is a zero placeholder that AddBcc fills with the check sum.
        Dim buf() As Byte = {&H2, &H43, &H50, &H43, &H31, &H33, &H0}
        Assert.True(AddBcc(buf))
        ' 43+50+43+31+33 hex adds to 314, and 314 Mod 256 is 58. Neither STX nor the BCC byte
        ' itself is counted.
        Assert.Equal(CByte((&H43 + &H50 + &H43 + &H31 + &H33) Mod 256), buf(6))
        Assert.True(ChkBcc(buf, 0))

        ' ChkBcc skips the acknowledgement in front of a data frame
        Dim reply() As Byte = New Byte() {&H1, &H30, &H30, &H50, &H43, &H6}.Concat(buf).ToArray()
        ' The six-byte acknowledgement comes first, so the data frame, and the count, starts at
        ' offset 6.
        Assert.True(ChkBcc(reply, 6))
        ' Byte 8 is the 'P' inside the data frame. Changing it by one breaks the sum.
        reply(8) += CByte(1)
        Assert.False(ChkBcc(reply, 6))

        ' An empty buffer has no room for a BCC, so AddBcc returns False.
        Assert.False(AddBcc(New Byte() {}))
    End Sub

    <Theory>
    <InlineData("2023", "01", "31", "00", "00", True)>
    <InlineData("2023", "04", "31", "12", "00", False)>
    <InlineData("2023", "02", "29", "12", "00", False)>
    <InlineData("2024", "02", "29", "12", "00", True)>
    <InlineData("1900", "02", "29", "12", "00", False)>
    <InlineData("2000", "02", "29", "12", "00", True)>
    <InlineData("1899", "12", "31", "12", "00", False)>
    <InlineData("2023", "13", "01", "12", "00", False)>
    <InlineData("2023", "12", "01", "24", "00", False)>
    <InlineData("2023", "12", "01", "23", "60", False)>
    <InlineData("2023", "1C", "01", "23", "59", False)>
    Public Sub ChkCorrectDateTimeKnowsMonthLengthsAndLeapYears(ByVal sYY As String, ByVal sMM As String, ByVal sDD As String, ByVal sHH As String, ByVal sNN As String, ByVal bWant As Boolean)
        Assert.Equal(bWant, ChkCorrectDateTime(sYY, sMM, sDD, sHH, sNN))
    End Sub

    <Theory>
    <InlineData("ja", "JP")>
    <InlineData("en", "US")>
    <InlineData("en", "GB")>
    <InlineData("fr", "FR")>
    <InlineData("zh", "CN")>
    <InlineData("ru", "RU")>
    Public Sub GetDefaultDateIsTheFirstOf2001InEachLocale(ByVal sLang As String, ByVal sArea As String)
        ' Every tested language and area gives 1 January 2001.
        Assert.Equal(New DateTime(2001, 1, 1), GetDefaultDate(sLang, sArea, New CultureInfo(sLang & "-" & sArea)))
    End Sub

    <Fact>
    Public Sub TransAsciiToByteKeepsTheLastTwoHexDigits()
        Dim by1, by2 As Byte
        Assert.True(TransAsciiToByte(7, by1, by2))
        Assert.Equal({AscW("0"c), AscW("7"c)}, {CInt(by1), CInt(by2)})
        ' 29 is hex 1D.
        Assert.True(TransAsciiToByte(29, by1, by2))
        Assert.Equal({AscW("1"c), AscW("D"c)}, {CInt(by1), CInt(by2)})
        ' 300 is hex 12C; only the last two digits, "2C", are kept.
        Assert.True(TransAsciiToByte(300, by1, by2))
        Assert.Equal({AscW("2"c), AscW("C"c)}, {CInt(by1), CInt(by2)})
    End Sub

    <Theory>
    <InlineData("00000411", "ja", "JP")>
    <InlineData("00000409", "en", "US")>
    <InlineData("00000809", "en", "GB")>
    <InlineData("00000C0C", "fr", "FR")>
    <InlineData("0000080A", "es", "ES")>
    <InlineData("00000804", "zh", "CN")>
    <InlineData("00000419", "ru", "RU")>
    <InlineData("00000407", "en", "GB")>
    Public Sub GetLangInfoMapsTheUsersLocale(ByVal sLocale As String, ByVal sWantLang As String, ByVal sWantArea As String)
        ' The value is written under the current user's key, the same place Caller and the example
        ' program set it.
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Control Panel\International").SetValue("Locale", sLocale)
        Dim sLang As String = Nothing, sArea As String = Nothing
        Assert.True(GetLangInfo(sLang, sArea))
        ' The last row expects a locale outside the others to come back as en GB.
        Assert.Equal({sWantLang, sWantArea}, {sLang, sArea})
    End Sub

    <Fact>
    Public Sub WaitAndRcvtLoopEndsAtANakAndRetriesAfterATimeout()
        Environment.SetEnvironmentVariable("ABPM_STUB_MODEL", "TM-2431")
        Dim h, n As Integer
        Assert.Equal(FT_OK, FT_OpenByIndex(0, h))
        Try
            ' A frame with a wrong BCC is refused; the NAK ends even a wait for readings
            Dim msg() As Byte = {&H2, &H43, &H50, &H43, &H31, &H30, &H0}
            FT_Write_Bytes(h, msg(0), msg.Length, n)
            Dim nRetry As Integer, bRetry As Boolean = True, rcv() As Byte = Nothing
            Assert.True(WaitAndRcvtLoop(h, 1000, 2, 10, True, nRetry, bRetry, rcv))
            ' An answer arrived, so no retry is asked for.
            Assert.False(bRetry)
            Assert.Equal(NAK, rcv(5))

            ' Nothing more comes: a timeout asks for a retry until the last one gives up
            Assert.True(WaitAndRcvtLoop(h, 200, 2, 10, False, nRetry, bRetry, rcv))
            Assert.True(bRetry)
            Assert.False(WaitAndRcvtLoop(h, 200, 2, 10, False, nRetry, bRetry, rcv))
            Assert.False(bRetry)
            ' After two timeouts nRetry has reached the limit of 2 passed in, and the call returns
            ' False.
            Assert.Equal(2, nRetry)
        Finally
            FT_Close(h)
        End Try
    End Sub

End Class
