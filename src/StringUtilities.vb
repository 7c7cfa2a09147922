''' <summary>
''' Gathers two kinds of string helpers. The To* functions turn database or late-bound values into
''' plain types, mapping DBNull, Nothing and, for numbers, anything non-numeric to an empty string,
''' zero or a minimum date. The Str* functions use 1-based positions and a set of characters given
''' as a string, tested with InStr; StrTok, StrTrim and StrMatch build on StrLTrim, StrRTrim and
''' StrChr, and StrTok and StrReplace change the caller's string through ByRef.
''' </summary>
Public Module StringUtilities
    Dim m_sCharSet As String
    Public Function ToStr(ByVal Value As Object) As String
        If IsDBNull(Value) Or IsNothing(Value) Then
            ToStr = ""
        Else
            ToStr = CStr(Value)
        End If
    End Function
    Public Function ToLong(ByVal Value As Object) As Long
        If IsDBNull(Value) Or IsNothing(Value) Then
            ToLong = 0
        ElseIf IsNumeric(Value) Then
            ' CLng rounds a fractional value to the nearest whole number, with halves going to the
            ' even one, so "2.5" gives 2 and "3.5" gives 4.
            ToLong = CLng(Value)
        Else
            ToLong = 0
        End If
    End Function
    Public Function ToInt(ByVal Value As Object) As Integer
        If IsDBNull(Value) Or IsNothing(Value) Then
            ToInt = 0
        ElseIf IsNumeric(Value) Then
            ' A numeric value outside Integer range passes IsNumeric and then throws
            ' OverflowException from CInt.
            ToInt = CInt(Value)
        Else
            ToInt = 0
        End If
    End Function
    Public Function ToDouble(ByVal Value As Object) As Double
        If IsDBNull(Value) Or IsNothing(Value) Then
            ToDouble = 0
        ElseIf IsNumeric(Value) Then
            ToDouble = CDbl(Value)
        Else
            ToDouble = 0
        End If
    End Function
    Public Function ToDate(ByVal Value As Object) As Date
        ' The fallback is the MinDate of a new MonthCalendar; it is also returned when CDate
        ' cannot read the value, such as a non-date string.
        Dim objDt As New System.Windows.Forms.MonthCalendar
        Try
            If IsDBNull(Value) Or IsNothing(Value) Then
                ToDate = objDt.MinDate
            Else
                ToDate = CDate(Value)
            End If
        Catch ex As Exception
            ToDate = objDt.MinDate
        End Try
    End Function
    Function StrLTrim(ByRef Source As String, ByRef TrimChars As String) As String
        Dim i As Integer
        For i = 1 To Len(Source)
            If InStr(1, TrimChars, Mid(Source, i, 1)) <= 0 Then Exit For
        Next i
        ' i stops on the first character not in TrimChars, or at Len + 1 when every character is
        ' one, so "--ab" with "-" gives "ab" and "---" gives an empty string.
        StrLTrim = Mid(Source, i)
    End Function
    Function StrRTrim(ByRef Source As String, ByRef TrimChars As String) As String
        Dim i As Integer
        For i = Len(Source) To 1 Step -1
            If InStr(1, TrimChars, Mid(Source, i, 1)) <= 0 Then Exit For
        Next i
        ' i ends at 0 when every character is a trim character, and Left then returns an empty
        ' string; an empty TrimChars trims nothing.
        StrRTrim = Left(Source, i)
    End Function
    Function StrTrim(ByRef Source As String, ByRef TrimChars As String) As String
        StrTrim = StrRTrim(StrLTrim(Source, TrimChars), TrimChars)
    End Function
    Function StrChr(ByRef Source As String, ByRef CharSet As String) As Integer
        Dim i As Integer
        For i = 1 To Len(Source)
            ' InStr gives a position in CharSet, so any nonzero value is a hit and the Source
            ' position i is returned; 0 means no character of CharSet occurs.
            If InStr(1, CharSet, Mid(Source, i, 1)) Then
                StrChr = i
                Exit Function
            End If
        Next i
        StrChr = 0
    End Function
    Function StrRChr(ByRef Source As String, ByRef CharSet As String) As Integer
        Dim i As Integer
        For i = Len(Source) To 1 Step -1
            If InStr(1, CharSet, Mid(Source, i, 1)) Then
                StrRChr = i
                Exit Function
            End If
        Next i
        StrRChr = 0
    End Function
    ''' <summary>
    ''' Takes one token off the front of Source: leading separators are dropped, the text up to the
    ''' next separator is returned, and Source keeps what follows that separator. With ",,a,b" and
    ''' "," it returns "a" and leaves "b"; the next call returns "b" and leaves an empty string,
    ''' which a caller can use to stop looping.
    ''' </summary>
    Function StrTok(ByRef Source As String, ByRef SepChars As String) As String
        Dim i As Integer
        Source = StrLTrim(Source, SepChars)
        i = StrChr(Source, SepChars)
        If i > 0 Then
            StrTok = Left(Source, i - 1)
            Source = Mid(Source, i + 1)
        Else
            StrTok = Source
            Source = ""
        End If
    End Function
    ''' <summary>
    ''' Filters rather than spans: with Exclusive True, the default, characters found in SpanChars
    ''' are dropped; with False only they are kept, in order. "a1b2" with the digits gives "ab", or
    ''' "12" when Exclusive is False.
    ''' </summary>
    Function StrSpan(ByRef Source As String, ByRef SpanChars As String, Optional ByRef Exclusive As Boolean = True) As String
        Dim i As Integer
        Dim ch As String
        Dim Retval As String
        Dim Length As Integer
        Retval = ""
        Length = Len(Source)
        If Exclusive = True Then
            For i = 1 To Length
                ch = Mid(Source, i, 1)
                If InStr(1, SpanChars, ch) <= 0 Then Retval = Retval & ch
            Next i
        Else
            For i = 1 To Length
                ch = Mid(Source, i, 1)
                If InStr(1, SpanChars, ch) > 0 Then Retval = Retval & ch
            Next i
        End If
        StrSpan = Retval
    End Function

    Function StrReplace(ByRef s As String, ByRef t As String, ByRef u As String) As Integer
        Dim t_length, u_length As Integer
        Dim Position As Integer
        Dim Changes As Integer
        t_length = Len(t)
        u_length = Len(u)
        Position = InStr(1, s, t)
        While Position > 0
            Changes = Changes + 1
            s = Left(s, Position - 1) & u & Mid(s, Position + t_length)
            ' The next search starts after the inserted text, so a replacement containing t is not
            ' replaced again: s "aXa", t "a", u "aa" ends as "aaXaa" with a count of 2.
            Position = InStr(Position + u_length, s, t)
        End While
        StrReplace = Changes
    End Function
    Function StrInsert(ByRef Start As Integer, ByRef s As String, ByRef t As String) As String
        ' Start is 1-based and t goes in front of the character at Start: 3, "abcd", "X" gives
        ' "abXcd", and Start 1 prepends.
        StrInsert = Left(s, Start - 1) & t & Mid(s, Start)
    End Function
    Function IsChar(ByRef Char_Renamed As String) As Boolean
        ' Only the first character is tested; an empty string falls to Case Else and gives False.
        Select Case Left(Char_Renamed, 1)
            Case "A" To "Z" : IsChar = True
            Case "a" To "z" : IsChar = True
            Case "æ" : IsChar = True
            Case "ø" : IsChar = True
            Case "å" : IsChar = True
            Case "Æ" : IsChar = True
            Case "Ø" : IsChar = True
            Case "Å" : IsChar = True
            Case Else : IsChar = False
        End Select
    End Function
    ''' <summary>
    ''' Matches sExpr against sMatch from position iStart and returns how many characters were
    ''' consumed, or 0 when any token fails; text after the match is ignored. A token is a literal,
    ''' ".", or a [...] class with ranges and a leading ^, optionally followed by *, + or ?. Runs
    ''' are greedy with no backtracking, so "a*a" against "aaa" returns 0 because the first token
    ''' takes all three characters.
    ''' </summary>
    Function StrMatch(ByRef iStart As Integer, ByRef sExpr As String, ByRef sMatch As String) As Integer
        Dim i As Integer
        Dim k As Integer
        Dim StartCh As Integer
        Dim LastCh As Integer
        Dim LastMatch As Integer
        Dim ExprCh As Boolean
        Dim InRange As Boolean
        Dim MinReps As Integer
        Dim MaxReps As Integer
        Dim TokCh As String
        Dim LookCh As String
        Dim CountReps As Integer
        ' Position n of m_sCharSet holds Chr(n), so "." matches codes 1 to 255 and a range can be
        ' cut out with Mid by character code.
        If Len(m_sCharSet) = 0 Then
            For i = 1 To 255
                m_sCharSet = m_sCharSet & Chr(i)
            Next i
        End If
        StrMatch = 0
        k = iStart
        For i = 1 To Len(sExpr)
            ' Once sMatch is used up, any pattern token still unread makes the whole call return
            ' 0.
            If k <= Len(sMatch) Then
                ExprCh = False
                TokCh = ""
                LookCh = Mid(sExpr, i, 1)
                Select Case LookCh
                    Case "." : TokCh = m_sCharSet
                    Case "[" : i = i + 1
                        LastMatch = InStr(i, sExpr, "]")
                        ' Without a closing ] the class stays empty and this token matches no
                        ' character.
                        If LastMatch > 0 Then
                            ' A ^ right after [ negates only this class, since ExprCh is cleared
                            ' for every token.
                            ExprCh = (Mid(sExpr, i, 1) = "^")
                            If ExprCh Then i = i + 1
                            While i <> LastMatch
                                ' A dash right before the ] is a plain character, and a descending range adds nothing.
                                If Mid(sExpr, i + 1, 1) = "-" And i + 2 < LastMatch Then
                                    StartCh = Asc(Mid(sExpr, i, 1))
                                    LastCh = Asc(Mid(sExpr, i + 2, 1))
                                    TokCh = TokCh & Mid(m_sCharSet, StartCh, Math.Max(LastCh - StartCh + 1, 0))
                                    i = i + 2
                                Else
                                    TokCh = TokCh & Mid(sExpr, i, 1)
                                End If
                                i = i + 1
                            End While
                        End If
                    Case Else : TokCh = LookCh
                End Select
                StartCh = k
                If i < Len(sExpr) Then
                    LookCh = Mid(sExpr, i + 1, 1)
                    Select Case LookCh
                        ' * and + may run to the end of sMatch, while ? and a bare token look at
                        ' one position; MinReps decides whether zero hits is allowed.
                        Case "*" : LastCh = Len(sMatch) : MinReps = 0 : i = i + 1
                        Case "+" : LastCh = Len(sMatch) : MinReps = 1 : i = i + 1
                        Case "?" : LastCh = StartCh : MinReps = 0 : i = i + 1
                        Case Else : LastCh = StartCh : MinReps = 1
                    End Select
                Else
                    LastCh = StartCh
                    MinReps = 1
                End If
                CountReps = 0
                ' When the loop stops on a miss, k stays on that character, and when it runs out k
                ' is LastCh + 1, so the next token starts at the first unconsumed position.
                For k = StartCh To LastCh
                    LookCh = Mid(sMatch, k, 1)
                    InRange = (InStr(1, TokCh, LookCh) > 0)
                    If ExprCh Then InRange = Not InRange
                    If Not InRange Then Exit For
                    CountReps = CountReps + 1
                Next k
                If CountReps < MinReps Then
                    StrMatch = 0
                    Exit Function
                End If
                StrMatch = StrMatch + CountReps
            Else
                StrMatch = 0
                Exit Function
            End If
        Next i
    End Function
    Function StrConvDosToAnsi(ByRef s As String) As String
        Dim i As Integer
        Dim Ch As String
        StrConvDosToAnsi = ""
        For i = 1 To Len(s)
            Ch = Mid(s, i, 1)
            ' Six character codes are swapped with the ones StrConvAnsiToDos maps back, so the two
            ' functions undo each other on those characters and copy all others unchanged; Asc
            ' reads codes in the system ANSI code page.
            Select Case Asc(Ch)
                Case 146 : StrConvDosToAnsi = StrConvDosToAnsi & Chr(198)
                Case 157 : StrConvDosToAnsi = StrConvDosToAnsi & Chr(216)
                Case 143 : StrConvDosToAnsi = StrConvDosToAnsi & Chr(197)
                Case 145 : StrConvDosToAnsi = StrConvDosToAnsi & Chr(230)
                Case 155 : StrConvDosToAnsi = StrConvDosToAnsi & Chr(248)
                Case 134 : StrConvDosToAnsi = StrConvDosToAnsi & Chr(229)
                Case Else : StrConvDosToAnsi = StrConvDosToAnsi & Ch
            End Select
        Next i
    End Function
    Function StrConvAnsiToDos(ByRef s As String) As String
        Dim i As Integer
        Dim Ch As String
        StrConvAnsiToDos = ""
        For i = 1 To Len(s)
            Ch = Mid(s, i, 1)
            Select Case Asc(Ch)
                Case 198 : StrConvAnsiToDos = StrConvAnsiToDos & Chr(146)
                Case 216 : StrConvAnsiToDos = StrConvAnsiToDos & Chr(157)
                Case 197 : StrConvAnsiToDos = StrConvAnsiToDos & Chr(143)
                Case 230 : StrConvAnsiToDos = StrConvAnsiToDos & Chr(145)
                Case 248 : StrConvAnsiToDos = StrConvAnsiToDos & Chr(155)
                Case 229 : StrConvAnsiToDos = StrConvAnsiToDos & Chr(134)
                Case Else : StrConvAnsiToDos = StrConvAnsiToDos & Ch
            End Select
        Next i
    End Function
End Module
