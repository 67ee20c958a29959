''' <summary>
''' Checks three helpers that work without an instrument: turning decimal text into an Integer,
''' turning zero-terminated bytes into a String, and reading the local clock into a
''' BDS2_DateAndTime.
''' </summary>
Public Class HelperTests
    Private ReadOnly api As New BDS2VbAPICls()

    <Fact>
    Public Sub ConvertStringToIntTakesDigitsAndRefusesOthers()
        Dim n As Integer
        Assert.Equal(CInt(message.e_bds_bcerrSuccess), api.VbConvertStringToInt("13560000", n))
        Assert.Equal(13560000, n)
        ' Each refused text returns -1 and also sets n to -1. n is reset first so that the -1 can
        ' only come from the call.
        For Each bad In {"-5", "", "3000000000"}
            n = 0
            Assert.Equal(-1, api.VbConvertStringToInt(bad, n))
            Assert.Equal(-1, n)
        Next
    End Sub

    <Fact>
    Public Sub ConvertBytesToStringCutsAtFirstZero()
        Dim s As String = Nothing
        Assert.Equal(CInt(message.e_bds_bcerrSuccess), api.VbConvertBytesToString(New Byte() {&H41, &H42, 0, &H43}, s))
        Assert.Equal("AB", s)
    End Sub

    <Fact>
    Public Sub LocalDateTimeFollowsTheClock()
        Dim t As New BDS2_DateAndTime
        For i = 1 To 2
            Dim before = DateTime.Now
            Assert.Equal(CInt(message.e_bds_bcerrSuccess), api.GetLocalDateTime(t))
            Dim after = DateTime.Now
            Dim read = New DateTime(t.year, t.month, t.day, t.hours, t.minutes, t.seconds, t.millis).AddTicks(t.usec * 10)
            ' The read time carries microseconds, so the lower bound drops the last tick digit of
            ' before.
            Assert.InRange(read, before.AddTicks(-before.Ticks Mod 10), after)
            Threading.Thread.Sleep(30)
        Next
    End Sub
End Class
