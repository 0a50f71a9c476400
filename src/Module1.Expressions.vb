Partial Module Module1
    ''' <summary>
    ''' Evaluates one expression string of the script language and returns its value as a string.
    ''' Text values come back wrapped in Chr(255) markers, while numbers and True/False are mostly
    ''' returned bare. It works by recursion: a named call such as __LEN(...) is dispatched by name,
    ''' and a parenthesised group is evaluated and spliced back. Any other text is split at the
    ''' first operator found in a fixed search order, and both halves are evaluated again. Failures
    ''' are reported through the module-level FatalError and FatalErrorMessage, and "" is returned.
    ''' </summary>
    Function ComputaOperacion(ByVal tx As String) As String
        Dim n As Integer
        Dim Operando1_N, Operando2_N As Integer
        Dim Origen, Operando1, Operando2, Ope1, Ope2, Ope3, Ope4, Ope5 As String
        Dim TxIzquierda, TxDerecha, TxParentesis As String
        Dim Operador As String
        Dim Operador_N As Double
        Dim N_pos As Integer
        Dim PoPa As Integer
        Dim ParentesisAbierto As Integer
        Dim Palabra1 As String
        Dim ResultadoOperacion As String

        ' Trimming comes first because the later tests look at the first and last characters, so "
        ' (5) " must become "(5)" before the parenthesis check can match.
        tx = Trim(tx)

        ' Strips one pair of wrapping parentheses only when they are the only parentheses in the
        ' text. For example, "(2+3)" becomes "2+3", while "((2))" and "(a)+(b)" are left to the
        ' group scanner further down.
        If CountCharacter(tx, "("c) = 1 And Left(tx, 1) = "(" And CountCharacter(tx, ")"c) = 1 And Right(tx, 1) = ")" Then
            tx = Mid(tx, 2, Len(tx) - 2)
        End If

        ' Origen keeps the expression as it stood after trimming and unwrapping, so the
        ' missing-quote error message can still show it after tx has been rewritten.
        Origen = tx
        Ope1 = ""
        Ope2 = ""
        Ope3 = ""
        Ope4 = ""
        Ope5 = ""
        ResultadoOperacion = ""

        ' Once any call has set FatalError, each later call returns "" at once. A failure deep
        ' inside a nested expression therefore stops further evaluation instead of computing with
        ' bad values.
        If FatalError Then
            ComputaOperacion = ""
            Exit Function
        End If

        ' From here on, runtime errors jump to err_trap, such as a failed date or number
        ' conversion inside a built-in. Errors in the trimming and parenthesis check above are not
        ' covered by this handler.
        On Error GoTo err_trap

        ' Both operand values start empty, so the final Select sees "" for any operand that was
        ' never evaluated.
        Dim ValorOpe1 As String = ""
        Dim ValorOpe2 As String = ""

        ' The body runs once and leaves through Exit Do. The only way back to the top is Continue
        ' Do in the group scanner, after an empty "()" has been removed and tx rebuilt.
        Do 'LOOP_PARENT
            n = 0
            Operando1 = ""
            Operando2 = ""

            ' Any letter case is accepted, so "true" and "(TRUE)" both give the canonical "True"
            ' that the || and && operators compare against exactly.
            If UCase(tx) = "TRUE" Or UCase(tx) = "(TRUE)" Then
                ResultadoOperacion = "True"

            ElseIf UCase(tx) = "FALSE" Or UCase(tx) = "(FALSE)" Then
                ResultadoOperacion = "False"

            ElseIf ExistsVariable(tx) Then
                ResultadoOperacion = ValorVariable(tx)
                If ResultadoOperacion Is Nothing Then ResultadoOperacion = ""

                ' Non-numeric variable values are marked as text with Chr(255) on both sides, so
                ' an enclosing operator treats them as one literal. For example, a variable
                ' holding "a+b" is not split again at "+".
                If Not IsNumeric(ResultadoOperacion) Then
                    ResultadoOperacion = Chr(255) & ResultadoOperacion & Chr(255)
                End If
            Else
                ' Plain numbers are normalised through Val, so "007" gives "7" and "3.50" gives
                ' "3.5". Val reads a dot as the decimal separator regardless of culture.
                If IsNumeric(tx) Then
                    ResultadoOperacion = Val(tx).ToString
                Else
                    ' Text starting with the Chr(255) marker is a literal. n is the position of
                    ' the next marker within the rest of the text, and it equals Len-1 only when
                    ' that marker is the last character.
                    If Left(tx, 1) = Chr(255) Then
                        n = InStr(Right(tx, Len(tx) - 1), Chr(255))
                        ' Trace: marker, "abc", marker has length 5. The remainder "abc" plus
                        ' marker has its marker at 4 = 5-1, so the whole text is one literal and
                        ' is returned rebuilt from its inner part.
                        If n = Len(tx) - 1 Then
                            ResultadoOperacion = Chr(255) & Mid(tx, 2, Len(tx) - 2) & Chr(255)
                            Exit Do
                        End If
                        ' A literal followed by more text, such as a literal then "..x", skips
                        ' function dispatch and the group scanner. It goes straight to literal
                        ' protection and operator splitting.
                        GoTo label_n2
                    End If

                    ' Text of the form _$(...) whose only ")" is the last character is handed
                    ' whole to Replace_Strings_and_Arrobas. That value is returned without further
                    ' evaluation.
                    If Left(tx, 3) = "_$(" And Right(tx, 1) = ")" And InStr(tx, ")") = Len(tx) Then
                        ResultadoOperacion = Replace_Strings_and_Arrobas(tx)
                        Exit Do
                    End If

                    ' Operador_N selects the operation applied at the end. It is a Double because
                    ' concatenation is coded as 1.1 among the whole-number codes.
                    Operador_N = 0
                    Operador = ""
                    ' n is the first "(" and the word before it is the candidate function name.
                    ' After ToUpper, "__len(x)" and "__LEN(x)" dispatch alike.
                    n = InStr(tx, "(")
                    If n Then
LOOP_STATEMENTS:
                        Palabra1 = Left(tx, n - 1).ToUpper

                        ' An empty word means tx starts with "(", as in "(1+2)*3", which is not a
                        ' call and goes to the group scanner.
                        If Palabra1 = "" Then
                            GoTo Procesar_Operandos
                        End If

                        ' In every named case, EACText reduces tx to the call's argument text and
                        ' MoreFormula is read right after it as the text that follows the call.
                        ' Most cases then evaluate that argument recursively and apply a built-in.
                        ' If MoreFormula is empty, the built-in's value is the result. Otherwise
                        ' the value, usually wrapped in Chr(255) as a literal, is joined with the
                        ' trailing text and evaluated again so the remaining operators still
                        ' apply.
                        Select Case Palabra1
                            ' The argument is evaluated, passed through StripPlaceholderMarkers
                            ' and read with Val. So an argument "2" reaches Variable_Name as the
                            ' number 2, and unreadable text as 0.
                            Case "__VARIABLE_NAME"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Variable_Name(Val(StripPlaceholderMarkers(ComputaOperacion(tx))))
                                Else
                                    ' Wrapping the returned name in Chr(255) makes the recursive
                                    ' call treat it as one literal operand. Characters such as "+"
                                    ' inside the name are then not taken as operators when the
                                    ' trailing text is applied.
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Variable_Name(Val(StripPlaceholderMarkers(ComputaOperacion(tx)))) & Chr(255) & Operador)
                                End If

                            ' Same shape as __VARIABLE_NAME: the argument becomes a number through
                            ' Val before Variable_Value is called, and the value is treated as
                            ' text through N_pos -1.
                            Case "__VARIABLE_VALUE"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Variable_Value(Val(StripPlaceholderMarkers(ComputaOperacion(tx))))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Variable_Value(Val(StripPlaceholderMarkers(ComputaOperacion(tx)))) & Chr(255) & Operador)
                                End If

                            ' The hash, HTML, URL, Base64 and cleaning cases that follow differ
                            ' only in the helper called. Each helper gets the evaluated argument
                            ' after StripPlaceholderMarkers, and N_pos -1 makes its output be
                            ' treated as text.
                            Case "__SHA256"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = SHA256String(StripPlaceholderMarkers(ComputaOperacion(tx)))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & SHA256String(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If
                            Case "__SHA512"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = GenerateSHA512String(StripPlaceholderMarkers(ComputaOperacion(tx)))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & GenerateSHA512String(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If

                            Case "__CHECK_INVALID_HTML"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = CheckInvalidHTML(StripPlaceholderMarkers(ComputaOperacion(tx)))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & CheckInvalidHTML(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If

                            Case "__REPLACE_HTML_ENTITIES"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Replace_Html_Entities(StripPlaceholderMarkers(ComputaOperacion(tx)))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Replace_Html_Entities(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If

                            Case "__URL_DECODE"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = UrlDecode(StripPlaceholderMarkers(ComputaOperacion(tx)))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & UrlDecode(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If

                            Case "__URL_ENCODE"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = UrlEncode(StripPlaceholderMarkers(ComputaOperacion(tx)))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & UrlEncode(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If

                            Case "__ENC_BASE64"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Enc_Base64(StripPlaceholderMarkers(ComputaOperacion(tx)))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Enc_Base64(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If

                            Case "__DEC_BASE64"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Dec_Base64(StripPlaceholderMarkers(ComputaOperacion(tx)))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Dec_Base64(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If

                            Case "__ENC_BASE64_ASCII"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Enc_Base64_ASCII(StripPlaceholderMarkers(ComputaOperacion(tx)))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Enc_Base64_ASCII(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If

                            Case "__DEC_BASE64_ASCII"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Dec_Base64_ASCII(StripPlaceholderMarkers(ComputaOperacion(tx)))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Dec_Base64_ASCII(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If

                            Case "__CLEANVALUE"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = CleanValue(StripPlaceholderMarkers(ComputaOperacion(tx)))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & CleanValue(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If

                            Case "__ISBADEMAILFORMAT"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = IsBadEmailFormat(StripPlaceholderMarkers(ComputaOperacion(tx)))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & IsBadEmailFormat(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If

                            Case "__CLEANQUERY"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = CleanQuery(StripPlaceholderMarkers(ComputaOperacion(tx)))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & CleanQuery(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If

                            ' The argument is consumed by EACText but never evaluated, because
                            ' RandomCod takes no input.
                            Case "__RANDOMCOD"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = RandomCod()
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & RandomCod() & Chr(255) & Operador)
                                End If

                            ' Returns the module-level temp_HtmlResult as it currently stands, so
                            ' the value depends on whatever was stored there before this call.
                            Case "__HTMLRESULT"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = temp_HtmlResult
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & temp_HtmlResult & Chr(255) & Operador)
                                End If

                            ' The "short date" and "long time" formats follow the current culture,
                            ' so the text differs between machines. __DATETIME reads Date.Today
                            ' and TimeOfDay separately.
                            Case "__DATE"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Format(Date.Today, "short date").ToString
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Format(Date.Today, "short date").ToString & Chr(255) & Operador)
                                End If

                            Case "__TIME"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Format(TimeOfDay, "long time").ToString
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Format(TimeOfDay, "long time").ToString & Chr(255) & Operador)
                                End If

                            Case "__DATETIME"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Format(Date.Today, "short date").ToString & " " & Format(TimeOfDay, "long time").ToString
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Format(Date.Today, "short date").ToString & " " & Format(TimeOfDay, "long time").ToString & Chr(255) & Operador)
                                End If

                            ' Year, Month, Day, Hour, Minute and Second get a String and convert
                            ' it to a Date implicitly. Text that is not a valid date raises an
                            ' error that lands in err_trap and sets FatalError.
                            Case "__YEAR"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Year(StripPlaceholderMarkers(ComputaOperacion(tx))).ToString
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Year(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If

                            Case "__MONTH"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Month(StripPlaceholderMarkers(ComputaOperacion(tx))).ToString
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Month(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If

                            Case "__DAY"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Day(StripPlaceholderMarkers(ComputaOperacion(tx))).ToString
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Day(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If

                            Case "__HOUR"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Hour(StripPlaceholderMarkers(ComputaOperacion(tx))).ToString
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Hour(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If

                            Case "__MINUTE"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Minute(StripPlaceholderMarkers(ComputaOperacion(tx))).ToString
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Minute(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If

                            Case "__SECOND"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Second(StripPlaceholderMarkers(ComputaOperacion(tx))).ToString
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Second(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If

                            ' N_pos 0 leaves the length unwrapped, and the trailing-text branch
                            ' joins the bare number to that text. For "abc" followed by "+1", the
                            ' recursive call sees "3+1" and returns "4".
                            Case "__LEN"
                                N_pos = 0
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ' A Nothing result becomes "" before Len is taken, so an empty
                                    ' argument gives "0" instead of failing on ToString.
                                    ResultadoOperacion = StripPlaceholderMarkers(ComputaOperacion(tx))
                                    If ResultadoOperacion Is Nothing Then ResultadoOperacion = ""
                                    ResultadoOperacion = Len(ResultadoOperacion.ToString)
                                Else
                                    ResultadoOperacion = ComputaOperacion(Len(StripPlaceholderMarkers(ComputaOperacion(tx))) & Operador)
                                End If

                            Case "__NUMTOSTRING"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = NumToString(StripPlaceholderMarkers(ComputaOperacion(tx)))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & NumToString(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If

                            Case "__NUMTOSTRING_SP"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = GetMyNumberToWords(StripPlaceholderMarkers(ComputaOperacion(tx)))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & GetMyNumberToWords(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If

                            Case "__NUMTOSTRINGTH"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = NumToStringTh(StripPlaceholderMarkers(ComputaOperacion(tx)))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & NumToStringTh(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If

                            Case "__DATETOSTRING"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = DateToString(StripPlaceholderMarkers(ComputaOperacion(tx)))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & DateToString(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If

                            Case "__DOLLARTOSTRING"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = DollarToString(StripPlaceholderMarkers(ComputaOperacion(tx)))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & DollarToString(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If

                            ' Asc returns the first character's code. An empty argument makes Asc
                            ' raise an error, which err_trap turns into FatalError.
                            Case "__ASC"
                                N_pos = 0
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Asc(StripPlaceholderMarkers(ComputaOperacion(tx))).ToString
                                Else
                                    ResultadoOperacion = ComputaOperacion(Asc(StripPlaceholderMarkers(ComputaOperacion(tx))) & Operador)
                                End If

                            ' The trigonometric, square-root, exponent and log cases hand the
                            ' stripped string to Math functions, which convert it to Double
                            ' implicitly, so unreadable text fails through err_trap. __ABS and
                            ' __SGN read their argument with Val instead and get 0 from such text.
                            Case "__SIN"
                                N_pos = 0
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Math.Sin(StripPlaceholderMarkers(ComputaOperacion(tx))).ToString
                                Else
                                    ResultadoOperacion = ComputaOperacion(Math.Sin(StripPlaceholderMarkers(ComputaOperacion(tx))) & Operador)
                                End If

                            Case "__COS"
                                N_pos = 0
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Math.Cos(StripPlaceholderMarkers(ComputaOperacion(tx))).ToString
                                Else
                                    ResultadoOperacion = ComputaOperacion(Math.Cos(StripPlaceholderMarkers(ComputaOperacion(tx))) & Operador)
                                End If

                            Case "__TAN"
                                N_pos = 0
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Math.Tan(StripPlaceholderMarkers(ComputaOperacion(tx))).ToString
                                Else
                                    ResultadoOperacion = ComputaOperacion(Math.Tan(StripPlaceholderMarkers(ComputaOperacion(tx))) & Operador)
                                End If

                            Case "__SQR"
                                N_pos = 0
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Math.Sqrt(StripPlaceholderMarkers(ComputaOperacion(tx))).ToString
                                Else
                                    ResultadoOperacion = ComputaOperacion(Math.Sqrt(StripPlaceholderMarkers(ComputaOperacion(tx))) & Operador)
                                End If

                            Case "__EXP"
                                N_pos = 0
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Math.Exp(StripPlaceholderMarkers(ComputaOperacion(tx))).ToString
                                Else
                                    ResultadoOperacion = ComputaOperacion(Math.Exp(StripPlaceholderMarkers(ComputaOperacion(tx))) & Operador)
                                End If

                            ' The day number comes from Weekday with its default first day, and
                            ' WeekdayName produces the name under FirstDayOfWeek.System. The name
                            ' is localised text and is wrapped as a literal.
                            Case "__WEEKDAYNAME"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = WeekdayName(Weekday(StripPlaceholderMarkers(ComputaOperacion(tx))), False, FirstDayOfWeek.System)
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & WeekdayName(Weekday(StripPlaceholderMarkers(ComputaOperacion(tx))), False, FirstDayOfWeek.System) & Chr(255) & Operador)
                                End If
                                N_pos = -1
                            ' The day number is joined to the trailing text without markers, so it
                            ' can take part in arithmetic there. Without trailing text it is still
                            ' wrapped at the end because N_pos is -1.
                            Case "__WEEKDAY"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = CStr(Weekday(StripPlaceholderMarkers(ComputaOperacion(tx))))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Weekday(StripPlaceholderMarkers(ComputaOperacion(tx))) & Operador)
                                End If
                                N_pos = -1

                            Case "__LOG"
                                N_pos = 0
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Math.Log(StripPlaceholderMarkers(ComputaOperacion(tx))).ToString
                                Else
                                    ResultadoOperacion = ComputaOperacion(Math.Log(StripPlaceholderMarkers(ComputaOperacion(tx))) & Operador)
                                End If

                            ' Val turns unreadable text into 0, so "__ABS(abc)" gives "0" rather
                            ' than an error.
                            Case "__ABS"
                                N_pos = 0
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Math.Abs(Val(StripPlaceholderMarkers(ComputaOperacion(tx)))).ToString
                                Else
                                    ResultadoOperacion = ComputaOperacion(Math.Abs(Val(StripPlaceholderMarkers(ComputaOperacion(tx)))) & Operador)
                                End If

                            Case "__ATN"
                                N_pos = 0
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Math.Atan(StripPlaceholderMarkers(ComputaOperacion(tx))).ToString
                                Else
                                    ResultadoOperacion = ComputaOperacion(Math.Atan(StripPlaceholderMarkers(ComputaOperacion(tx))) & Operador)
                                End If

                            Case "__SGN"
                                N_pos = 0
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Math.Sign(Val(StripPlaceholderMarkers(ComputaOperacion(tx)))).ToString
                                Else
                                    ResultadoOperacion = ComputaOperacion(Math.Sign(Val(StripPlaceholderMarkers(ComputaOperacion(tx)))) & Operador)
                                End If

                            ' Timer counts seconds since midnight, so the value restarts at 0 each
                            ' day.
                            Case "__TIMER"
                                N_pos = 0
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Timer.ToString
                                Else
                                    ResultadoOperacion = ComputaOperacion(Timer.ToString & Operador)
                                End If

                            ' The generator is reseeded from Timer on every call. Rnd with a
                            ' positive argument returns the next value in the range 0 up to but
                            ' not including 1.
                            Case "__RND"
                                N_pos = 0
                                Randomize(Timer)
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Rnd(Timer).ToString
                                Else
                                    ResultadoOperacion = ComputaOperacion(Rnd(Timer) & Operador)
                                End If

                            Case "__MONTHNAME"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = MonthName(Month(StripPlaceholderMarkers(ComputaOperacion(tx))), False)
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & MonthName(Month(StripPlaceholderMarkers(ComputaOperacion(tx))), False) & Chr(255) & Operador)
                                End If
                                N_pos = -1
                            Case "__STRREVERSE"
                                N_pos = 0
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = StrReverse(StripPlaceholderMarkers(ComputaOperacion(tx)))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & StrReverse(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If
                                N_pos = -1
                            ' OpenURL gets the evaluated, stripped argument. An error raised
                            ' inside it reaches err_trap and sets FatalError.
                            Case "__GETURL"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = OpenURL(StripPlaceholderMarkers(ComputaOperacion(tx)))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & OpenURL(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If

                            ' Ope1 to Ope4 are used here as GetParameters4 leaves them, passed
                            ' through StripPlaceholderMarkers but not through ComputaOperacion.
                            ' The single-argument cases, by contrast, evaluate their argument. All
                            ' five Ope variables start as "" at the top of each call.
                            Case "__POSTURL"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                GetParameters4(tx, Ope1, Ope2, Ope3, Ope4)
                                If Operador = "" Then
                                    ResultadoOperacion = PostURL(StripPlaceholderMarkers(Ope1), StripPlaceholderMarkers(Ope2), StripPlaceholderMarkers(Ope3), StripPlaceholderMarkers(Ope4))
                                    If ResultadoOperacion Is Nothing Then ResultadoOperacion = ""
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & PostURL(StripPlaceholderMarkers(Ope1), StripPlaceholderMarkers(Ope2), StripPlaceholderMarkers(Ope3), StripPlaceholderMarkers(Ope4)) & Chr(255) & Operador)
                                End If

                            Case "__POSTURL_FILES"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                GetParameters5(tx, Ope1, Ope2, Ope3, Ope4, Ope5)
                                If Operador = "" Then
                                    ResultadoOperacion = PostURL_with_Files(StripPlaceholderMarkers(Ope1), StripPlaceholderMarkers(Ope2), StripPlaceholderMarkers(Ope3), StripPlaceholderMarkers(Ope4), StripPlaceholderMarkers(Ope5))
                                    If ResultadoOperacion Is Nothing Then ResultadoOperacion = ""
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & PostURL_with_Files(StripPlaceholderMarkers(Ope1), StripPlaceholderMarkers(Ope2), StripPlaceholderMarkers(Ope3), StripPlaceholderMarkers(Ope4), StripPlaceholderMarkers(Ope5)) & Chr(255) & Operador)
                                End If

                            ' __EXPLODE and __EXPLODE_TRIM take their three arguments from
                            ' GetParameters3. A Nothing value is turned into "" only in the branch
                            ' without trailing text.
                            Case "__EXPLODE"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                GetParameters3(tx, Ope1, Ope2, Ope3)
                                If Operador = "" Then
                                    ResultadoOperacion = Explode(StripPlaceholderMarkers(Ope1), StripPlaceholderMarkers(Ope2), StripPlaceholderMarkers(Ope3))
                                    If ResultadoOperacion Is Nothing Then ResultadoOperacion = ""
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Explode(StripPlaceholderMarkers(Ope1), StripPlaceholderMarkers(Ope2), StripPlaceholderMarkers(Ope3)) & Chr(255) & Operador)
                                End If

                            Case "__EXPLODE_TRIM"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                GetParameters3(tx, Ope1, Ope2, Ope3)
                                If Operador = "" Then
                                    ResultadoOperacion = Explode_Trim(StripPlaceholderMarkers(Ope1), StripPlaceholderMarkers(Ope2), StripPlaceholderMarkers(Ope3))
                                    If ResultadoOperacion Is Nothing Then ResultadoOperacion = ""
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Explode_Trim(StripPlaceholderMarkers(Ope1), StripPlaceholderMarkers(Ope2), StripPlaceholderMarkers(Ope3)) & Chr(255) & Operador)
                                End If

                            ' The size is joined to the trailing text without markers, so it takes
                            ' part in arithmetic as a number. Without trailing text it is still
                            ' wrapped at the end because N_pos is -1.
                            Case "__FILESIZE"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = FileSize(StripPlaceholderMarkers(ComputaOperacion(tx)))
                                Else
                                    ResultadoOperacion = ComputaOperacion(FileSize(StripPlaceholderMarkers(ComputaOperacion(tx))) & Operador)
                                End If
                            ' Dir returns "" when nothing matches the path, and that is the only
                            ' case giving "False". A wildcard pattern that matches any file gives
                            ' "True".
                            Case "__FILEEXIST"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    If Dir(StripPlaceholderMarkers(ComputaOperacion(tx))) <> "" Then
                                        ResultadoOperacion = "True"
                                    Else
                                        ResultadoOperacion = "False"
                                    End If
                                Else
                                    If Dir(StripPlaceholderMarkers(ComputaOperacion(tx))) <> "" Then
                                        ResultadoOperacion = ComputaOperacion("True" & Operador)
                                    Else
                                        ResultadoOperacion = ComputaOperacion("False" & Operador)
                                    End If
                                End If

                            ' Val reads the leading number of the evaluated argument, so "12abc"
                            ' gives "12" and "abc" gives "0". N_pos 0 keeps the number unwrapped.
                            Case "__VAL"
                                N_pos = 0
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Val(StripPlaceholderMarkers(ComputaOperacion(tx))).ToString
                                Else
                                    ResultadoOperacion = ComputaOperacion(Val(StripPlaceholderMarkers(ComputaOperacion(tx))) & Operador)
                                End If

                            ' __STR, __OCT, __HEX and __CHR pass the stripped string to the Visual
                            ' Basic conversion functions, which convert it to a number implicitly.
                            ' Their results are treated as text through N_pos -1.
                            Case "__STR"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Str(StripPlaceholderMarkers(ComputaOperacion(tx)))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Str(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If
                                N_pos = -1
                            Case "__OCT"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Oct(StripPlaceholderMarkers(ComputaOperacion(tx)))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Oct(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If
                                N_pos = -1
                            ' Int keeps N_pos 0, so its whole-number result can feed arithmetic in
                            ' the trailing text without markers.
                            Case "__INT"
                                N_pos = 0
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Int(StripPlaceholderMarkers(ComputaOperacion(tx))).ToString
                                Else
                                    ResultadoOperacion = ComputaOperacion(Int(StripPlaceholderMarkers(ComputaOperacion(tx))) & Operador)
                                End If

                            Case "__HEX"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Hex(StripPlaceholderMarkers(ComputaOperacion(tx)))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Hex(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If
                                N_pos = -1
                            ' Chr converts the stripped string to a character code implicitly, so
                            ' "65" gives "A". A code outside Chr's range raises an error trapped
                            ' as FatalError.
                            Case "__CHR"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = Chr(StripPlaceholderMarkers(ComputaOperacion(tx)))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Chr(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If
                                N_pos = -1
                            ' Each trim case turns a Nothing value into "" before trimming in the
                            ' branch without trailing text, so an empty argument yields "".
                            Case "__TRIM"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = StripPlaceholderMarkers(ComputaOperacion(tx))
                                    If ResultadoOperacion Is Nothing Then ResultadoOperacion = ""
                                    ResultadoOperacion = Trim(ResultadoOperacion)
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Trim(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If
                                N_pos = -1
                            Case "__RTRIM"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = StripPlaceholderMarkers(ComputaOperacion(tx))
                                    If ResultadoOperacion Is Nothing Then ResultadoOperacion = ""
                                    ResultadoOperacion = RTrim(ResultadoOperacion)
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & RTrim(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If
                                N_pos = -1
                            Case "__LTRIM"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = StripPlaceholderMarkers(ComputaOperacion(tx))
                                    If ResultadoOperacion Is Nothing Then ResultadoOperacion = ""
                                    ResultadoOperacion = LTrim(ResultadoOperacion)
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & LTrim(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If
                                N_pos = -1
                            ' __UCASE uses String.ToUpper and __LCASE uses LCase. Both follow the
                            ' current culture's casing rules.
                            Case "__UCASE"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = StripPlaceholderMarkers(ComputaOperacion(tx)).ToUpper
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & StripPlaceholderMarkers(ComputaOperacion(tx)).ToUpper & Chr(255) & Operador)
                                End If
                                N_pos = -1
                            Case "__LCASE"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = LCase(StripPlaceholderMarkers(ComputaOperacion(tx)))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & LCase(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If
                                N_pos = -1
                            ' Ope1 is the text, Ope2 the start position counted from 1, and Ope3
                            ' the length, with both numbers read through Val.
                            Case "__MID"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)

                                Operador = MoreFormula
                                GetParameters3(tx, Ope1, Ope2, Ope3)
                                If Operador = "" Then
                                    ' A zero length gives "" without calling Mid. A start below 1,
                                    ' such as "0", makes Mid raise an error that becomes
                                    ' FatalError. The zero guards in __MID, __SPACE, __LEFT,
                                    ' __RIGHT and __CONVERT_TO_ANY_BASE apply only when no text
                                    ' follows the call.
                                    If Val(StripPlaceholderMarkers(Ope3)) = 0 Then
                                        ResultadoOperacion = ""
                                    Else
                                        ResultadoOperacion = Mid(StripPlaceholderMarkers(Ope1), Val(StripPlaceholderMarkers(Ope2)), Val(StripPlaceholderMarkers(Ope3)))
                                    End If
                                    If ResultadoOperacion Is Nothing Then ResultadoOperacion = ""
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Mid(StripPlaceholderMarkers(Ope1), Val(StripPlaceholderMarkers(Ope2)), Val(StripPlaceholderMarkers(Ope3))) & Chr(255) & Operador)
                                End If
                                N_pos = -1
                            ' __DENC_TYPE2 and __DDEN_TYPE2 take three arguments from
                            ' GetParameters3 and treat the helper's output as text. A Nothing
                            ' value becomes "" in the branch without trailing text.
                            Case "__DENC_TYPE2"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                GetParameters3(tx, Ope1, Ope2, Ope3)
                                If Operador = "" Then
                                    ResultadoOperacion = dEnc_Type2(StripPlaceholderMarkers(Ope1), StripPlaceholderMarkers(Ope2), StripPlaceholderMarkers(Ope3))
                                    If ResultadoOperacion Is Nothing Then ResultadoOperacion = ""
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & dEnc_Type2(StripPlaceholderMarkers(Ope1), StripPlaceholderMarkers(Ope2), StripPlaceholderMarkers(Ope3)) & Chr(255) & Operador)
                                End If
                                N_pos = -1
                            Case "__DDEN_TYPE2"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                GetParameters3(tx, Ope1, Ope2, Ope3)
                                If Operador = "" Then
                                    ResultadoOperacion = dDen_Type2(StripPlaceholderMarkers(Ope1), StripPlaceholderMarkers(Ope2), StripPlaceholderMarkers(Ope3))
                                    If ResultadoOperacion Is Nothing Then ResultadoOperacion = ""
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & dDen_Type2(StripPlaceholderMarkers(Ope1), StripPlaceholderMarkers(Ope2), StripPlaceholderMarkers(Ope3)) & Chr(255) & Operador)
                                End If
                                N_pos = -1
                            Case "__SPACE"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ' The argument is evaluated once for the zero test and again
                                    ' for Space. Any effect of evaluating it, such as a URL
                                    ' request inside it, therefore happens twice.
                                    If Val(StripPlaceholderMarkers(ComputaOperacion(tx))) = 0 Then
                                        ResultadoOperacion = ""
                                    Else
                                        ResultadoOperacion = Space(Val(StripPlaceholderMarkers(ComputaOperacion(tx))))
                                    End If
                                    If ResultadoOperacion Is Nothing Then ResultadoOperacion = ""
                                Else
                                    ' With trailing text there is no zero test; Space gets the
                                    ' stripped string and converts it to a count implicitly.
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Space(StripPlaceholderMarkers(ComputaOperacion(tx))) & Chr(255) & Operador)
                                End If
                                N_pos = -1
                            ' Ope1 is the interval string given to DateAdd, Ope2 the amount read
                            ' with Val, and Ope3 a date parsed by CDate. A bad interval or date
                            ' ends in err_trap. The result is Date.ToString in the current
                            ' culture.
                            Case "__DATEADD"
                                N_pos = -1

                                tx = EACText(Palabra1, tx)

                                Operador = MoreFormula
                                GetParameters3(tx, Ope1, Ope2, Ope3)
                                If Operador = "" Then
                                    ResultadoOperacion = DateAdd(StripPlaceholderMarkers(Ope1), Val(StripPlaceholderMarkers(Ope2)), CDate(StripPlaceholderMarkers(Ope3))).ToString
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & DateAdd(StripPlaceholderMarkers(Ope1), Val(StripPlaceholderMarkers(Ope2)), CDate(StripPlaceholderMarkers(Ope3))) & Chr(255) & Operador)
                                End If

                            ' DateDiff returns a whole-number count, and N_pos 0 keeps it
                            ' unwrapped so it can be used in arithmetic.
                            Case "__DATEDIFF"
                                N_pos = 0
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                GetParameters3(tx, Ope1, Ope2, Ope3)
                                If Operador = "" Then
                                    ResultadoOperacion = DateDiff(StripPlaceholderMarkers(Ope1), CDate(StripPlaceholderMarkers(Ope2)), CDate(StripPlaceholderMarkers(Ope3))).ToString
                                Else
                                    ResultadoOperacion = ComputaOperacion(DateDiff(StripPlaceholderMarkers(Ope1), CDate(StripPlaceholderMarkers(Ope2)), CDate(StripPlaceholderMarkers(Ope3))) & Operador)
                                End If

                            ' CompareMethod.Text makes the search case-insensitive, and a count of
                            ' -1 replaces every match. So replacing "a" with "x" in "Aa" gives
                            ' "xx".
                            Case "__REPLACE"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                GetParameters3(tx, Ope1, Ope2, Ope3)
                                If Operador = "" Then
                                    ResultadoOperacion = Replace(StripPlaceholderMarkers(Ope1), StripPlaceholderMarkers(Ope2), StripPlaceholderMarkers(Ope3), 1, -1, CompareMethod.Text)
                                    If ResultadoOperacion Is Nothing Then ResultadoOperacion = ""
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Replace(StripPlaceholderMarkers(Ope1), StripPlaceholderMarkers(Ope2), StripPlaceholderMarkers(Ope3), 1, -1, CompareMethod.Text) & Chr(255) & Operador)
                                End If
                                N_pos = -1
                            ' New String needs a Char, so the stripped Ope1 is converted to one
                            ' implicitly and repeated Val(Ope2) times.
                            Case "__STRING"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                GetParameters(tx, Ope1, Ope2)
                                If Operador = "" Then
                                    ResultadoOperacion = New String(StripPlaceholderMarkers(Ope1), Val(StripPlaceholderMarkers(Ope2)))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & New String(StripPlaceholderMarkers(Ope1), Val(StripPlaceholderMarkers(Ope2))) & Chr(255) & Operador)
                                End If
                                N_pos = -1
                            ' A numeric first argument is formatted as a Double so that numeric
                            ' patterns apply: 3.14159 with "0.00" gives "3.14". Any other text is
                            ' formatted as a string.
                            Case "__FORMAT"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                GetParameters(tx, Ope1, Ope2)
                                If Operador = "" Then
                                    If IsNumeric(StripPlaceholderMarkers(Ope1)) Then
                                        ResultadoOperacion = Format(Val(StripPlaceholderMarkers(Ope1)), StripPlaceholderMarkers(Ope2))
                                    Else
                                        ResultadoOperacion = Format(StripPlaceholderMarkers(Ope1), StripPlaceholderMarkers(Ope2))
                                    End If
                                ElseIf IsNumeric(StripPlaceholderMarkers(Ope1)) Then
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Format(Val(StripPlaceholderMarkers(Ope1)), StripPlaceholderMarkers(Ope2)) & Chr(255) & Operador)
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Format(StripPlaceholderMarkers(Ope1), StripPlaceholderMarkers(Ope2)) & Chr(255) & Operador)
                                End If
                                N_pos = -1
                            ' CDate parses Ope1 under the current culture before Format applies
                            ' the pattern in Ope2. An unparseable date raises an error trapped as
                            ' FatalError.
                            Case "__FORMATDATE"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                GetParameters(tx, Ope1, Ope2)
                                If Operador = "" Then
                                    ResultadoOperacion = Format(CDate(StripPlaceholderMarkers(Ope1)), StripPlaceholderMarkers(Ope2))
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Format(CDate(StripPlaceholderMarkers(Ope1)), StripPlaceholderMarkers(Ope2)) & Chr(255) & Operador)
                                End If
                                N_pos = -1
                            ' Text comparison makes the search case-insensitive. The position
                            ' counts from 1, 0 means absent, and the number is returned unwrapped.
                            Case "__INSTR"
                                N_pos = 0
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                GetParameters(tx, Ope1, Ope2)
                                If Operador = "" Then
                                    ResultadoOperacion = InStr(1, StripPlaceholderMarkers(Ope1), StripPlaceholderMarkers(Ope2), CompareMethod.Text).ToString
                                Else
                                    ResultadoOperacion = ComputaOperacion(InStr(1, StripPlaceholderMarkers(Ope1), StripPlaceholderMarkers(Ope2), CompareMethod.Text) & Operador)
                                End If
                            ' Ope1 is the program to start and Ope2 its argument string. The
                            ' program's standard output becomes the result, unwrapped and joined
                            ' to any trailing text.
                            Case "__SHELL"
                                N_pos = 0
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                GetParameters(tx, Ope1, Ope2)

                                If Operador = "" Then
                                    Dim proc As New Process
                                    Dim procStartInfo As New ProcessStartInfo(StripPlaceholderMarkers(Ope1), StripPlaceholderMarkers(Ope2))
                                    ' Redirecting standard output requires UseShellExecute to be
                                    ' False; with True, Start raises an error that becomes
                                    ' FatalError.
                                    procStartInfo.UseShellExecute = False
                                    procStartInfo.RedirectStandardOutput = True
                                    proc.StartInfo = procStartInfo
                                    proc.Start()
                                    Dim result As String
                                    ' ReadToEnd returns only after the child closes its output, so
                                    ' this call waits until the program stops writing. Standard
                                    ' error is not captured.
                                    Using exeOutput As System.IO.StreamReader = proc.StandardOutput
                                        result = exeOutput.ReadToEnd()
                                    End Using
                                    ResultadoOperacion = result
                                Else
                                    Dim proc As New Process
                                    Dim procStartInfo As New ProcessStartInfo(StripPlaceholderMarkers(Ope1), StripPlaceholderMarkers(Ope2))
                                    procStartInfo.UseShellExecute = False
                                    procStartInfo.RedirectStandardOutput = True
                                    proc.StartInfo = procStartInfo
                                    proc.Start()
                                    Dim result As String
                                    Using exeOutput As System.IO.StreamReader = proc.StandardOutput
                                        result = exeOutput.ReadToEnd()
                                    End Using
                                    ResultadoOperacion = ComputaOperacion(result & Operador)
                                End If

                            ' Searches the module-level temp_HtmlResult for the evaluated argument
                            ' and returns the position counted from 1, or 0 when absent.
                            Case "__INSTRRESULT"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                If Operador = "" Then
                                    ResultadoOperacion = InStr(temp_HtmlResult, StripPlaceholderMarkers(ComputaOperacion(tx))).ToString
                                Else
                                    ResultadoOperacion = ComputaOperacion(InStr(temp_HtmlResult, StripPlaceholderMarkers(ComputaOperacion(tx))) & Operador)
                                End If
                            ' A base of zero, which includes unreadable text through Val, gives ""
                            ' without calling Convert_to_any_base.
                            Case "__CONVERT_TO_ANY_BASE"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                GetParameters(tx, Ope1, Ope2)
                                If Operador = "" Then
                                    If Val(StripPlaceholderMarkers(Ope2)) = 0 Then
                                        ResultadoOperacion = ""
                                    Else
                                        ResultadoOperacion = Convert_to_any_base(StripPlaceholderMarkers(Ope1), Val(StripPlaceholderMarkers(Ope2)))
                                    End If
                                    If ResultadoOperacion Is Nothing Then ResultadoOperacion = ""
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Convert_to_any_base(StripPlaceholderMarkers(Ope1), Val(StripPlaceholderMarkers(Ope2))) & Chr(255) & Operador)
                                End If
                                N_pos = -1
                            ' A start of -1 makes InStrRev search from the end, so the last
                            ' match's position is returned: "b" in "abcb" gives 4.
                            Case "__INSTRREV"
                                N_pos = 0
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                GetParameters(tx, Ope1, Ope2)
                                If Operador = "" Then
                                    ResultadoOperacion = InStrRev(StripPlaceholderMarkers(Ope1), StripPlaceholderMarkers(Ope2), -1, CompareMethod.Text).ToString
                                Else
                                    ResultadoOperacion = ComputaOperacion(InStrRev(StripPlaceholderMarkers(Ope1), StripPlaceholderMarkers(Ope2), -1, CompareMethod.Text) & Operador)
                                End If
                            ' __LEFT and __RIGHT read the count with Val. A zero count gives ""
                            ' only in the branch without trailing text, and a negative count makes
                            ' Left or Right raise an error.
                            Case "__LEFT"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                GetParameters(tx, Ope1, Ope2)
                                If Operador = "" Then
                                    If Val(StripPlaceholderMarkers(Ope2)) = 0 Then
                                        ResultadoOperacion = ""
                                    Else
                                        ResultadoOperacion = Left(StripPlaceholderMarkers(Ope1), Val(StripPlaceholderMarkers(Ope2)))
                                    End If
                                    If ResultadoOperacion Is Nothing Then ResultadoOperacion = ""
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Left(StripPlaceholderMarkers(Ope1), Val(StripPlaceholderMarkers(Ope2))) & Chr(255) & Operador)
                                End If
                                N_pos = -1
                            Case "__RIGHT"
                                N_pos = -1
                                tx = EACText(Palabra1, tx)
                                Operador = MoreFormula
                                GetParameters(tx, Ope1, Ope2)
                                If Operador = "" Then
                                    If Val(StripPlaceholderMarkers(Ope2)) = 0 Then
                                        ResultadoOperacion = ""
                                    Else
                                        ResultadoOperacion = Right(StripPlaceholderMarkers(Ope1), Val(StripPlaceholderMarkers(Ope2)))
                                    End If
                                    If ResultadoOperacion Is Nothing Then ResultadoOperacion = ""
                                Else
                                    ResultadoOperacion = ComputaOperacion(Chr(255) & Right(StripPlaceholderMarkers(Ope1), Val(StripPlaceholderMarkers(Ope2))) & Chr(255) & Operador)
                                End If
                                N_pos = -1
                            ' A word before "(" that is not a built-in has two outcomes. If
                            ' LookOperands accepts it, such as "1+__LEN" taken from
                            ' "1+__LEN(abc)", it goes to the group scanner. Otherwise it is an
                            ' unknown statement that halts evaluation through FatalError.
                            Case Else
                                If LookOperands(tx) Then
                                    GoTo Procesar_Operandos
                                End If
                                N_pos = 0
                                ResultadoOperacion = ""
                                FatalError = True
                                FatalErrorMessage = "LU-C Runtime Error - Compute_Operation ('...') - Error: Unknown Statement = '" & Palabra1 & "'"
                        End Select
                        ' Each case that ends normally skips operator splitting and goes straight
                        ' to the final wrapping step, using the N_pos value that case set.
                        GoTo Fin_De_Jarl_Wars
                    End If

' The group scanner finds the innermost parenthesised group, evaluates it on its own and puts its
' value back into the surrounding text.
Procesar_Operandos:
                    ' Text starting with "$" or "#" skips the group scanner and goes straight on
                    ' to literal protection and operator splitting.
                    If Left(tx, 1) = "$" Or Left(tx, 1) = "#" Then 'por si las moscas
                    Else
                        TxIzquierda = "" : TxDerecha = "" : TxParentesis = ""
                        Operando1_N = 0
                        Operando2_N = 0
                        PoPa = 0
                        ' Each "(" restarts TxParentesis and records its position, so the first
                        ' ")" closes the most recent "(", which is the innermost group.
                        ' TxIzquierda collects every character read so far. PoPa toggles on each
                        ' Chr(255), so parentheses inside literals are ignored.
                        For n = 1 To Len(tx)
                            If Mid(tx, n, 1) = Chr(255) Then
                                If PoPa = -1 Then
                                    PoPa = 0
                                Else
                                    PoPa = -1
                                End If
                            End If
                            If PoPa = 0 Then
                                If Mid(tx, n, 1) = "(" Then
                                    ParentesisAbierto = 1
                                    TxParentesis = ""
                                    Operando1_N = n
                                End If
                                If Mid(tx, n, 1) = ")" Then
                                    If ParentesisAbierto = 1 Then
                                        Operando2_N = n

                                        ' When the group runs from the first character to the
                                        ' last, it is replaced by its content, and the scan stops
                                        ' so that content is split by operators below. The content
                                        ' is TxParentesis minus its leading "(", since ")" has not
                                        ' been added yet.
                                        If Operando1_N = 1 And Operando2_N = Len(tx) Then
                                            TxParentesis = Right(TxParentesis, Len(TxParentesis) - 1)
                                            tx = TxParentesis
                                            Exit For 'BREAK
                                        End If

                                        ' Splits tx into the text before the group, the group with
                                        ' both parentheses, and the rest. Trace for "2*(3+4)-1":
                                        ' at the ")", TxIzquierda is "2*(3+4" and TxParentesis is
                                        ' "(3+4". This gives left "2*", group "(3+4)" and right
                                        ' "-1".
                                        TxIzquierda = Left(TxIzquierda, Len(TxIzquierda) - Len(TxParentesis))
                                        TxParentesis = TxParentesis & ")"
                                        TxDerecha = Right(tx, Len(tx) - Len(TxIzquierda) - Len(TxParentesis))
                                        ' An empty "()" not attached to a name is dropped, and
                                        ' evaluation restarts from the top with the shortened
                                        ' text.
                                        If TxParentesis = "()" And Not TxIzquierda Like "*[A-Za-z0-9_$#]" Then
                                            TxParentesis = ""
                                            tx = TxIzquierda & TxParentesis & TxDerecha
                                            Continue Do
                                        End If
                                        ' Identifier characters just before the group are moved
                                        ' into it so a call keeps its name. For "1+__LEN(abc)",
                                        ' the left part becomes "1+" and the group "__LEN(abc)",
                                        ' which the inner call then dispatches by name.
                                        If Not TxIzquierda = "" Then
                                            If TxIzquierda Like "*[A-Za-z0-9_$#]" Then 'A-Z, 0-9, _, $, #

                                                Do
                                                    If TxIzquierda Like "*[A-Za-z0-9_$#]" Then
                                                        TxParentesis = Right(TxIzquierda, 1) & TxParentesis
                                                        TxIzquierda = Left(TxIzquierda, Len(TxIzquierda) - 1)
                                                    Else
                                                        Exit Do
                                                    End If
                                                Loop Until TxIzquierda = ""
                                            End If
                                        End If
                                        ' With nothing on either side, the group together with its
                                        ' name is the whole text, so control returns to name
                                        ' dispatch with n at the first "(".
                                        If (TxIzquierda = "" And TxDerecha = "") Then
                                            n = InStr(tx, "(")
                                            GoTo LOOP_STATEMENTS
                                        Else
                                            ' The group is evaluated alone, its value spliced
                                            ' back, and the rebuilt text evaluated again. For
                                            ' "2*(3+4)-1" the second pass sees "2*7-1" and gives
                                            ' 13. The result returns directly, bypassing the final
                                            ' wrapping step.
                                            ResultadoOperacion = ComputaOperacion(TxIzquierda & ComputaOperacion(TxParentesis) & TxDerecha)
                                            ComputaOperacion = ResultadoOperacion
                                            Exit Function
                                        End If
                                    Else
                                        ' A ")" with no open group resets the group state, so a
                                        ' stray closing parenthesis is treated as ordinary text.
                                        ParentesisAbierto = 0
                                        TxParentesis = ""
                                    End If
                                End If
                            End If
                            TxIzquierda = TxIzquierda & Mid(tx, n, 1)
                            If ParentesisAbierto = 1 Then TxParentesis = TxParentesis & Mid(tx, n, 1)
                        Next
                    End If
' From here, string literals are hidden so that operator characters inside them cannot be matched
' by the operator search.
label_n2:
                    'Protegemos las cadenas
                    '-------------------------------------------------------------------------------
                    Dim M As Integer
                    Dim REP() As String
                    Dim Operador_cad As String
                    Dim TxTemp As String

                    ReDim REP(0)
                    M = 0
                    Operador_cad = ""
                    ' Each marker-delimited literal is copied, markers included, into REP(M) and
                    ' replaced in Operador_cad by a token built from its number. REP(0) stays
                    ' empty so literal numbers start at 1. Trace: a literal "a+b", then "..", then
                    ' a literal "c" becomes token 1, "..", token 2, so the "+" inside the first
                    ' literal is hidden from the search.
                    If InStr(tx, Chr(255)) Then
                        Dim cp As Double
                        Dim atruena As Integer
                        n = 0
Cadena:
                        n = n + 1
                        If Mid(tx, n, 1) = Chr(255) Then
                            M = M + 1 : ReDim Preserve REP(M) : REP(M) = ""
                            cp = Timer
                            atruena = 0
                            Do
                                n = n + 1
                                If Mid(tx, n, 1) = Chr(255) Then
                                    Exit Do
                                End If
                                REP(M) = REP(M) & Mid(tx, n, 1)
                                ' The scan of one literal gives up once it has run for two seconds
                                ' by Timer. That is reported as a missing closing quote, with
                                ' Origen in the message.
                                If Timer - cp >= 2 Then
                                    atruena = -1
                                    Exit Do
                                End If
                            Loop Until n >= Len(tx) Or atruena
                            If atruena Then
                                FatalError = True : FatalErrorMessage = "LU-C Runtime Error - Compute_Operation ('...') - Error: Possible Closing Double Quote is missing !" & "<br><br>" & "Tx=" & Origen
                                ComputaOperacion = ""
                                Exit Function
                            End If
                            REP(M) = Chr(255) & REP(M) & Chr(255)
                            Operador_cad = Operador_cad & "··²²" & M.ToString.Trim & "²²··"
                        Else
                            Operador_cad = Operador_cad & Mid(tx, n, 1)
                        End If
                        If n < Len(tx) Then GoTo Cadena
                    End If
                    ' After tokenising, tx and Operador_cad swap. tx now holds the token text used
                    ' for the operator search, and Operador_cad keeps the original text for
                    ' restoring afterwards.
                    If Operador_cad <> "" Then
                        TxTemp = Operador_cad
                        Operador_cad = tx
                        tx = TxTemp
                    End If
                    '-------------------------------------------------------------------------------
                    ' PROCESAMOS LAS OPERACIONES REALES
                    '-------------------------------------------------------------------------------

                    ' busca el operador
                    Operador = ""

                    ' Operators are searched in a fixed order and the first one found splits the
                    ' text, so operators searched earlier bind more loosely. In "2+3*4" the "+" is
                    ' found first, giving "2" and "3*4", so the result is 2+12 = 14. "~=", ">="
                    ' and "<=" are searched before "~", ">" and "<".
                    n = InStr(tx, "||")
                    If n Then
                        Operador_N = 7
                        Operador = "||"
                        GoTo Operador_Encontrado
                    End If

                    n = InStr(tx, "&&")
                    If n Then
                        Operador_N = 8
                        Operador = "&&"
                        GoTo Operador_Encontrado
                    End If

                    ' This test relies on n still being 0 from the failed "&&" search; the three
                    ' searches after it rely on the same.
                    If n = 0 Then n = InStr(tx, "~=") '¿!=?
                    If n Then
                        Operador_N = 15
                        Operador = "~="
                        GoTo Operador_Encontrado
                    End If

                    If n = 0 Then n = InStr(tx, "==")
                    If n Then
                        Operador_N = 14
                        Operador = "=="
                        GoTo Operador_Encontrado
                    End If

                    If n = 0 Then n = InStr(tx, ">=")
                    If n Then
                        Operador_N = 12
                        Operador = ">="
                        GoTo Operador_Encontrado
                    End If

                    If n = 0 Then n = InStr(tx, "<=")
                    If n Then
                        Operador_N = 13
                        Operador = "<="
                        GoTo Operador_Encontrado
                    End If

                    n = InStr(tx, ">")
                    If n Then
                        Operador_N = 10
                        Operador = ">"
                        GoTo Operador_Encontrado
                    End If

                    n = InStr(tx, "<")
                    If n Then
                        Operador_N = 11
                        Operador = "<"
                        GoTo Operador_Encontrado
                    End If

                    n = InStr(tx, "+")
                    If n Then
                        Operador_N = 1
                        Operador = "+"
                        GoTo Operador_Encontrado
                    End If

                    ' ".." is concatenation, coded 1.1. It is searched after "+", so "1..2+3"
                    ' splits at "+" first.
                    n = InStr(tx, "..")
                    If n Then
                        Operador_N = 1.1
                        Operador = ".." 'CONCATENAR
                        GoTo Operador_Encontrado
                    End If

                    ' "-" and "/" are located from the right so chains evaluate left to right.
                    ' "10-3-2" splits into "10-3" and "2", giving 7-2 = 5.
                    n = InStrRev(tx, "-")
                    If n Then
                        Operador_N = 2
                        Operador = "-"
                        GoTo Operador_Encontrado
                    End If

                    n = InStrRev(tx, "/")
                    If n Then
                        Operador_N = 3
                        Operador = "/"
                        GoTo Operador_Encontrado
                    End If

                    n = InStr(tx, "*")
                    If n Then
                        Operador_N = 4
                        Operador = "*"
                        GoTo Operador_Encontrado
                    End If

                    n = InStr(tx, "^")
                    If n Then
                        Operador_N = 5
                        Operador = "^"
                        GoTo Operador_Encontrado
                    End If

                    ' A lone "~" is the remainder operator. It is searched last, after "~=" has
                    ' already been ruled out.
                    n = InStr(tx, "~")
                    If n Then
                        Operador_N = 6
                        Operador = "~"
                        GoTo Operador_Encontrado
                    End If

                    ' With no operator, tx is a literal, a number or a name. The numeric test
                    ' requires tx to match Val(tx)'s string form, so "7" counts as a number while
                    ' "07" goes to ValorVariable.
                    If n = 0 Then
                        If Left(tx, 1) = Chr(255) Then
                            ResultadoOperacion = Mid(tx, 2, Len(tx) - 2)
                        ElseIf If(tx, "").Trim = Val(tx).ToString.Trim Then
                            ResultadoOperacion = Val(tx)
                        Else
                            ResultadoOperacion = ValorVariable(tx)
                        End If
                        GoTo Fin_De_Jarl_Wars
                    End If

Operador_Encontrado:
                    ' Operando1 is everything before the operator and Operando2 everything after
                    ' it, allowing for the operator's length. For "ab>=cd", n is 3, giving "ab"
                    ' and Right(tx, 6-3-1) = "cd".
                    If n Then
                        Operando1 = Left(tx, n - 1)
                        Operando2 = Right(tx, Len(tx) - n - (Len(Operador) - 1))

                        ' Each numbered token in the operands is swapped back for its saved
                        ' literal, markers included, and tx is restored to the original text.
                        If Not Operador_cad = "" Then
                            For n = 1 To M
                                Operando1 = Replace(Operando1, "··²²" & n.ToString.Trim & "²²··", REP(n), 1, -1, CompareMethod.Text)
                                Operando2 = Replace(Operando2, "··²²" & n.ToString.Trim & "²²··", REP(n), 1, -1, CompareMethod.Text)
                            Next
                            tx = Operador_cad
                        End If
                    Else
                        If Not Operador_cad = "" Then tx = Operador_cad
                    End If

                    ' N_pos starts as -1 when the left operand is a literal; the operator cases
                    ' below set it again.
                    N_pos = 0
                    If Left(Operando1, 1) = Chr(255) Then N_pos = -1

                    Select Case Operador_N
                        Case 0
                            ValorOpe1 = ValorVariable(tx)
                            If FatalError Then ComputaOperacion = ValorOpe1 : Exit Function
                        ' Both operands are evaluated recursively before the operator is applied.
                        ' A FatalError from either returns at once with that operand's value.
                        Case 1.1, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15
                            ValorOpe1 = ComputaOperacion(Operando1)
                            If FatalError Then ComputaOperacion = ValorOpe1 : Exit Function
                            ValorOpe2 = ComputaOperacion(Operando2)
                            If FatalError Then ComputaOperacion = ValorOpe2 : Exit Function
                    End Select

                    ' Repeated marker pairs are peeled off, so "abc" with two markers on each side
                    ' leaves "abc" and the operators work on bare values.
                    If Not If(ValorOpe1, "") = "" Then
                        Do
                            If Right(ValorOpe1, 1) = Chr(255) And Left(ValorOpe1, 1) = Chr(255) Then
                                ValorOpe1 = Mid(ValorOpe1, 2, Len(ValorOpe1) - 2)
                            End If
                        Loop Until Not (Right(ValorOpe1, 1) = Chr(255) And Left(ValorOpe1, 1) = Chr(255))
                    End If

                    If Not If(ValorOpe2, "") = "" Then
                        Do
                            If Right(ValorOpe2, 1) = Chr(255) And Left(ValorOpe2, 1) = Chr(255) Then
                                ValorOpe2 = Mid(ValorOpe2, 2, Len(ValorOpe2) - 2)
                            End If
                        Loop Until Not (Right(ValorOpe2, 1) = Chr(255) And Left(ValorOpe2, 1) = Chr(255))
                    End If

                    Select Case Operador_N
                        Case 0
                            ResultadoOperacion = ValorOpe1.ToString : N_pos = -1

                        Case 1 'SUMA
                            ' Arithmetic uses Val, so a text operand Val cannot read counts as 0,
                            ' and a literal "abc" plus 2 gives "2". Results are Doubles turned
                            ' into strings.
                            ResultadoOperacion = (Val(ValorOpe1) + Val(ValorOpe2)).ToString : N_pos = 0
                        Case 1.1 'CONCATENACION
                            ResultadoOperacion = (ValorOpe1 & ValorOpe2).ToString : N_pos = -1
                        Case 2 'RESTA
                            ResultadoOperacion = (Val(ValorOpe1) - Val(ValorOpe2)).ToString : N_pos = 0
                        Case 3 'DIVISION
                            ' Division is on Doubles, so dividing by 0 gives an infinity or NaN
                            ' string instead of raising an error.
                            ResultadoOperacion = (Val(ValorOpe1) / Val(ValorOpe2)).ToString : N_pos = 0
                        Case 4 'MULTIPLICACION
                            ResultadoOperacion = (Val(ValorOpe1) * Val(ValorOpe2)).ToString : N_pos = 0
                        Case 5 'POTENCIANCIA
                            ResultadoOperacion = (Val(ValorOpe1) ^ Val(ValorOpe2)).ToString : N_pos = 0
                        Case 6 'MODULO
                            ' The remainder is also computed on Doubles, so "7.5~2" gives 1.5.
                            ResultadoOperacion = (Val(ValorOpe1) Mod Val(ValorOpe2)).ToString : N_pos = 0
                        Case 7 'OR
                            ' Two numeric operands are combined bitwise after conversion to whole
                            ' numbers, so 5 || 3 gives 7. Otherwise each side counts as true only
                            ' when it is exactly "True", so a literal "yes" || "False" gives
                            ' "False".
                            If IsNumeric(ValorOpe1) And IsNumeric(ValorOpe2) Then
                                ResultadoOperacion = CLng(Val(ValorOpe1) Or Val(ValorOpe2)) : N_pos = 0
                            Else
                                Dim Logico1 As Integer
                                Dim Logico2 As Integer
                                Dim resultado As Integer

                                If ValorOpe1 = "True" Then Logico1 = -1 Else Logico1 = 0
                                If ValorOpe2 = "True" Then Logico2 = -1 Else Logico2 = 0

                                resultado = Logico1 Or Logico2

                                If resultado Then
                                    ResultadoOperacion = "True"
                                Else
                                    ResultadoOperacion = "False"
                                End If

                                N_pos = -1

                            End If

                        ' Same rules as ||: 6 && 3 gives 2, and text operands give "True" only
                        ' when both are exactly "True".
                        Case 8 'AND
                            If IsNumeric(ValorOpe1) And IsNumeric(ValorOpe2) Then
                                ResultadoOperacion = CLng(Val(ValorOpe1) And Val(ValorOpe2)) : N_pos = 0
                            Else
                                Dim Logico1 As Integer
                                Dim Logico2 As Integer
                                Dim resultado As Integer

                                If ValorOpe1 = "True" Then Logico1 = -1 Else Logico1 = 0
                                If ValorOpe2 = "True" Then Logico2 = -1 Else Logico2 = 0

                                resultado = Logico1 And Logico2

                                If resultado Then
                                    ResultadoOperacion = "True"
                                Else
                                    ResultadoOperacion = "False"
                                End If
                                N_pos = -1

                            End If

                        ' Comparisons are numeric when both sides are numeric, so "10" > "9" is
                        ' True, and are string comparisons otherwise. The Boolean result is stored
                        ' as "True" or "False".
                        Case 10 '>
                            If IsNumeric(ValorOpe1) And IsNumeric(ValorOpe2) Then
                                ResultadoOperacion = (Val(ValorOpe1) > Val(ValorOpe2))
                            Else
                                ResultadoOperacion = (ValorOpe1 > ValorOpe2)
                            End If : N_pos = -1
                        Case 11 '<
                            If IsNumeric(ValorOpe1) And IsNumeric(ValorOpe2) Then
                                ResultadoOperacion = (Val(ValorOpe1) < Val(ValorOpe2))
                            Else
                                ResultadoOperacion = (ValorOpe1 < ValorOpe2)
                            End If : N_pos = 0
                        Case 12 '>=
                            If IsNumeric(ValorOpe1) And IsNumeric(ValorOpe2) Then
                                ResultadoOperacion = (Val(ValorOpe1) >= Val(ValorOpe2))
                            Else
                                ResultadoOperacion = (ValorOpe1 >= ValorOpe2)
                            End If : N_pos = 0
                        Case 13 '<=
                            If IsNumeric(ValorOpe1) And IsNumeric(ValorOpe2) Then
                                ResultadoOperacion = (Val(ValorOpe1) <= Val(ValorOpe2))
                            Else
                                ResultadoOperacion = (ValorOpe1 <= ValorOpe2)
                            End If : N_pos = 0
                        Case 14 '==
                            If IsNumeric(ValorOpe1) And IsNumeric(ValorOpe2) Then
                                ResultadoOperacion = (Val(ValorOpe1) = Val(ValorOpe2))
                            Else
                                ResultadoOperacion = (ValorOpe1 = ValorOpe2)
                            End If : N_pos = 0
                        ' Numeric operands compare by value, so "1.0" ~= "1" gives "False" because
                        ' both read as 1.
                        Case 15 '~=
                            If IsNumeric(ValorOpe1) And IsNumeric(ValorOpe2) Then
                                ResultadoOperacion = Not (Val(ValorOpe1) = Val(ValorOpe2))
                            Else
                                ResultadoOperacion = (ValorOpe1 <> ValorOpe2)
                            End If : N_pos = 0
                    End Select

' Results marked as text by N_pos get Chr(255) on both sides, unless they already start with one.
Fin_De_Jarl_Wars:
                    If N_pos And Left(ResultadoOperacion, 1) <> Chr(255) Then ResultadoOperacion = Chr(255) & ResultadoOperacion & Chr(255)

                End If
            End If
            Exit Do
        Loop Until 0 'LOOP_PARENT
        ComputaOperacion = ResultadoOperacion
        Exit Function

' Any trapped runtime error sets FatalError, stores Err.Description in FatalErrorMessage and
' returns "". The FatalError checks in the calls above then stop further work.
err_trap:
        FatalError = True
        FatalErrorMessage = "LU-C Runtime Error - Compute_Operation ('...') - Error: " & Err.Description
        ComputaOperacion = ""
        Exit Function
        Resume Next
    End Function

End Module
