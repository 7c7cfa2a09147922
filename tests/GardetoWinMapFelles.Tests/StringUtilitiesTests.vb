''' <summary>
''' Checks the string helpers. The conversions fall back to an empty string, zero or the calendar's
''' earliest date when given null or input they cannot parse. The trims work by character sets and
''' the character searches return 1-based positions. The tokenizer consumes its source by reference,
''' and the replace and insert helpers are checked with the letter test, a prefix pattern matcher
''' and the swap of ÆØÅ between DOS and ANSI codes. Each helper is called directly as a module
''' function, with no host or data set up.
''' </summary>
Public Class StringUtilitiesTests

    <Fact>
    Public Sub ConversionsGiveDefaultsForNullAndText()
        Assert.Equal("", ToStr(DBNull.Value))
        Assert.Equal("12", ToStr(12))
        ' Halves go to the even neighbour: 2.5 gives 2 and 3.5 gives 4. Text that is not a number
        ' gives 0.
        Assert.Equal(2L, ToLong("2.5"))
        Assert.Equal(0L, ToLong("abc"))
        Assert.Equal(4, ToInt(3.5))
        Assert.Equal(0, ToInt(Nothing))
        Assert.Equal(1.25, ToDouble("1.25"))
        Assert.Equal(0.0, ToDouble(DBNull.Value))
        Assert.Equal(#2020-03-04#, ToDate("2020-03-04"))
        ' Null and unparsable dates both fall back to MonthCalendar's MinDate.
        Dim minDate = New System.Windows.Forms.MonthCalendar().MinDate
        Assert.Equal(minDate, ToDate(DBNull.Value))
        Assert.Equal(minDate, ToDate("not a date"))
    End Sub

    <Fact>
    Public Sub TrimsAndCharacterSearches()
        Assert.Equal("ab", StrLTrim("xxab", "x"))
        Assert.Equal("", StrLTrim("xx", "x"))
        Assert.Equal("ab", StrRTrim("ab.,", ".,"))
        Assert.Equal("ab", StrTrim(" ;ab; ", " ;"))
        ' Returns the 1-based position of the first character (StrChr) or the last (StrRChr) found
        ' in the set, and 0 when none is found.
        Assert.Equal(3, StrChr("ab,c,d", ",;"))
        Assert.Equal(5, StrRChr("ab,c,d", ",;"))
        Assert.Equal(0, StrChr("abc", ","))
    End Sub

    <Fact>
    Public Sub StrTokConsumesOneTokenAtATime()
        Dim source = ",,a,b"
        ' StrTok skips leading delimiters and returns one token. It leaves in source what follows
        ' the delimiter after that token, and an empty source gives "".
        Assert.Equal("a", StrTok(source, ","))
        Assert.Equal("b", source)
        Assert.Equal("b", StrTok(source, ","))
        Assert.Equal("", source)
        Assert.Equal("", StrTok(source, ","))
    End Sub

    <Fact>
    Public Sub SpanReplaceInsertAndIsChar()
        ' By default, StrSpan removes the set's characters. With False, it keeps only them.
        Assert.Equal("ab", StrSpan("a1b2", "0123456789"))
        Assert.Equal("12", StrSpan("a1b2", "0123456789", False))
        Dim s = "aaa"
        ' The count is 3 and inserted text is not scanned again, so "aaa" becomes "aaaaaa".
        Assert.Equal(3, StrReplace(s, "a", "aa"))
        Assert.Equal("aaaaaa", s)
        ' Position 3 inserts before the third character, and a position past the end appends.
        Assert.Equal("abXcd", StrInsert(3, "abcd", "X"))
        Assert.Equal("abcdX", StrInsert(9, "abcd", "X"))
        Assert.True(IsChar("Østre"))
        Assert.True(IsChar("q"))
        Assert.False(IsChar("1a"))
        Assert.False(IsChar(""))
    End Sub

    <Fact>
    Public Sub StrMatchCountsTheMatchedCharacters()
        ' Returns how many characters match from the 1-based start, and 0 on failure. "a*a" on
        ' "aa" fails because the star takes both a's and does not give one back.
        Assert.Equal(4, StrMatch(1, "[a-z]+[0-9]", "abc1x"))
        Assert.Equal(3, StrMatch(2, "b.?d", "abcd"))
        Assert.Equal(2, StrMatch(1, "[^0-9]*", "ab1"))
        Assert.Equal(0, StrMatch(1, "a*a", "aa"))
        Assert.Equal(0, StrMatch(1, "[0-9]+", "ab"))
    End Sub

    <Fact>
    Public Sub DosAndAnsiLettersSwapBothWays()
        ' The six codes must turn into ÆØÅæøå in that order, with x unchanged, and convert back
        ' exactly.
        Dim dos = Chr(146) & Chr(157) & Chr(143) & Chr(145) & Chr(155) & Chr(134) & "x"
        Assert.Equal("ÆØÅæøåx", StrConvDosToAnsi(dos))
        Assert.Equal(dos, StrConvAnsiToDos("ÆØÅæøåx"))
    End Sub
End Class
