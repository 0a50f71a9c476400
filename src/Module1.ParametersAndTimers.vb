' Splits and evaluates the argument text of command calls. Double-quoted literals, which arrive
' wrapped in Chr(255), are swapped out for numbered tokens so their commas cannot split an
' argument. The text is then cut at commas, the tokens are put back, and each part is passed to
' ComputaOperacion. EACText pulls the text between a command's parentheses and leaves whatever
' follows in the shared MoreFormula. Failures are reported through the shared FatalError and
' FatalErrorMessage, and two timer handlers add a timeout warning to temp_HtmlResult before ending
' the program.
Partial Module Module1

    ''' <summary>
    ''' Reports only whether tx holds any known operator: 0 for none, -1 for any. The code in t is
    ''' set but never returned.
    ''' </summary>
    Public Function LookOperands(tx As String) As Integer
        Dim j As Integer, t As Integer

        t = 0

        ' Each hit jumps straight to salir. Only zero versus nonzero t decides the result, so the
        ' order of checks changes t but never the return value. A leading sign counts too: "-5"
        ' returns -1 through the "-" check.
        j = InStr(tx, "||")
        If j <> 0 Then
            t = 7
            GoTo salir
        End If
        j = InStr(tx, "&&")
        If j <> 0 Then
            t = 8
            GoTo salir
        End If

        j = InStr(tx, "+")
        If j <> 0 Then
            t = 1
            GoTo salir
        End If

        j = InStr(tx, "..")
        If j <> 0 Then
            t = 1
            GoTo salir
        End If

        j = InStr(tx, "-")
        If j <> 0 Then
            t = 2
            GoTo salir
        End If

        j = InStr(tx, "/")
        If j <> 0 Then
            t = 3
            GoTo salir
        End If

        j = InStr(tx, "*")
        If j <> 0 Then
            t = 4
            GoTo salir
        End If

        j = InStr(tx, "^")
        If j <> 0 Then
            t = 5
            GoTo salir
        End If

        j = InStr(tx, "~")
        If j <> 0 Then
            t = 6
            GoTo salir
        End If

        If j = 0 Then
            j = InStr(tx, "==")
            If j <> 0 Then
                t = 14
                GoTo salir
            End If
        End If


        If j = 0 Then
            j = InStr(tx, ">=")
            If j <> 0 Then
                t = 12
                GoTo salir
            End If
        End If

        If j = 0 Then
            j = InStr(tx, "<=")
            If j <> 0 Then
                t = 13
                GoTo salir
            End If
        End If

        If j = 0 Then
            j = InStr(tx, "<>")
            If j <> 0 Then
                t = 15
                GoTo salir
            End If
        End If

        j = InStr(tx, ">")
        If j <> 0 Then
            t = 10
            GoTo salir
        End If

        j = InStr(tx, "<")
        If j <> 0 Then
            t = 11
            GoTo salir
        End If

salir:
        If t = 0 Then
            'No Operand found
            Return 0
        End If

        Return (-1)

    End Function

    ''' <summary>
    ''' Trims and peels outer parentheses in a loop until the text no longer has the form "(...)"
    ''' with its only ")" at the end.
    ''' </summary>
    Public Function DeleteSurroundingP(t As String) As String
        While 1 = 1
            t = t.Trim
            ' Strips only when the first ")" is the last character. "(a+b)" becomes "a+b", but
            ' "(a)+(b)" is kept, because its first ")" is at 3 and not at 7. "((a))" is also kept,
            ' since its first ")" is at 4 of 5. Empty text fails the "(" test and exits.
            If Left(t, 1) = "(" And InStr(t, ")") = Len(t) Then
                t = Mid(t, 2, Len(t) - 2)
            Else
                Exit While
            End If
        End While
        DeleteSurroundingP = t
    End Function

    ''' <summary>
    ''' Expects tx to start with ActualCommand directly followed by "(". It returns the text inside
    ''' that call's parentheses and stores anything after the matching ")" in MoreFormula. Any
    ''' runtime error sets FatalError and returns an empty string.
    ''' </summary>
    Public Function EACText(ActualCommand As String, tx As String) As String
        On Error GoTo err_

        Dim p1 As Integer, p2 As Integer
        Dim z As Integer
        Dim i As Integer

        p1 = 0
        p2 = 0
        z = Len(tx)
        ' Scans until the running "(" and ")" counts are equal and nonzero, so i lands on the ")"
        ' that closes the first "(". If they never balance, the loop ends with i = z + 1.
        For i = 1 To z
            If Mid(tx, i, 1) = "(" Then
                p1 = p1 + 1
            End If
            If Mid(tx, i, 1) = ")" Then
                p2 = p2 + 1
            End If
            If p1 = p2 And p1 <> 0 Then
                Exit For
            End If
        Next
        ' For ActualCommand "ABS" and tx "ABS(x+1)*2", i is 8, so MoreFormula gets "*2" and tx
        ' becomes "ABS(x+1)".
        If Len(tx) - i > 0 Then
            MoreFormula = Right(tx, Len(tx) - i)
        Else
            MoreFormula = ""
        End If
        tx = Left(tx, i)
        ' Drops the command name plus its "(" (8 - 3 - 1 = 4 characters remain, "x+1)"), and the
        ' next line drops the closing ")", giving "x+1".
        tx = Right(tx, Len(tx) - Len(ActualCommand) - 1)
        tx = Left(tx, Len(tx) - 1)

        EACText = tx
        Exit Function
err_:
        FatalError = -1
        FatalErrorMessage = "LU-C Runtime Error - EACText(..." & ErrorToString()
        Return ""
    End Function
    ''' <summary>
    ''' Splits tx at its first comma outside nested parentheses into p1 and p2, then evaluates both.
    ''' Errors are caught here and reported through FatalError.
    ''' </summary>
    Public Sub GetParameters(tx As String, ByRef p1 As String, ByRef p2 As String)
        On Error GoTo err_

        Dim i As Long, j As Integer, t As String
        Dim co As Long, lc As Long, li As Double

        Dim txOriginal As String
        txOriginal = tx

        Dim strs(0) As String, strsi As Integer, strsStr As String

        strsi = 0
        strsStr = ""

        'Isola Parametri "..."
        If InStr(tx, Chr(255)) <> 0 Then

            ' Copies tx into strsStr one character at a time. Each Chr(255)…Chr(255) literal is
            ' stored whole in strs(n) and written into strsStr as the token "··²²n²²··". For
            ' example, Chr(255)&"a,b"&Chr(255)&",x" yields strs(1) = the wrapped "a,b" and strsStr
            ' = "··²²1²²··,x".
            i = 0
            While 1 = 1
                i = i + 1
                If Mid(tx, i, 1) = Chr(255) Then
                    strsi = strsi + 1
                    ReDim Preserve strs(strsi)
                    strs(strsi) = ""

                    li = Timer
                    j = 0

                    ' Collects literal characters until the closing Chr(255), the end of tx, or
                    ' two seconds after the literal began. Only the timeout path sets j and raises
                    ' the missing-quote error below.
                    While 1 = 1
                        i = i + 1
                        If Mid(tx, i, 1) = Chr(255) Then
                            Exit While
                        Else
                            strs(strsi) = strs(strsi) & Mid(tx, i, 1)
                        End If
t:

                        If j Or i >= Len(tx) Then Exit While

                        If Timer - li >= 2 Then
                            j = -1
                            GoTo t
                        End If

                    End While


                    If j Then
                        FatalError = -1
                        FatalErrorMessage = "LU-C Runtime Error - Compute_Operation ('...') - Error: Possible Closing Double Quote is missing !<br><br>Tx=" & txOriginal
                        Exit Sub
                    End If
                    ' Puts the Chr(255) markers back so the restored argument has the same form it
                    ' had in tx.
                    strs(strsi) = Chr(255) & strs(strsi) & Chr(255)
                    strsStr = strsStr & "··²²" & strsi.ToString.Trim & "²²··"
                Else
                    strsStr = strsStr & Mid(tx, i, 1)
                End If

                If i >= Len(tx) Then Exit While
            End While


        End If


        ' Swaps so that tx holds the tokenized text the comma search works on. Without literals,
        ' strsStr stays empty and tx is unchanged.
        If strsStr <> "" Then
            Dim hh As String
            hh = strsStr
            strsStr = tx
            tx = hh
        End If


        ' A comma with more "(" than ")" before it belongs to a nested call. The search resumes
        ' after it. With "f(a,b),c", the comma at 4 is skipped, the one at 7 is used, and the
        ' result is p1 "f(a,b)" and p2 "c".
        lc = 1
        Do
            j = -1
            co = InStr(lc, tx, ",", vbTextCompare)

            If co <> 0 And CountCharacter(Left(tx, co), "("c) > CountCharacter(Left(tx, co), ")"c) Then
                j = 0
                lc = co + 1
            End If

        Loop While j = 0

        ' When no qualifying comma exists, co is 0 and Left gets length -1. This raises an error
        ' that the handler turns into a FatalError.
        p1 = Left(tx, co - 1)
        p2 = Right(tx, Len(tx) - co)

        ' Restores each token to its literal. The closing "²²··" keeps token 1 from matching
        ' inside token 11.
        For co = 1 To strsi
            p1 = Replace(p1, "··²²" & co.ToString.Trim & "²²··", strs(co), 1, -1, vbTextCompare)
            p2 = Replace(p2, "··²²" & co.ToString.Trim & "²²··", strs(co), 1, -1, vbTextCompare)
        Next

        ' Literals are restored before this call, so ComputaOperacion sees the original quoted
        ' text and never the tokens.
        p1 = ComputaOperacion(Trim(p1))
        p2 = ComputaOperacion(Trim(p2))
        Exit Sub
err_:
        FatalError = -1
        FatalErrorMessage = "LU-C Runtime Error - GetParameters('....',p1,p2) Error " & ErrorToString()
    End Sub

    ''' <summary>
    ''' Uses the same literal tokenizing as GetParameters, but cuts at the first two commas with no
    ''' parenthesis check, so a comma inside a nested call also splits. There is no error handler,
    ''' so too few commas raise an error to the caller.
    ''' </summary>
    Public Sub GetParameters3(tx As String, ByRef p1 As String, ByRef p2 As String, ByRef p3 As String)
        Dim i As Long, j As Integer
        Dim co As Long, li As Double

        Dim txOriginal As String
        txOriginal = tx

        Dim strs(0) As String, strsi As Integer, strsStr As String

        strsi = 0
        strsStr = ""

        'Isola Parametros "..."
        If InStr(tx, Chr(255)) <> 0 Then

            i = 0
            While 1 = 1
                i = i + 1
                If Mid(tx, i, 1) = Chr(255) Then
                    strsi = strsi + 1
                    ReDim Preserve strs(strsi)
                    strs(strsi) = ""

                    li = Timer
                    j = 0

                    While 1 = 1
                        i = i + 1
                        If Mid(tx, i, 1) = Chr(255) Then
                            Exit While
                        Else
                            strs(strsi) = strs(strsi) & Mid(tx, i, 1)
                        End If
t:

                        If j Or i >= Len(tx) Then Exit While

                        If Timer - li >= 2 Then
                            j = -1
                            GoTo t
                        End If

                    End While


                    If j Then
                        FatalError = -1
                        FatalErrorMessage = "LU-C Runtime Error - Compute_Operation ('...') - Error: Possible Closing Double Quote is missing !<br><br>Tx=" & txOriginal
                        Exit Sub
                    End If
                    strs(strsi) = Chr(255) & strs(strsi) & Chr(255)
                    strsStr = strsStr & "··²²" & strsi.ToString.Trim & "²²··"
                Else
                    strsStr = strsStr & Mid(tx, i, 1)
                End If

                If i >= Len(tx) Then Exit While
            End While


        End If


        If strsStr <> "" Then
            Dim hh As String
            hh = strsStr
            strsStr = tx
            tx = hh
        End If


        ' Each cut takes the text before the comma and keeps the rest in tx, so p3 receives
        ' everything after the second comma.
        co = InStr(tx, ",")
        p1 = Left(tx, co - 1)
        tx = Right(tx, Len(tx) - co)
        co = InStr(tx, ",")
        p2 = Left(tx, co - 1)
        tx = Right(tx, Len(tx) - co)
        p3 = tx

        ' The tokens are replaced in all three parts, because a literal may fall into any of them.
        For co = 1 To strsi
            p1 = Replace(p1, "··²²" & co.ToString.Trim & "²²··", strs(co), 1, -1, vbTextCompare)
            p2 = Replace(p2, "··²²" & co.ToString.Trim & "²²··", strs(co), 1, -1, vbTextCompare)
            p3 = Replace(p3, "··²²" & co.ToString.Trim & "²²··", strs(co), 1, -1, vbTextCompare)
        Next

        p1 = ComputaOperacion(Trim(p1))
        p2 = ComputaOperacion(Trim(p2))
        p3 = ComputaOperacion(Trim(p3))

    End Sub

    ''' <summary>
    ''' Cuts at the first three commas, ignoring parentheses, with the same literal tokenizing as
    ''' the other variants. Too few commas raise an error to the caller.
    ''' </summary>
    Public Sub GetParameters4(tx As String, ByRef p1 As String, ByRef p2 As String, ByRef p3 As String, ByRef p4 As String)
        Dim i As Long, j As Integer
        Dim co As Long, li As Double

        Dim txOriginal As String
        txOriginal = tx

        Dim strs(0) As String, strsi As Integer, strsStr As String

        strsi = 0
        strsStr = ""

        'Isola Parametros "..."
        If InStr(tx, Chr(255)) <> 0 Then

            i = 0
            While 1 = 1
                i = i + 1
                If Mid(tx, i, 1) = Chr(255) Then
                    strsi = strsi + 1
                    ReDim Preserve strs(strsi)
                    strs(strsi) = ""

                    li = Timer
                    j = 0

                    While 1 = 1
                        i = i + 1
                        If Mid(tx, i, 1) = Chr(255) Then
                            Exit While
                        Else
                            strs(strsi) = strs(strsi) & Mid(tx, i, 1)
                        End If
t:

                        If j Or i >= Len(tx) Then Exit While

                        If Timer - li >= 2 Then
                            j = -1
                            GoTo t
                        End If

                    End While


                    If j Then
                        FatalError = -1
                        FatalErrorMessage = "LU-C Runtime Error - Compute_Operation ('...') - Error: Possible Closing Double Quote is missing !<br><br>Tx=" & txOriginal
                        Exit Sub
                    End If
                    strs(strsi) = Chr(255) & strs(strsi) & Chr(255)
                    strsStr = strsStr & "··²²" & strsi.ToString.Trim & "²²··"
                Else
                    strsStr = strsStr & Mid(tx, i, 1)
                End If

                If i >= Len(tx) Then Exit While
            End While


        End If


        If strsStr <> "" Then
            Dim hh As String
            hh = strsStr
            strsStr = tx
            tx = hh
        End If


        co = InStr(tx, ",")
        p1 = Left(tx, co - 1)
        tx = Right(tx, Len(tx) - co)
        co = InStr(tx, ",")
        p2 = Left(tx, co - 1)
        tx = Right(tx, Len(tx) - co)
        p3 = tx
        ' p4 is taken from p3 before p3 is shortened. Reversing these two lines would make p4 read
        ' the already-cut text.
        co = InStr(p3, ",")
        p4 = Right(p3, Len(p3) - co)
        p3 = Left(p3, co - 1)

        For co = 1 To strsi
            p1 = Replace(p1, "··²²" & co.ToString.Trim & "²²··", strs(co), 1, -1, vbTextCompare)
            p2 = Replace(p2, "··²²" & co.ToString.Trim & "²²··", strs(co), 1, -1, vbTextCompare)
            p3 = Replace(p3, "··²²" & co.ToString.Trim & "²²··", strs(co), 1, -1, vbTextCompare)
            p4 = Replace(p4, "··²²" & co.ToString.Trim & "²²··", strs(co), 1, -1, vbTextCompare)
        Next

        p1 = ComputaOperacion(Trim(p1))
        p2 = ComputaOperacion(Trim(p2))
        p3 = ComputaOperacion(Trim(p3))
        p4 = ComputaOperacion(Trim(p4))

    End Sub

    ''' <summary>
    ''' Cuts at the first four commas, ignoring parentheses, and p5 receives everything after the
    ''' fourth. Too few commas raise an error to the caller.
    ''' </summary>
    Public Sub GetParameters5(tx As String, ByRef p1 As String, ByRef p2 As String, ByRef p3 As String, ByRef p4 As String, ByRef p5 As String)
        Dim i As Long, j As Integer
        Dim co As Long, li As Double

        Dim txOriginal As String
        txOriginal = tx

        Dim strs(0) As String, strsi As Integer, strsStr As String

        strsi = 0
        strsStr = ""

        'Isola Parametros "..."
        If InStr(tx, Chr(255)) <> 0 Then

            i = 0
            While 1 = 1
                i = i + 1
                If Mid(tx, i, 1) = Chr(255) Then
                    strsi = strsi + 1
                    ReDim Preserve strs(strsi)
                    strs(strsi) = ""

                    li = Timer
                    j = 0

                    While 1 = 1
                        i = i + 1
                        If Mid(tx, i, 1) = Chr(255) Then
                            Exit While
                        Else
                            strs(strsi) = strs(strsi) & Mid(tx, i, 1)
                        End If
t:

                        If j Or i >= Len(tx) Then Exit While

                        If Timer - li >= 2 Then
                            j = -1
                            GoTo t
                        End If

                    End While


                    If j Then
                        FatalError = -1
                        FatalErrorMessage = "LU-C Runtime Error - Compute_Operation ('...') - Error: Possible Closing Double Quote is missing !<br><br>Tx=" & txOriginal
                        Exit Sub
                    End If
                    strs(strsi) = Chr(255) & strs(strsi) & Chr(255)
                    strsStr = strsStr & "··²²" & strsi.ToString.Trim & "²²··"
                Else
                    strsStr = strsStr & Mid(tx, i, 1)
                End If

                If i >= Len(tx) Then Exit While
            End While


        End If


        If strsStr <> "" Then
            Dim hh As String
            hh = strsStr
            strsStr = tx
            tx = hh
        End If


        co = InStr(tx, ",")
        p1 = Left(tx, co - 1)
        tx = Right(tx, Len(tx) - co)
        co = InStr(tx, ",")
        p2 = Left(tx, co - 1)
        tx = Right(tx, Len(tx) - co)
        co = InStr(tx, ",")
        p3 = Left(tx, co - 1)
        tx = Right(tx, Len(tx) - co)
        co = InStr(tx, ",")
        p4 = Left(tx, co - 1)
        tx = Right(tx, Len(tx) - co)
        p5 = tx

        For co = 1 To strsi
            p1 = Replace(p1, "··²²" & co.ToString.Trim & "²²··", strs(co), 1, -1, vbTextCompare)
            p2 = Replace(p2, "··²²" & co.ToString.Trim & "²²··", strs(co), 1, -1, vbTextCompare)
            p3 = Replace(p3, "··²²" & co.ToString.Trim & "²²··", strs(co), 1, -1, vbTextCompare)
            p4 = Replace(p4, "··²²" & co.ToString.Trim & "²²··", strs(co), 1, -1, vbTextCompare)
            p5 = Replace(p5, "··²²" & co.ToString.Trim & "²²··", strs(co), 1, -1, vbTextCompare)

        Next

        p1 = ComputaOperacion(Trim(p1))
        p2 = ComputaOperacion(Trim(p2))
        p3 = ComputaOperacion(Trim(p3))
        p4 = ComputaOperacion(Trim(p4))
        p5 = ComputaOperacion(Trim(p5))

    End Sub

    ''' <summary>
    ''' Removes matching Chr(255) markers from both ends, repeating while both ends still carry one.
    ''' For example, Chr(255)&amp;"abc"&amp;Chr(255) becomes "abc", and a doubly wrapped value loses
    ''' both pairs.
    ''' </summary>
    Public Function StripPlaceholderMarkers(tx As String) As String

        While 1 = 1
            If ((Right(tx, 1) = Chr(255)) And (Left(tx, 1) = Chr(255))) Then
                ' A lone Chr(255) matches both tests, and Mid with length -1 would fail, so text
                ' shorter than two characters stops the loop.
                If Len(tx) >= 2 Then
                    tx = Mid(tx, 2, Len(tx) - 2)
                Else
                    Exit While
                End If
            Else
                Exit While
            End If
        End While
        StripPlaceholderMarkers = tx

    End Function


    ''' <summary>
    ''' Has the signature of a timer event handler. When the app's time limit fires, it reports how
    ''' long the run took and ends the program.
    ''' </summary>
    Public Sub HandleTimer(sender As Object, e As EventArgs)
        ' Timer returns seconds, so the difference is scaled to milliseconds. A start value of
        ' 100.25 read at 101.75 gives Int(1.5 * 1000) = 1500 ms. The doubled quotes put a quoted
        ' message into the assignment text.
        temp_HtmlResult = "_DB_WARNINGERROR=true;_DB_WARNINGERRORMESSAGE = ""App Timeout. It was set " &
             Val(ValorVariable("_TimeOutTime")) & " ms and the App ran for " & Int((Timer - RunTimeMsecs) * (1000)) & " ms. (1000 ms = one second)."";" & temp_HtmlResult & vbCrLf

        ' The warning is prepended before Run_End_Of_CGI, because End then stops the program and
        ' nothing after it runs.
        Run_End_Of_CGI()
        End
    End Sub

    ''' <summary>
    ''' Matches HandleTimer, but reports the general limit read from _General_TimeOutTime instead of
    ''' the app limit.
    ''' </summary>
    Public Sub General_HandleTimer(sender As Object, e As EventArgs)
        temp_HtmlResult = "_DB_WARNINGERROR=true;_DB_WARNINGERRORMESSAGE = ""General Timeout. Default is " &
             Val(ValorVariable("_General_TimeOutTime")) & " ms and the App ran for " & Int((Timer - RunTimeMsecs) * (1000)) & " ms. (1000 ms = one second)."";" & temp_HtmlResult & vbCrLf

        Run_End_Of_CGI()
        End
    End Sub

End Module
