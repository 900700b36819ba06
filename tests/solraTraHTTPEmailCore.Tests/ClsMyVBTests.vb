''' <summary>
''' Checks that clsMyVB's string, date and process helpers give the familiar VB results for ordinary
''' input. Where the input is out of range or Nothing, the tests expect an empty string, 0 or -1
''' instead of an exception. Some cases deliberately differ from the Microsoft.VisualBasic
''' functions, and the assertions pin those differences down.
''' </summary>
Public Class ClsMyVBTests
    <Fact>
    Public Sub StringFunctionsGiveVBResultsAndNoExceptionOutOfRange()
        Assert.Equal("ab", clsMyVB.Left("abc", 2))
        ' Microsoft.VisualBasic.Left returns the whole string when the length exceeds it. This
        ' helper is expected to return "" instead, and Right("abc", 4) below does the same.
        Assert.Equal("", clsMyVB.Left("abc", 5))
        Assert.Equal("", clsMyVB.Left(Nothing, 1))
        Assert.Equal("bc", clsMyVB.Right("abc", 2))
        Assert.Equal("", clsMyVB.Right("abc", 4))
        Assert.Equal("bcd", clsMyVB.Mid("abcdef", 2, 3))
        Assert.Equal("ef", clsMyVB.Mid("abcdef", 5, 10))
        Assert.Equal("cdef", clsMyVB.Mid("abcdef", 3))
        Assert.Equal("", clsMyVB.Mid("abcdef", 2, 0))
        Assert.Equal("", clsMyVB.Mid("abcdef", 9))
        ' Len is compared with the string "6", not with a number.
        Assert.Equal("6", clsMyVB.Len("abcdef"))
        Assert.Equal("abc", clsMyVB.LCase("AbC"))
        Assert.Equal("ABC", clsMyVB.UCase("AbC"))
        Assert.Equal(3, clsMyVB.InStr("hello", "l"))
        Assert.Equal(0, clsMyVB.InStr("hello", "z"))
        ' Positions are 1-based. A search starting at 4 finds the second "l" at 4, and a start
        ' past the end gives 0.
        Assert.Equal(4, clsMyVB.InStr(4, "hello", "l"))
        Assert.Equal(0, clsMyVB.InStr(9, "hello", "l"))
        Assert.Equal(4, clsMyVB.InStrRev("a.b.c", "."))
        ' With start 3 the search runs backward from position 3, so it finds the dot at 2 rather
        ' than the one at 4.
        Assert.Equal(2, clsMyVB.InStrRev("a.b.c", ".", 3))
        Assert.Equal(0, clsMyVB.InStrRev(Nothing, "."))
        Assert.Equal("yes", clsMyVB.IIF(1 < 2, "yes", "no"))
        Assert.Equal("no", clsMyVB.IIF(False, "yes", "no"))
        Assert.True(clsMyVB.IsNumeric(" -12 "))
        ' Only whole numbers count as numeric here, with an optional sign and surrounding spaces,
        ' so "1.5" is rejected.
        Assert.False(clsMyVB.IsNumeric("1.5"))
        Assert.False(clsMyVB.IsNumeric(Nothing))
        Assert.Equal("a b", clsMyVB.Trim("  a b "))
        Assert.Equal("", clsMyVB.Trim(Nothing))
        Assert.Equal("a ", clsMyVB.LTrim("  a "))
        Assert.Equal("  a", clsMyVB.RTrim("  a "))
    End Sub

    <Fact>
    Public Sub ReplaceCoversCountAndStart()
        Assert.Equal("xbcxbc", clsMyVB.Replace("abcabc", "a", "x"))
        Assert.Equal("abcxbc", clsMyVB.Replace("abcabc", "a", "x", 4))
        Assert.Equal("xx a", clsMyVB.Replace("aa a", "a", "x", 1, 1))
        ' Start 3 and count 1 replace only the first "o" at or after position 3, and the text
        ' before the start is kept.
        Assert.Equal("hell0 world", clsMyVB.Replace("hello world", "o", "0", 3, 1))
        ' A negative count acts as "replace all".
        Assert.Equal("xbc", clsMyVB.Replace("abc", "a", "x", 1, -5))
        Assert.Equal(Nothing, clsMyVB.Replace(Nothing, "a", "x"))
    End Sub

    <Fact>
    Public Sub DatesParseAndDiffInEachUnit()
        Assert.True(clsMyVB.IsDate("2026-12-16 10:00:00"))
        Assert.False(clsMyVB.IsDate("not a date"))
        Dim t0 As String = "2026-12-16 10:00:00"
        ' The result is the first date minus the second. For example, 10:00:01.5 minus 10:00:00
        ' gives 1500 ms, and with the order swapped, 10:00 minus 10:01:30 gives -90 s.
        Assert.Equal(1500L, clsMyVB.DateDiff(clsMyVB.enuDateDiffInterval.MilliSecond, "2026-12-16 10:00:01.5", t0))
        Assert.Equal(-90L, clsMyVB.DateDiff(clsMyVB.enuDateDiffInterval.Second, t0, "2026-12-16 10:01:30"))
        ' 90 s is 1.5 minutes and gives 2, while 150 s is 2.5 minutes and also gives 2. The
        ' minutes are rounded half to even, not truncated.
        Assert.Equal(2L, clsMyVB.DateDiff(clsMyVB.enuDateDiffInterval.Minute, "2026-12-16 10:01:30", t0))
        Assert.Equal(2L, clsMyVB.DateDiff(clsMyVB.enuDateDiffInterval.Minute, "2026-12-16 10:02:30", t0))
        Assert.Equal(3L, clsMyVB.DateDiff(clsMyVB.enuDateDiffInterval.Hour, "2026-12-16 13:00:00", t0))
        ' A date that cannot be parsed yields -1 rather than an exception.
        Assert.Equal(-1L, clsMyVB.DateDiff(clsMyVB.enuDateDiffInterval.Hour, "not a date", t0))
    End Sub

    <Fact>
    Public Sub ShellRunsAProgramAndWaitsForItsExitCode()
        ' Waiting returns the program's exit code, 3. Without waiting, Shell returns 0 and ignores
        ' the code. Both cases need /bin/sh.
        Assert.Equal(3, clsMyVB.Shell("/bin/sh", ProcessWindowStyle.Normal, True, "-c ""exit 3"""))
        Assert.Equal(0, clsMyVB.Shell("/bin/sh", ProcessWindowStyle.Normal, False, "-c ""exit 3"""))
    End Sub
End Class
