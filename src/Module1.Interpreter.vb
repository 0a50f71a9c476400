Partial Module Module1

    ''' <summary>
    ''' Runs one script program. The text is split into stored lines, then rewritten in fixed
    ''' passes: __REPEAT/__UNTIL, __WHILE, __FOR, __SELECT and finally __IF/__ELSE/__END_IF blocks
    ''' all become __LINE_LABEL lines, __GOTO lines and "__IF &lt;cond&gt; __THEN_GOTO
    ''' &lt;label&gt;" jumps. Labels are then indexed and the lines run in order: lines not starting
    ''' with "__" are output text, the rest go through one Select Case. Pass order matters, because
    ''' __SELECT produces __IF ... __THEN blocks that only the later __IF pass turns into jumps.
    ''' Errors are reported through FatalError, FatalErrorMessage and ctSend.
    ''' </summary>
    Public Sub EjecutaObjeto(ByVal ProgramObj As String, ByVal Programa As String, Optional ByVal Set_inDebug As Integer = 0)

        Dim _Status_True_False As Integer
        ' inDebug is not local, so the optional argument also affects anything else that reads it
        ' until the next run sets it again.
        inDebug = Set_inDebug
        ' From here on any runtime error, during the rewriting passes as well as during execution,
        ' lands in Err_Program.
        On Error GoTo Err_Program
        Dim _p_ShowReport As Boolean = False
        ' _Labels keeps label names in row 0 and their line indexes in row 1. _gl_Source and
        ' _gl_Label_Line are parallel arrays used from index 1: the stored line and its line
        ' number in the submitted text, so messages point to what the author wrote even after
        ' generated lines have been inserted.
        Dim _Labels(1, 0) As String, _Labels_Count As Integer = 0, _Int_Program_Counter As Long, _Max_Program_Lines As Long = 0
        Dim _gl_Source(0) As String, _gl_Label_Line(0) As Long, _gl_Counter As Long = 0
        ' Timer gives the seconds since midnight, taken here at the start of each run.
        RunTimeMsecs = Timer
        ' Lines are later split on CR alone, so CRLF pairs are reduced to CR first.
        ProgramObj = Replace(ProgramObj, vbCrLf, vbCr)
        Dim _Temp_Line As Integer = 0
        Dim _folder As String, _Filename As String, CodeLine As String = ""

        ' With ShowSourceCode set the run becomes a listing: the text is shown at several stages
        ' and execution stops before the first line would run.
        If ShowSourceCode Then
            ctSend(Display_Html_Content(ProgramObj, "Page Name:" & Programa, "Source Code Without Processing"))
        End If
        ProgramObj = Replace(ProgramObj, vbTab, " ")


        ' The appended __BREAK guarantees at least one stored line, which the passes below need
        ' because they read index 1 before comparing with the count, and it is the line that
        ' normally ends execution, since the run loop itself has no end-of-array test.
        ProgramObj = ProgramObj & vbCr & "__BREAK" & vbCr
        ProgramObj = ReplaceStrings(ProgramObj)

        If ShowSourceCode Then
            ctSend(Display_Html_Content(ProgramObj, "Page Name:" & Programa, "Source Code After __Break added at the end and ReplaceStrings Processed"))
        End If

        If ShowSourceCode Then
            ctSend(Display_Html_Content(ProgramObj, "Page Name:" & Programa, "Source Code After LookFor_Upload_Image and LookFor_Upload_File Processed"))
        End If

        Dim _i_goto As Long, _int_pos As Long
        ' Splits the text into lines, dropping blank lines and whole-line comments and cutting
        ' trailing ones. _Max_Program_Lines counts every physical line, kept or not, so each kept
        ' line is stored with its original number: "__LET A=1 -- set" on the fifth line is stored
        ' as "__LET A=1" with number 5.
        Do
            CodeLine = ""
            _int_pos = InStr(ProgramObj, vbCr)
            If _int_pos Then
                CodeLine = Left(ProgramObj, _int_pos - 1)
                ProgramObj = Right(ProgramObj, Len(ProgramObj) - _int_pos)
            Else
                If ProgramObj <> "" Then
                    CodeLine = ProgramObj
                    ProgramObj = ""
                End If
            End If
            ' HTML comment delimiters are swapped for placeholders before comments are cut and put
            ' back afterwards, so "<!-- x -->" in output text is not taken for a script comment.
            CodeLine = Replace(CodeLine, "<!--", "··1·1·1··")
            CodeLine = Replace(CodeLine, "-->", "··2·2·2··")
            CodeLine = Replace(CodeLine, "//-->", "··3·3·3··")
            ' A " -- " anywhere ends the line. Afterwards a trimmed line starting with "-- " is
            ' dropped entirely, and any other line is cut at its first "-- ".
            _i_goto = InStr(CodeLine, " -- ")
            If _i_goto Then
                CodeLine = Left(CodeLine, _i_goto - 1)
            End If
            _Max_Program_Lines = _Max_Program_Lines + 1
            If CodeLine Is Nothing Then CodeLine = ""
            If CodeLine.Trim <> "" Then
                If Left(CodeLine.Trim, 3) <> "-- " Then
                    _i_goto = InStr(CodeLine, "-- ")
                    If _i_goto Then
                        CodeLine = Left(CodeLine, _i_goto - 1)
                    End If
                    CodeLine = Replace(CodeLine, "··1·1·1··", "<!--")
                    CodeLine = Replace(CodeLine, "··2·2·2··", "-->")
                    CodeLine = Replace(CodeLine, "··3·3·3··", "//-->")
                    _gl_Counter = _gl_Counter + 1
                    ReDim Preserve _gl_Source(_gl_Counter)
                    ReDim Preserve _gl_Label_Line(_gl_Counter)
                    _gl_Source(_gl_Counter) = CodeLine
                    _gl_Label_Line(_gl_Counter) = _Max_Program_Lines
                End If
            End If
        Loop Until ProgramObj = ""
        ' __REPEAT/__UNTIL pass. _Condicion tracks depth; in each sweep only the outermost pair is
        ' rewritten, and meeting an inner one sets _Cuantos so another sweep follows, peeling one
        ' nesting level each time. __REPEAT becomes "__LINE_LABEL _REPEAT_<n>" and its __UNTIL
        ' becomes "__IF (<cond>)==false __THEN_GOTO _REPEAT_<n>".
        Dim _Cuantos As Integer = 0, _Repeat As String = "", _Until As String = "", _Condicion As Integer
        Do
            _Repeat = ""

            _Until = ""
            _Condicion = 0
            _Cuantos = 0
            For _i_goto = 1 To _gl_Counter
                CodeLine = _gl_Source(_i_goto)
                ' This pass only replaces lines and inserts none, so a For loop whose bound is
                ' fixed at the start still reaches every line.
                CodeLine = Trim(CodeLine)
                If Left(UCase(CodeLine), Len("__REPEAT")) = "__REPEAT" Then
                    _Condicion = _Condicion + 1
                    If _Repeat = "" Then
                        Randomize(Timer)
                        ' The suffix that ties the labels of one construct together: two Rnd
                        ' results after a reseed from the clock, turned into text with ".", "-",
                        ' "+" and "E" removed so only digits remain, then joined.
                        _Repeat = Replace(Replace(Replace(Replace(UCase(Trim(Str(Rnd(Timer)))), ".", ""), "-", ""), "+", ""), "E", "") & Replace(Replace(Replace(Replace(UCase(Trim(Str(Rnd(Timer)))), ".", ""), "-", ""), "+", ""), "E", "")
                        CodeLine = "__LINE_LABEL _REPEAT_" & _Repeat
                        _gl_Source(_i_goto) = CodeLine
                    Else
                        ' Example: REPEAT a, REPEAT b, UNTIL b, UNTIL a. Sweep one labels a at
                        ' depth 1, flags REPEAT b at depth 2 and UNTIL b at depth 1, and rewrites
                        ' UNTIL a at depth 0; sweep two sees only b's pair, now outermost,
                        ' rewrites it, flags nothing, and the loop ends.
                        _Cuantos = -1
                    End If
                End If
                If Left(UCase(CodeLine), Len("__UNTIL ")) = "__UNTIL " Then
                    _Condicion = _Condicion - 1
                    If _Condicion = 0 Then
                        _Until = Right(CodeLine, Len(CodeLine) - Len("__UNTIL "))
                        ' __THEN_GOTO jumps when its condition is true, so comparing the
                        ' until-condition with false makes the jump back happen while that
                        ' condition is still false.
                        CodeLine = "__IF (" & _Until & ")==false __THEN_GOTO _REPEAT_" & _Repeat
                        _Repeat = ""
                        _gl_Source(_i_goto) = CodeLine
                    Else
                        _Cuantos = -1
                    End If
                End If

            Next
            ' After a sweep, positive depth means an opener without closer and negative depth a
            ' closer without opener. _Cuantos is cleared so no further sweep runs; processing goes
            ' on to the listing only when ShowSourceCode is set.
            If _Condicion > 0 Then
                FatalError = -1
                FatalErrorMessage = "<br><br>LU-C Runtime Error - __Repeat Without __Until [__Repeat __Until]<br><br>"
                ctSend(FatalErrorMessage)
                _Cuantos = 0
                If ShowSourceCode = 0 Then GoTo Prog__Exit
            End If
            If _Condicion < 0 Then
                FatalError = -1
                FatalErrorMessage = "<br><br>LU-C Runtime Error - __Until Without __Repeat [__Repeat __Until]<br><br>"
                ctSend(FatalErrorMessage)
                _Cuantos = 0
                If ShowSourceCode = 0 Then GoTo Prog__Exit
            End If
        Loop While _Cuantos

        _Cuantos = 0
        _Repeat = ""
        _Until = ""
        _Condicion = 0
        ' __WHILE pass, using the same depth and sweep scheme; "__WHILE <cond> __DO" must end in "
        ' __DO". Unlike the __REPEAT pass this walks with a Do loop that re-reads _gl_Counter each
        ' step, since a For loop fixes its bound once, before Insert_Code_Below, which receives
        ' the counter and both arrays, has added lines.
        Do
            _Repeat = ""

            _Until = ""
            _Condicion = 0
            _Cuantos = 0
            _i_goto = 0
            Do
                _i_goto = _i_goto + 1
                CodeLine = _gl_Source(_i_goto)
                CodeLine = Trim(CodeLine)
                If Left(UCase(CodeLine), Len("__WHILE ")) = "__WHILE " Then
                    _Condicion = _Condicion + 1
                    If _Repeat = "" Then
                        _Until = Right(CodeLine, Len(CodeLine) - Len("__WHILE "))
                        If UCase(Right(_Until, 5)) = " __DO" Then
                            _Until = Left(_Until, Len(_Until) - 5)
                        Else
                            ' The error is reported, but the line is still rewritten with the
                            ' whole remainder as its condition, which only comes into play when
                            ' ShowSourceCode lets processing continue.
                            FatalError = -1
                            FatalErrorMessage = "<br><br>LU-C Runtime Error - __WHILE Without __DO [__WHILE <Cond> __DO __END_WHILE]<br><br>"
                            ctSend(FatalErrorMessage)
                            If ShowSourceCode = 0 Then GoTo Prog__Exit
                        End If
                        Randomize(Timer)
                        _Repeat = Replace(Replace(Replace(Replace(UCase(Trim(Str(Rnd(Timer)))), ".", ""), "-", ""), "+", ""), "E", "") & Replace(Replace(Replace(Replace(UCase(Trim(Str(Rnd(Timer)))), ".", ""), "-", ""), "+", ""), "E", "")
                        ' "__WHILE I<3 __DO", a body and "__END_WHILE" become "__LINE_LABEL
                        ' _WHILE_<n>", "__IF (I<3)==false __THEN_GOTO _END_WHILE_<n>", the body,
                        ' "__GOTO _WHILE_<n>" and "__LINE_LABEL _END_WHILE_<n>": the test sits at
                        ' the top and the jump back where __END_WHILE was.
                        CodeLine = "__LINE_LABEL _WHILE_" & _Repeat
                        _gl_Source(_i_goto) = CodeLine
                        CodeLine = "__IF (" & _Until & ")==false __THEN_GOTO _END_WHILE_" & _Repeat
                        Call Insert_Code_Below(_i_goto, CodeLine, _gl_Counter, _gl_Source, _gl_Label_Line)
                    Else
                        _Cuantos = -1
                    End If
                End If
                ' After a __WHILE rewrite CodeLine holds the inserted __IF line, so the same line
                ' can never also count as an __END_WHILE.
                If Left(UCase(CodeLine), Len("__END_WHILE")) = "__END_WHILE" Then
                    _Condicion = _Condicion - 1
                    If _Condicion = 0 Then
                        CodeLine = "__GOTO _WHILE_" & _Repeat
                        _gl_Source(_i_goto) = CodeLine
                        CodeLine = "__LINE_LABEL _END_WHILE_" & _Repeat
                        Call Insert_Code_Below(_i_goto, CodeLine, _gl_Counter, _gl_Source, _gl_Label_Line)
                        _Repeat = ""
                    Else
                        _Cuantos = -1
                    End If
                End If
            Loop Until _i_goto = _gl_Counter

            If _Condicion > 0 Then
                FatalError = -1
                FatalErrorMessage = "<br><br>LU-C Runtime Error - __WHILE Without __END_WHILE [__WHILE __END_WHILE]<br><br>"
                ctSend(FatalErrorMessage)
                _Cuantos = 0
                If ShowSourceCode = 0 Then GoTo Prog__Exit
            End If
            If _Condicion < 0 Then
                FatalError = -1
                FatalErrorMessage = "<br><br>LU-C Runtime Error - __END_WHILE Without __WHILE [__WHILE __END_WHILE]<br><br>"
                ctSend(FatalErrorMessage)
                _Cuantos = 0
                If ShowSourceCode = 0 Then GoTo Prog__Exit
            End If
        Loop While _Cuantos



        _Cuantos = 0
        _Repeat = ""
        _Until = ""
        _Condicion = 0
        Dim _Fortime As String = ""
        Dim _For1 As String = ""
        Dim _For2 As String = ""
        Dim _For3 As String = ""
        Do
            _Repeat = ""

            _Until = ""
            _Condicion = 0
            _Cuantos = 0
            _i_goto = 0
            Do
                _i_goto = _i_goto + 1
                CodeLine = _gl_Source(_i_goto)
                CodeLine = Trim(CodeLine)
                ' __FOR pass. "__FOR I=<a> TO <b> __STEP <s>" is cut at the first "=", then at "
                ' TO " in any case, then at " __STEP "; without a step the step is "1". A missing
                ' "=" or " TO " is fatal.
                If Left(UCase(CodeLine), Len("__FOR ")) = "__FOR " Then
                    _Condicion = _Condicion + 1
                    If _Repeat = "" Then
                        _Until = Right(CodeLine, Len(CodeLine) - Len("__FOR "))
                        _int_pos = InStr(_Until, "=")
                        If _int_pos Then
                            _Fortime = Trim(Left(_Until, _int_pos - 1))
                            _Until = Right(_Until, Len(_Until) - _int_pos)
                            _int_pos = InStr(UCase(_Until), " TO ")
                            If _int_pos Then
                                _For1 = Trim(Left(_Until, _int_pos - 1))
                                ' Right also removes the matched separator: in "1 TO 5" the match
                                ' starts at 2, so 6-2-3 = 1 character, "5", remains; the " __STEP
                                ' " cut removes its eight characters the same way.
                                _Until = Right(_Until, Len(_Until) - _int_pos - 3)
                                _int_pos = InStr(UCase(_Until), " __STEP ")
                                If _int_pos Then
                                    _For2 = Trim(Left(_Until, _int_pos - 1))
                                    _Until = Right(_Until, Len(_Until) - _int_pos - 7)
                                    _For3 = Trim(_Until)
                                Else
                                    _For2 = Trim(_Until)
                                    _For3 = "1"
                                End If
                            Else
                                FatalError = -1
                                FatalErrorMessage = "<br><br>LU-C Runtime Error - __FOR <var>=<initial_value> to <final_value> Without  <initial_value> or <final_value> [__FOR __STEP __NEXT]<br><br>"
                                ctSend(FatalErrorMessage)
                                If ShowSourceCode = 0 Then GoTo Prog__Exit
                            End If
                        Else
                            FatalError = -1
                            FatalErrorMessage = "<br><br>LU-C Runtime Error - __FOR <var>=<initial_value> Without <initial_value> [__FOR __STEP __NEXT]<br><br>"
                            ctSend(FatalErrorMessage)
                            If ShowSourceCode = 0 Then GoTo Prog__Exit
                        End If
                        Randomize(Timer)
                        _Repeat = Replace(Replace(Replace(Replace(UCase(Trim(Str(Rnd(Timer)))), ".", ""), "-", ""), "+", ""), "E", "") & Replace(Replace(Replace(Replace(UCase(Trim(Str(Rnd(Timer)))), ".", ""), "-", ""), "+", ""), "E", "")

                        ' The __FOR line becomes stores of the three expressions in For1_<n>,
                        ' For2_<n> and For3_<n>, so they are evaluated once at entry, then the
                        ' loop-variable assignment from For1_<n>, two entry tests, and the
                        ' _FOR_<n> label the body follows. From here on _For1 to _For3 hold these
                        ' variable names, which the __NEXT rewrite reuses.
                        CodeLine = "__LET For1_" & _Repeat & "=" & _For1
                        _gl_Source(_i_goto) = CodeLine
                        CodeLine = "__LET For2_" & _Repeat & "=" & _For2
                        Call Insert_Code_Below(_i_goto, CodeLine, _gl_Counter, _gl_Source, _gl_Label_Line)
                        CodeLine = "__LET For3_" & _Repeat & "=" & _For3
                        Call Insert_Code_Below(_i_goto + 1, CodeLine, _gl_Counter, _gl_Source, _gl_Label_Line)

                        _For1 = "For1_" & _Repeat
                        _For2 = "For2_" & _Repeat
                        _For3 = "For3_" & _Repeat
                        CodeLine = "__LET " & _Fortime & "=" & _For1
                        Call Insert_Code_Below(_i_goto + 2, CodeLine, _gl_Counter, _gl_Source, _gl_Label_Line)
                        CodeLine = "__LET " & _Fortime & "=" & _For1
                        Call Insert_Code_Below(_i_goto + 3, CodeLine, _gl_Counter, _gl_Source, _gl_Label_Line)
                        ' The entry tests skip the body entirely when the step points away from
                        ' the end value: start above end with step ≥ 0, or start below end with
                        ' step ≤ 0. "__FOR I=5 TO 1" without a step has step 1, so 5>1 jumps
                        ' straight to _END_FOR_<n>.
                        CodeLine = "__IF (" & _For1 & ">" & _For2 & ") and (" & _For3 & ">= 0) __THEN_GOTO _END_FOR_" & _Repeat
                        Call Insert_Code_Below(_i_goto + 4, CodeLine, _gl_Counter, _gl_Source, _gl_Label_Line)
                        CodeLine = "__IF (" & _For1 & "<" & _For2 & ") and (" & _For3 & "<= 0) __THEN_GOTO _END_FOR_" & _Repeat
                        Call Insert_Code_Below(_i_goto + 5, CodeLine, _gl_Counter, _gl_Source, _gl_Label_Line)

                        CodeLine = "__LINE_LABEL _FOR_" & _Repeat
                        Call Insert_Code_Below(_i_goto + 6, CodeLine, _gl_Counter, _gl_Source, _gl_Label_Line)
                    Else
                        _Cuantos = -1
                    End If
                End If
                If Left(UCase(CodeLine), Len("__NEXT")) = "__NEXT" Then
                    _Condicion = _Condicion - 1
                    If _Condicion = 0 Then 'SEGUN NUEVO METODO 
                        CodeLine = "__LET _Step_Variable" & _Repeat & "=" & _For3
                        _gl_Source(_i_goto) = CodeLine
                        CodeLine = "__LET " & _Fortime & "=" & _Fortime & "+_Step_Variable" & _Repeat
                        Call Insert_Code_Below(_i_goto, CodeLine, _gl_Counter, _gl_Source, _gl_Label_Line)
                        ' Direction comes from the stored bounds, not the step: counting up exits
                        ' once the variable passes above For2_<n>, counting down once it falls
                        ' below. Changing the variables used in the bound expressions inside the
                        ' body does not affect the count.
                        CodeLine = "__IF (" & _For1 & "<" & _For2 & ") and (" & _Fortime & ">" & _For2 & ") __THEN_GOTO _END_FOR_" & _Repeat
                        Call Insert_Code_Below(_i_goto + 1, CodeLine, _gl_Counter, _gl_Source, _gl_Label_Line)
                        CodeLine = "__IF (" & _For1 & ">" & _For2 & ") and (" & _Fortime & "<" & _For2 & ") __THEN_GOTO _END_FOR_" & _Repeat
                        Call Insert_Code_Below(_i_goto + 2, CodeLine, _gl_Counter, _gl_Source, _gl_Label_Line)
                        CodeLine = "__IF (" & _For1 & "==" & _For2 & ") __THEN_GOTO _END_FOR_" & _Repeat
                        Call Insert_Code_Below(_i_goto + 3, CodeLine, _gl_Counter, _gl_Source, _gl_Label_Line)
                        CodeLine = "__GOTO _FOR_" & _Repeat
                        Call Insert_Code_Below(_i_goto + 4, CodeLine, _gl_Counter, _gl_Source, _gl_Label_Line)
                        CodeLine = "__LINE_LABEL _END_FOR_" & _Repeat
                        Call Insert_Code_Below(_i_goto + 5, CodeLine, _gl_Counter, _gl_Source, _gl_Label_Line)
                        _Repeat = ""
                    Else
                        _Cuantos = -1
                    End If
                End If
            Loop Until _i_goto = _gl_Counter

            If _Condicion > 0 Then
                FatalError = -1
                FatalErrorMessage = "<br><br>LU-C Runtime Error - __FOR Without __NEXT [__FOR __NEXT]<br><br>"
                ctSend(FatalErrorMessage)
                _Cuantos = 0
                If ShowSourceCode = 0 Then GoTo Prog__Exit
            End If
            If _Condicion < 0 Then
                FatalError = -1
                FatalErrorMessage = "<br><br>LU-C Runtime Error - __NEXT Without __FOR [__FOR __NEXT]<br><br>"
                ctSend(FatalErrorMessage)
                _Cuantos = 0
                If ShowSourceCode = 0 Then GoTo Prog__Exit
            End If
        Loop While _Cuantos

        _Cuantos = 0
        _Repeat = ""
        _Until = ""
        _Condicion = 0
        Dim _Case As String = ""
        Dim _Case_Int As Integer
        Dim _CaseElse_Defined As Integer = 0
        Do
            _Repeat = ""

            _Until = ""
            _Condicion = 0
            _Cuantos = 0
            _Case = ""
            _Case_Int = 0
            _CaseElse_Defined = 0
            _i_goto = 0
            Do
                _i_goto = _i_goto + 1
                CodeLine = _gl_Source(_i_goto)
                CodeLine = Trim(CodeLine)
                ' __SELECT pass. The __SELECT line is blanked, keeping its index, and its
                ' expression is copied as text into "__IF (<expr>)==(<case>) __THEN" for each
                ' __CASE, so it is evaluated again for every case tested. Every case after the
                ' first begins by closing the previous block with a jump to _END_SELECT_<n> and an
                ' __END_IF. "__CASE_ELSE" never matches the "__CASE " test, since an underscore,
                ' not a space, follows CASE.
                If Left(UCase(CodeLine), Len("__SELECT ")) = "__SELECT " Then
                    _Condicion = _Condicion + 1
                    If _Repeat = "" Then
                        _Until = Right(CodeLine, Len(CodeLine) - Len("__SELECT "))
                        Randomize(Timer)
                        _Repeat = Replace(Replace(Replace(Replace(UCase(Trim(Str(Rnd(Timer)))), ".", ""), "-", ""), "+", ""), "E", "") & Replace(Replace(Replace(Replace(UCase(Trim(Str(Rnd(Timer)))), ".", ""), "-", ""), "+", ""), "E", "")
                        _gl_Source(_i_goto) = ""
                    Else
                        _Cuantos = -1
                    End If
                End If
                If Left(UCase(CodeLine), Len("__CASE ")) = "__CASE " Then
                    _Case_Int = _Case_Int + 1
                    If _Condicion = 1 Then
                        _Case = Right(CodeLine, Len(CodeLine) - Len("__CASE "))
                        If _Case_Int > 1 Then
                            ' The leading spaces of the generated __GOTO are trimmed before
                            ' execution, so they only show in the listing.
                            CodeLine = "  __GOTO _END_SELECT_" & _Repeat
                            _gl_Source(_i_goto) = CodeLine
                            CodeLine = "__END_IF"
                            Call Insert_Code_Below(_i_goto, CodeLine, _gl_Counter, _gl_Source, _gl_Label_Line)
                            CodeLine = "__IF (" & _Until & ")==(" & _Case & ") __THEN"
                            Call Insert_Code_Below(_i_goto + 1, CodeLine, _gl_Counter, _gl_Source, _gl_Label_Line)
                        Else
                            CodeLine = "__IF (" & _Until & ")==(" & _Case & ") __THEN"
                            _gl_Source(_i_goto) = CodeLine
                        End If
                    End If
                End If
                If Left(UCase(CodeLine), Len("__CASE_ELSE")) = "__CASE_ELSE" Then
                    _Case_Int = _Case_Int + 1
                    If _Condicion = 1 Then
                        _CaseElse_Defined = -1
                        _Case = Right(CodeLine, Len(CodeLine) - Len("__CASE_ELSE"))
                        If _Case_Int > 1 Then
                            CodeLine = "  __GOTO _END_SELECT_" & _Repeat
                            _gl_Source(_i_goto) = CodeLine
                            CodeLine = "__END_IF"
                            Call Insert_Code_Below(_i_goto, CodeLine, _gl_Counter, _gl_Source, _gl_Label_Line)
                        Else
                            ' A __CASE_ELSE with no __CASE before it has no open __IF to close, so
                            ' it is fatal.
                            FatalError = -1
                            FatalErrorMessage = "<br><br>LU-C Runtime Error - __SELECT Must have at least one __CASE [__SELECT <expression> __CASE __CASE_ELSE __END_SELECT]<br><br>"
                            ctSend(FatalErrorMessage)
                            _Cuantos = 0
                            If ShowSourceCode = 0 Then GoTo Prog__Exit
                        End If
                    End If
                End If
                ' Without __CASE_ELSE, "__SELECT X", "__CASE 1", a, "__CASE 2", b, "__END_SELECT"
                ' become a blank line, "__IF (X)==(1) __THEN", a, "__GOTO _END_SELECT_<n>",
                ' "__END_IF", "__IF (X)==(2) __THEN", b, the same jump and __END_IF, and
                ' "__LINE_LABEL _END_SELECT_<n>". With __CASE_ELSE the last case is already closed
                ' there, the else lines run whenever they are reached, and __END_SELECT only
                ' becomes the label.
                If Left(UCase(CodeLine), Len("__END_SELECT")) = "__END_SELECT" Then
                    _Condicion = _Condicion - 1
                    If _Condicion = 0 Then
                        If _CaseElse_Defined = 0 Then
                            CodeLine = "  __GOTO _END_SELECT_" & _Repeat
                            _gl_Source(_i_goto) = CodeLine
                            CodeLine = "__END_IF"
                            Call Insert_Code_Below(_i_goto, CodeLine, _gl_Counter, _gl_Source, _gl_Label_Line)

                            CodeLine = "__LINE_LABEL _END_SELECT_" & _Repeat
                            Call Insert_Code_Below(_i_goto + 1, CodeLine, _gl_Counter, _gl_Source, _gl_Label_Line)
                        Else
                            CodeLine = "__LINE_LABEL _END_SELECT_" & _Repeat
                            _gl_Source(_i_goto) = CodeLine
                        End If
                        _Repeat = ""
                        _Case_Int = 0
                        _CaseElse_Defined = 0
                    Else
                        _Cuantos = -1
                    End If
                End If
            Loop Until _i_goto = _gl_Counter

            If _Condicion > 0 Then
                FatalError = -1
                FatalErrorMessage = "<br><br>LU-C Runtime Error - __SELECT Without __END_SELECT [__SELECT <expression> __CASE __CASE_ELSE __END_SELECT]<br><br>"
                ctSend(FatalErrorMessage)
                _Cuantos = 0
                If ShowSourceCode = 0 Then GoTo Prog__Exit
            End If
            If _Condicion < 0 Then
                FatalError = -1
                FatalErrorMessage = "<br><br>LU-C Runtime Error - __END_SELECT Without __SELECT [__SELECT <expression> __CASE __CASE_ELSE __END_SELECT]<br><br>"
                ctSend(FatalErrorMessage)
                _Cuantos = 0
                If ShowSourceCode = 0 Then GoTo Prog__Exit
            End If
        Loop While _Cuantos

        _Cuantos = 0
        _Repeat = ""
        _Until = ""
        _Condicion = 0
        Dim _If_ELSE_Found As Integer = 0
        Dim _gl_Label_Line_If As Integer = 0
        Dim _gl_Label_Line_Else As Integer = 0
        Do
            _Repeat = ""

            _Until = ""
            _Condicion = 0
            _Cuantos = 0
            _If_ELSE_Found = 0
            _gl_Label_Line_If = 0
            _gl_Label_Line_Else = 0
            _i_goto = 0
            Do
                _i_goto = _i_goto + 1
                CodeLine = _gl_Source(_i_goto)
                CodeLine = Trim(CodeLine)
                ' __IF pass, run last so it also covers the blocks made by the __SELECT pass;
                ' lines already containing " __THEN_GOTO " are plain jumps and are skipped. Each
                ' opener becomes two conditional jumps, one to _END_IF_<n> and one to
                ' _ELSE_IF_<n>; at the matching __END_IF the one that does not apply is blanked,
                ' so exactly one remains.
                If Left(UCase(CodeLine), Len("__IF ")) = "__IF " And InStr(UCase(CodeLine), " __THEN_GOTO ") = 0 Then
                    _Condicion = _Condicion + 1
                    If _Repeat = "" Then
                        _Until = Right(CodeLine, Len(CodeLine) - Len("__IF "))
                        If UCase(Right(_Until, Len(" __THEN"))) = " __THEN" Then
                            _Until = Left(_Until, Len(_Until) - Len(" __THEN"))
                        Else
                            FatalError = -1
                            FatalErrorMessage = "<br><br>LU-C Runtime Error - __IF Without __THEN [__IF <Cond> __THEN __END]<br><br>"
                            ctSend(FatalErrorMessage)
                            If ShowSourceCode = 0 Then GoTo Prog__Exit
                        End If
                        Randomize(Timer)
                        _Repeat = Replace(Replace(Replace(Replace(UCase(Trim(Str(Rnd(Timer)))), ".", ""), "-", ""), "+", ""), "E", "") & Replace(Replace(Replace(Replace(UCase(Trim(Str(Rnd(Timer)))), ".", ""), "-", ""), "+", ""), "E", "")
                        _If_ELSE_Found = 0
                        CodeLine = "__IF (" & _Until & ")==false __THEN_GOTO _END_IF_" & _Repeat
                        _gl_Source(_i_goto) = CodeLine
                        _gl_Label_Line_If = _i_goto
                        CodeLine = "__IF (" & _Until & ")==false __THEN_GOTO _ELSE_IF_" & _Repeat 'code for non else
                        Call Insert_Code_Below(_i_goto, CodeLine, _gl_Counter, _gl_Source, _gl_Label_Line)
                        ' Both jump indexes stay valid until the __END_IF because every insertion
                        ' in this pass is made at the current line, never above an earlier one.
                        _gl_Label_Line_Else = _i_goto + 1
                    Else
                        _Cuantos = -1
                    End If
                End If
                ' Only an __ELSE at depth 1 belongs to the block being rewritten; nested ones are
                ' handled in a later sweep.
                If Left(UCase(CodeLine), Len("__ELSE")) = "__ELSE" Then
                    If _Condicion = 1 Then
                        CodeLine = "__GOTO _END_IF_" & _Repeat
                        _gl_Source(_i_goto) = CodeLine
                        CodeLine = "__LINE_LABEL _ELSE_IF_" & _Repeat
                        Call Insert_Code_Below(_i_goto, CodeLine, _gl_Counter, _gl_Source, _gl_Label_Line)
                        _If_ELSE_Found = -1
                    End If
                End If
                If Left(UCase(CodeLine), Len("__END_IF")) = "__END_IF" Then
                    _Condicion = _Condicion - 1
                    ' Example: "__IF A __THEN", x, "__ELSE", y, "__END_IF" ends as a blank line,
                    ' "__IF (A)==false __THEN_GOTO _ELSE_IF_<n>", x, "__GOTO _END_IF_<n>",
                    ' "__LINE_LABEL _ELSE_IF_<n>", y, "__LINE_LABEL _END_IF_<n>". Without __ELSE
                    ' the jump to _END_IF_<n> is the one kept.
                    If _Condicion = 0 Then
                        CodeLine = "__LINE_LABEL _END_IF_" & _Repeat
                        _gl_Source(_i_goto) = CodeLine
                        _Repeat = ""
                        If _If_ELSE_Found Then
                            _gl_Source(_gl_Label_Line_If) = ""
                        Else
                            _gl_Source(_gl_Label_Line_Else) = ""
                        End If
                    Else
                        _Cuantos = -1
                    End If
                End If
            Loop Until _i_goto = _gl_Counter

            If _Condicion > 0 Then
                FatalError = -1
                FatalErrorMessage = "<br><br>LU-C Runtime Error - __IF Without __END_IF [__IF <condition> __THEN __ELSE __END_IF]<br><br>"
                ctSend(FatalErrorMessage)
                _Cuantos = 0
                If ShowSourceCode = 0 Then GoTo Prog__Exit
            End If
            If _Condicion < 0 Then
                FatalError = -1
                FatalErrorMessage = "<br><br>LU-C Runtime Error - __END_IF Without __IF [__IF <condition> __THEN __ELSE __END_IF]<br><br>"
                ctSend(FatalErrorMessage)
                _Cuantos = 0
                If ShowSourceCode = 0 Then GoTo Prog__Exit
            End If
        Loop While _Cuantos

        If ShowSourceCode Then
            Dim _Display_Break As String = ""

            For _i_goto = 1 To _gl_Counter
                CodeLine = _gl_Source(_i_goto)
                CodeLine = Replace(CodeLine, " or ", " || ", , , vbTextCompare) 'VB TO C#
                CodeLine = Replace(CodeLine, " and ", " && ", , , vbTextCompare) 'VB TO C#
                CodeLine = Replace(CodeLine, ")or(", ") || (", , , vbTextCompare) 'VB TO C#
                CodeLine = Replace(CodeLine, ")and(", ") && (", , , vbTextCompare) 'VB TO C#

                CodeLine = Replace(CodeLine, "<>", "~=") 'VB TO C#

                If Left(CodeLine, 3) = "__ " Then
                    CodeLine = "__LET " & Right(CodeLine, Len(CodeLine) - 3)
                End If
                _Display_Break = _Display_Break & "Line " & Right("00000" & Trim(Str(_i_goto)), 5) & ":  " & CodeLine & vbCr
            Next
            ctSend(Display_Html_Content(_Display_Break, "Page Name:" & Programa, "Source Code After (__IF __THEN __ELSE __END) (__Do __Loop), (__For __Next), (__Repeat __Until) and (__Select __Case __End_Select) and Operators Correction"))
        End If
        ' Each "__LINE_LABEL <name>", prefix matched in any case, is recorded upper-cased with its
        ' index and its line blanked, so label lines do nothing at run time. A label without a
        ' name is fatal here even in ShowSourceCode mode. When a name occurs twice, the jump
        ' search stops at the first.
        For _i_goto = 1 To _gl_Counter
            CodeLine = _gl_Source(_i_goto)
            _Max_Program_Lines = _gl_Label_Line(_i_goto)
            If UCase(Left(LTrim(CodeLine), 13)) = "__LINE_LABEL " Then
                CodeLine = Trim(CodeLine)
                If Len(CodeLine) - Len("__LINE_LABEL ") >= 1 Then
                    CodeLine = UCase(Right(CodeLine, Len(CodeLine) - Len("__LINE_LABEL ")))
                    _Labels_Count = _Labels_Count + 1
                    ReDim Preserve _Labels(1, _Labels_Count)
                    _Labels(0, _Labels_Count) = Trim(UCase(CodeLine))
                    _Labels(1, _Labels_Count) = _i_goto
                    _gl_Source(_i_goto) = ""
                Else
                    FatalError = -1
                    FatalErrorMessage = "LU-C Runtime Error - __LINE_LABEL -without- [name] <br><br>Error at Line[" & Trim(Str(_Max_Program_Lines)) & "] =" & Replace(_gl_Source(_i_goto), Chr(255), """")
                    ctSend(FatalErrorMessage)
                    GoTo Prog__Exit
                End If
            End If
        Next

        If ShowSourceCode Then
            GoTo Prog__Exit
        End If
        ' _gl_Counter becomes the program counter: it starts at 0 and is incremented before each
        ' fetch, so a jump that sets it to a label's index continues with the line after the
        ' label.
        _Int_Program_Counter = _gl_Counter
        If _Int_Program_Counter = 0 Then GoTo Prog__Exit
        _gl_Counter = 0
NextCompiledLine:
        ' Full_Break is module-level and checked before every line, so once __FULL_BREAK sets it
        ' any run of this Sub still in progress stops at its next line; nothing in this Sub clears
        ' it. This exit also bypasses Prog__Exit.
        If Full_Break Then Exit Sub
        _gl_Counter = _gl_Counter + 1
        CodeLine = _gl_Source(_gl_Counter)
        _Temp_Line = _gl_Label_Line(_gl_Counter)
        ' Plain lines, blanked ones included, are output rather than executed, and are sent only
        ' while Enable_Write_Output is 0. Chr(255) is turned into a double quote after
        ' ReplaceStrings_Back_in_Place, and Replace_Arrobas runs only on lines containing Separa
        ' or both "[" and "]".
        If Left(Trim(CodeLine), 2) <> "__" Then    'If this is not luc code just send the code...
            If Enable_Write_Output = 0 Then
storeout:
                CodeLine = ReplaceStrings_Back_in_Place(CodeLine)
                CodeLine = Replace(CodeLine, Chr(255), """")
                If InStr(CodeLine, Separa) <> 0 Or (InStr(CodeLine, "[") <> 0 And InStr(CodeLine, "]") <> 0) Then
                    CodeLine = Replace_Arrobas(CodeLine)
                End If
                ctSend(CodeLine)
            End If
            GoTo NextCompiledLine
        End If
        ' The whole command line is upper-cased, which is why labels were stored in upper case and
        ' why the operator replacements need vbTextCompare to find " or " and " and ". A line
        ' starting "__ " is shorthand for __LET: "__ X=1" runs as "__LET X=1".
        CodeLine = Trim(UCase(CodeLine))   'All Lu-C Code is uppercase  '__Let variable = value
        CodeLine = Replace(CodeLine, " or ", " || ", , , vbTextCompare) 'VB TO C#
        CodeLine = Replace(CodeLine, " and ", " && ", , , vbTextCompare) 'VB TO C#
        CodeLine = Replace(CodeLine, ")or(", ") || (", , , vbTextCompare) 'VB TO C#
        CodeLine = Replace(CodeLine, ")and(", ") && (", , , vbTextCompare) 'VB TO C#

        CodeLine = Replace(CodeLine, "<>", "~=") 'VB TO C#

        If Left(CodeLine, 3) = "__ " Then
            CodeLine = "__LET " & Right(CodeLine, Len(CodeLine) - 3)
        End If

        ' Replace_Strings_and_Arrobas runs on the whole line here, and the evaluated arguments
        ' pass through it once more inside the evaluation chain.
        CodeLine = Replace_Strings_and_Arrobas(CodeLine)

        Dim _Luc_Command As String
        Dim _Part1 As String, _Part2 As String, _Part3 As String
        Dim _Part4 As String, _Part5 As String, _Part6 As String, _Part7 As String, _Part8 As String, _Part9 As String
        Dim _Part10 As String, _Part11 As String, _Part12 As String, _Part13 As String, _Part14 As String, _Part15 As String
        Dim PDF_Creator As String, PDF_Author As String, PDF_Title As String
        Dim _If_Success As Integer
        ' The command name is the text before the first space. If a "(" comes earlier, the call
        ' form becomes the space form: "__WRITE(A)" turns into "__WRITE A" by putting a space in
        ' place of "(" and dropping the last character, whatever it is. A second "__" between the
        ' start and the "(" leaves the line unchanged.
        Dim _pos1 As Integer = InStr(CodeLine & " ", " ")
        Dim _pos2 As Integer = InStr(CodeLine, "(")
        Dim _pos3 As Integer = InStr(2, CodeLine, "__")
        If _pos2 < _pos1 And _pos2 <> 0 Then
            If _pos2 > _pos3 And _pos3 <> 0 Then
                GoTo not_function
            End If
            _pos1 = _pos2
            CodeLine = Left(CodeLine, _pos1 - 1) & " " & Right(CodeLine, Len(CodeLine) - _pos1)
            CodeLine = CodeLine.Trim
            CodeLine = Left(CodeLine, Len(CodeLine) - 1)
        End If
not_function:
        _Luc_Command = Left(CodeLine, _pos1 - 1)
        ' Arguments are evaluated through
        ' StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(...))), the same
        ' chain everywhere. Short commands finish in their case and fall through to GoTo
        ' NextCompiledLine; longer ones jump to labelled blocks that end with that GoTo
        ' themselves. An unknown command name is fatal.
        Select Case _Luc_Command
            ' The evaluated value is stored as "_TimeOutTime" and gTimer is stopped before
            ' Luc_SetTimer receives it; Val turns non-numeric text into 0.
            Case "__TIMEOUT"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__TIMEOUT")))
                CodeLine = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(CodeLine)))
                AsignaValor(Trim(Str(Val(CodeLine))), "_TimeOutTime")
                gTimer.Stop()
                Luc_SetTimer(Val(CodeLine), 0)
            Case "__PROCESS_AT_SERVER"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__PROCESS_AT_SERVER")))
                CodeLine = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(CodeLine)))
                Call Process_at_Server(Trim(CodeLine))
            Case "__LET"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__LET ")))
                GoTo __let_command_break
            Case "__RUN"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__RUN")))
                CodeLine = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(CodeLine)))
                ' An empty program name is skipped without error.
                If Trim(CodeLine) <> "" Then
                    Call Try_to_Run(CodeLine)
                End If
            ' At run time __IF only accepts the jump form; every block-form __IF has already been
            ' rewritten by the passes above.
            Case "__IF"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__IF")))
                GoTo Evaluate_a_line_of_code
            Case "__DISPLAY_FATAL_ERRORS"
                Display_Fatal_Errors = -1
            ' Turning capture on empties temp_HtmlResult, and while Enable_Write_Output is nonzero
            ' plain lines are no longer passed to ctSend.
            Case "__ENABLE_WRITE_OUTPUT"
                Enable_Write_Output = -1
                temp_HtmlResult = ""
            Case "__DISABLE_WRITE_OUTPUT"
                Enable_Write_Output = 0
            ' __WRITE, __WRITE_LF and __WRITE_CRLF send the evaluated text through ctSend_Raw
            ' followed by nothing, an LF or a CRLF respectively.
            Case "__WRITE"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__WRITE")))
                CodeLine = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(CodeLine)))
                Call ctSend_Raw(CodeLine)
            Case "__WRITE_LF"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__WRITE_LF")))
                CodeLine = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(CodeLine)))
                Call ctSend_Raw(CodeLine & vbLf)
            Case "__WRITE_CRLF"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__WRITE_CRLF")))
                CodeLine = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(CodeLine)))
                Call ctSend_Raw(CodeLine & vbCrLf)
            ' The __BREAK appended at load time ends every program through this case.
            Case "__BREAK"
                GoTo Prog__Exit
            ' Unlike __BREAK, which ends only this run, the shared flag also stops other runs at
            ' their next Full_Break check.
            Case "__FULL_BREAK"
                Full_Break = -1
                GoTo Prog__Exit
            Case "__GOTO"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__GOTO")))
                GoTo _God__
            Case "__CLEARRESULT"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__CLEARRESULT")))
                temp_HtmlResult = ""
            Case "__REPLACERESULT"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__REPLACERESULT")))
                _pos1 = InStr(CodeLine, ",")
                If Not _pos1 = 0 Then
                    _Part1 = Left(CodeLine, _pos1 - 1)
                    CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
                    _Part2 = CodeLine
                    _Part1 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part1)))
                    _Part2 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part2)))
                    _Part1 = Replace(_Part1, "``", """")
                    _Part2 = Replace(_Part2, "``", """")
                    temp_HtmlResult = Replace(temp_HtmlResult, _Part1, _Part2, , , vbTextCompare)
                End If
            Case "__METAREFRESH"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__METAREFRESH")))
                GoTo __Meta_Refresh
            Case "__SENDEMAIL"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__SENDEMAIL")))
                GoTo __Send_Email
            Case "__PDF_CREATE"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__PDF_CREATE")))
                GoTo __PDF_Create
            ' After this oPDF is Nothing, so any later command that calls a method on it raises an
            ' error handled by Err_Program unless oPDF has been set again.
            Case "__PDF_CLOSE"
                oPDF.end_page_ext("")
                oPDF.end_document("")
                oPDF = Nothing
            Case "__PDF_TEXT"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__PDF_TEXT")))
                CodeLine = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(CodeLine)))
                oPDF.show(CodeLine)
                oPDF.continue_text("")
            ' These settings commands only store values for a later __PDF_TEXT_FLOW; changing them
            ' has no effect on text already fitted.
            Case "__PDF_TEXT_FLOW_FIT_OPTIONS"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__PDF_TEXT_FLOW_FIT_OPTIONS")))
                CodeLine = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(CodeLine)))
                PDF_fit_optlist = CodeLine
            Case "__PDF_TEXT_FLOW_OPTIONS"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__PDF_TEXT_FLOW_OPTIONS")))
                CodeLine = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(CodeLine)))
                PDF_text_flow_options = CodeLine
            Case "__PDF_RIGHT_MARGIN"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__PDF_RIGHT_MARGIN")))
                CodeLine = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(CodeLine)))
                PDF_right_margin = Val(CodeLine)
            ' The text flow is fitted at the last position from __PDF_POS, __PDF_PAGEBREAK or
            ' __PDF_CREATE, with options from __PDF_TEXT_FLOW_OPTIONS and
            ' __PDF_TEXT_FLOW_FIT_OPTIONS. For a 595 by 842 page at 50,50 with right margin 50,
            ' the third and fourth numbers are 595-50-50 = 495 and 50+(842-50-50) = 792; the
            ' fourth always reduces to page height minus 50.
            Case "__PDF_TEXT_FLOW"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__PDF_TEXT_FLOW")))
                CodeLine = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(CodeLine)))
                Dim tf As Integer = oPDF.create_textflow(CodeLine, PDF_text_flow_options)
                oPDF.fit_textflow(tf, PDF_lastX, PDF_lastY, PDFWidth - PDF_lastX - PDF_right_margin, PDF_lastY + (PDFHeight - PDF_lastY - 50), PDF_fit_optlist)
            Case "__PDF_SETLINEWIDTH"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__PDF_SETLINEWIDTH")))
                CodeLine = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(CodeLine)))
                oPDF.setlinewidth(Val(CodeLine))
            Case "__PDF_ROTATE"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__PDF_ROTATE")))
                CodeLine = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(CodeLine)))
                oPDF.rotate(Val(CodeLine))
            Case "__PDF_FILL"
                oPDF.fill()
            ' Font and size are remembered so __PDF_PAGEBREAK can set them again on the new page.
            Case "__PDF_FONTDEFAULT"
                oPDF.setfont(oPDF.load_font("Calibri", "unicode", ""), 11)
                PDF_last_font = "Calibri"
                PDF_last_fontsize = 11
            ' "__PDF_FONT <name>,<size>"; an empty name falls back to Calibri. Like the other PDF
            ' commands it cuts arguments with Left(..., PDF_i - 1), so a missing comma gives Left
            ' a negative length and the error goes to Err_Program.
            Case "__PDF_FONT"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__PDF_FONT")))
                PDF_i = InStr(CodeLine, ",")
                PDF_Prm1 = Left(CodeLine, PDF_i - 1)
                PDF_Prm1 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Prm1)))
                If PDF_Prm1 = "" Then
                    PDF_Prm1 = "Calibri"
                End If
                CodeLine = Right(CodeLine, Len(CodeLine) - PDF_i)
                PDF_Prm2 = CodeLine
                PDF_Prm2 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Prm2)))
                oPDF.setfont(oPDF.load_font(PDF_Prm1, "unicode", ""), Val(PDF_Prm2))
                PDF_last_font = PDF_Prm1
                PDF_last_fontsize = Val(PDF_Prm2)
            Case "__PDF_STROKE"
                oPDF.stroke()
            Case "__PDF_SHOW"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__PDF_SHOW")))
                PDF_i = InStr(CodeLine, ",")
                PDF_Prm1 = Left(CodeLine, PDF_i - 1)
                PDF_Prm1 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Prm1)))
                CodeLine = Right(CodeLine, Len(CodeLine) - PDF_i)
                PDF_i = InStr(CodeLine, ",")
                PDF_Prm2 = Left(CodeLine, PDF_i - 1)
                PDF_Prm2 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Prm2)))
                CodeLine = Right(CodeLine, Len(CodeLine) - PDF_i)
                PDF_Prm3 = CodeLine
                PDF_Prm3 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Prm3)))
                ctSend("<embed src=" & Chr(34) & PDF_Prm1 & Chr(34) & " type=" & Chr(34) & "application/pdf" & Chr(34) & " width=" & Chr(34) & PDF_Prm2 & "%" & Chr(34) & " height=" & Chr(34) & PDF_Prm3 & "px" & Chr(34) & " />")
            ' The coordinates are also kept in PDF_lastX and PDF_lastY, the origin used by
            ' __PDF_TEXT_FLOW.
            Case "__PDF_POS"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__PDF_POS")))
                PDF_i = InStr(CodeLine, ",")
                PDF_Prm1 = Left(CodeLine, PDF_i - 1)
                PDF_Prm1 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Prm1)))
                CodeLine = Right(CodeLine, Len(CodeLine) - PDF_i)
                PDF_Prm2 = CodeLine
                PDF_Prm2 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Prm2)))
                oPDF.set_text_pos(Val(PDF_Prm1), Val(PDF_Prm2))
                PDF_lastX = Val(PDF_Prm1)
                PDF_lastY = Val(PDF_Prm2)
            ' Opens a new page with the size and options from __PDF_CREATE, sets the remembered
            ' font again, and positions text at an optional "<x>,<y>" or at 50,50 when no comma
            ' follows.
            Case "__PDF_PAGEBREAK"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__PDF_PAGEBREAK")))
                oPDF.end_page_ext("")
                oPDF.begin_page_ext(PDFWidth, PDFHeight, PDFOptions)
                oPDF.setfont(oPDF.load_font(PDF_last_font, "unicode", ""), PDF_last_fontsize)
                PDF_i = InStr(CodeLine, ",")
                If PDF_i <> 0 Then
                    PDF_Prm1 = Left(CodeLine, PDF_i - 1)
                    PDF_Prm1 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Prm1)))
                    CodeLine = Right(CodeLine, Len(CodeLine) - PDF_i)
                    PDF_Prm2 = CodeLine
                    PDF_Prm2 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Prm2)))
                    oPDF.set_text_pos(Val(PDF_Prm1), Val(PDF_Prm2))
                    PDF_lastX = Val(PDF_Prm1)
                    PDF_lastY = Val(PDF_Prm2)
                Else
                    oPDF.set_text_pos(50, 50)
                    PDF_lastX = 50
                    PDF_lastY = 50
                End If
            ' __PDF_MOVETO and __PDF_LINETO take "<x>,<y>" through Val and, unlike __PDF_POS,
            ' leave PDF_lastX and PDF_lastY unchanged.
            Case "__PDF_MOVETO"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__PDF_MOVETO")))
                PDF_i = InStr(CodeLine, ",")
                PDF_Prm1 = Left(CodeLine, PDF_i - 1)
                PDF_Prm1 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Prm1)))
                CodeLine = Right(CodeLine, Len(CodeLine) - PDF_i)
                PDF_Prm2 = CodeLine
                PDF_Prm2 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Prm2)))
                oPDF.moveto(Val(PDF_Prm1), Val(PDF_Prm2))
            Case "__PDF_LINETO"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__PDF_LINETO")))
                PDF_i = InStr(CodeLine, ",")
                PDF_Prm1 = Left(CodeLine, PDF_i - 1)
                PDF_Prm1 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Prm1)))
                CodeLine = Right(CodeLine, Len(CodeLine) - PDF_i)
                PDF_Prm2 = CodeLine
                PDF_Prm2 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Prm2)))
                oPDF.lineto(Val(PDF_Prm1), Val(PDF_Prm2))
            Case "__PDF_SCALE"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__PDF_SCALE")))
                PDF_i = InStr(CodeLine, ",")
                PDF_Prm1 = Left(CodeLine, PDF_i - 1)
                PDF_Prm1 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Prm1)))
                CodeLine = Right(CodeLine, Len(CodeLine) - PDF_i)
                PDF_Prm2 = CodeLine
                PDF_Prm2 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Prm2)))
                oPDF.scale(Val(PDF_Prm1), Val(PDF_Prm2))
            Case "__PDF_CIRCLE"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__PDF_CIRCLE")))
                PDF_i = InStr(CodeLine, ",")
                PDF_Prm1 = Left(CodeLine, PDF_i - 1)
                PDF_Prm1 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Prm1)))
                CodeLine = Right(CodeLine, Len(CodeLine) - PDF_i)
                PDF_i = InStr(CodeLine, ",")
                PDF_Prm2 = Left(CodeLine, PDF_i - 1)
                PDF_Prm2 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Prm2)))
                CodeLine = Right(CodeLine, Len(CodeLine) - PDF_i)
                PDF_Prm3 = CodeLine
                PDF_Prm3 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Prm3)))
                oPDF.pcircle(Val(PDF_Prm1), Val(PDF_Prm2), Val(PDF_Prm3))
            Case "__PDF_IMAGE"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__PDF_IMAGE")))
                PDF_i = InStr(CodeLine, ",")
                PDF_Prm1 = Left(CodeLine, PDF_i - 1)
                PDF_Prm1 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Prm1)))
                CodeLine = Right(CodeLine, Len(CodeLine) - PDF_i)
                PDF_i = InStr(CodeLine, ",")
                PDF_Prm2 = Left(CodeLine, PDF_i - 1)
                PDF_Prm2 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Prm2)))
                CodeLine = Right(CodeLine, Len(CodeLine) - PDF_i)
                PDF_i = InStr(CodeLine, ",")
                PDF_Prm3 = Left(CodeLine, PDF_i - 1)
                PDF_Prm3 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Prm3)))
                CodeLine = Right(CodeLine, Len(CodeLine) - PDF_i)
                PDF_Prm4 = CodeLine
                PDF_Prm4 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Prm4)))
                Dim image As Long = oPDF.load_image("auto", PDF_Prm1, "")
                ' A return of -1 from load_image ends the program with a message naming the source
                ' line; otherwise the image is placed at x,y with the fourth argument as fit
                ' options and then closed.
                If image = -1 Then
                    FatalError = -1
                    FatalErrorMessage = "LU-C Runtime Error - __PDF_IMAGE <br><br>Error at Line[" & Trim(Str(_Temp_Line)) & "] =" & Replace(_gl_Source(_gl_Counter), Chr(255), """")
                    ctSend(FatalErrorMessage)
                    GoTo Prog__Exit
                End If
                oPDF.fit_image(image, Val(PDF_Prm2), Val(PDF_Prm3), PDF_Prm4)
                oPDF.close_image(image)
            ' Four comma-separated values, all passed through Val to setcolor for both fill and
            ' stroke in the "rgb" space.
            Case "__PDF_COLOR"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__PDF_COLOR")))
                PDF_i = InStr(CodeLine, ",")
                PDF_Prm1 = Left(CodeLine, PDF_i - 1)
                PDF_Prm1 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Prm1)))
                CodeLine = Right(CodeLine, Len(CodeLine) - PDF_i)
                PDF_i = InStr(CodeLine, ",")
                PDF_Prm2 = Left(CodeLine, PDF_i - 1)
                PDF_Prm2 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Prm2)))
                CodeLine = Right(CodeLine, Len(CodeLine) - PDF_i)
                PDF_i = InStr(CodeLine, ",")
                PDF_Prm3 = Left(CodeLine, PDF_i - 1)
                PDF_Prm3 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Prm3)))
                CodeLine = Right(CodeLine, Len(CodeLine) - PDF_i)
                PDF_Prm4 = CodeLine
                PDF_Prm4 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Prm4)))
                oPDF.setcolor("fillstroke", "rgb", Val(PDF_Prm1), Val(PDF_Prm2), Val(PDF_Prm3), Val(PDF_Prm4))
            Case "__LOADTEXT"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__LOADTEXT")))
                GoTo __LOADTEXT
            Case "__JSON_TO_ARRAY"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__JSON_TO_ARRAY")))
                GoTo __JSON_To_Array
            Case "__SAVETEXT"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__SAVETEXT")))
                GoTo __SAVETEXT
            Case "__SAVEBINARY"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__SAVEBINARY")))
                GoTo __SAVEBINARY
            Case "__KILL"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__KILL")))
                GoTo __KILL
            Case "__MAKEDIR"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__MAKEDIR")))
                GoTo __MAKEDIR
            Case "__REMOVEDIR"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__REMOVEDIR")))
                GoTo __REMOVEDIR
            Case "__FILECOPY"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__FILECOPY")))
                GoTo __FILECOPY
            Case "__MAXSIZEIMAGE"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__MAXSIZEIMAGE")))
                GoTo __MAXSIZEIMAGE
            Case "__FIXEDSIZEIMAGE"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__FIXEDSIZEIMAGE")))
                GoTo __FIXEDSIZEIMAGE
            Case "__FORMATIMAGE"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__FORMATIMAGE")))
                GoTo __FORMATIMAGE
            Case "__SCREEN_INIT"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__SCREEN_INIT")))
                GoTo __Screen_Init
            Case "__SCREEN_MARQUEE"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__SCREEN_MARQUEE")))
                CodeLine = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(CodeLine)))
                AsignaValor(Trim(CodeLine), "__SCREEN_MARQUEE")
            Case "__REPORT_INIT"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__REPORT_INIT")))
                GoTo __REPORT_INIT
            Case "__SHOWSCREEN"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__SHOWSCREEN")))
                GoTo __SHOWSCREEN
            Case "__SHOWREPORT"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__SHOWREPORT")))
                GoTo __SHOWREPORT
            ' "__SCREEN_ROW <row>" and "__REPORT_ROW <row>" append to the variable named by the
            ' command itself: its current value, a "·", then the evaluated row with each "||"
            ' turned into "·". Starting empty, rows "a||b" and "c" give "·a·b·c". Without an
            ' argument the command does nothing.
            Case "__SCREEN_ROW"
                CodeLine = Trim(CodeLine)
                _pos1 = InStr(CodeLine, " ")
                If _pos1 Then
                    _Part1 = Left(CodeLine, _pos1 - 1)
                    CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__SCREEN_ROW")))
                    CodeLine = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(CodeLine)))
                    AsignaValor(ValorVariable(_Part1) & "·" & Replace(CodeLine, "||", "·"), _Part1)
                End If
            Case "__REPORT_ROW"
                CodeLine = Trim(CodeLine)
                _pos1 = InStr(CodeLine, " ")
                If _pos1 Then
                    _Part1 = Left(CodeLine, _pos1 - 1)
                    CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__REPORT_ROW")))
                    CodeLine = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(CodeLine)))
                    AsignaValor(ValorVariable(_Part1) & "·" & Replace(CodeLine, "||", "·"), _Part1)
                End If
            ' Each of these stores its evaluated argument in the variable named by the command, so
            ' __SCREEN_TITLE sets the variable __SCREEN_TITLE. Setting __SCREEN_TABLENAME_KEY is
            ' followed at once by Calculate_Validated_Id, so cmp_validated_id is recomputed after
            ' every change of the table key. Without an argument nothing is stored.
            Case "__REPORT_TITLE", "__REPORT_COMMANDS", "__REPORT_QUERY", "__REPORT_DISPLAYLISTWIDTH", "__REPORT_DISPLAYLISTMAXRESULTS", "__SCREEN_TITLE", "__SCREEN_COMMANDS", "__SCREEN_TABLENAME_KEY", "__SCREEN_SEARCH", "__SCREEN_NEWDEFAULTS", "__SCREEN_DISPLAYLISTWIDTH", "__SCREEN_DISPLAYLISTMAXRESULTS", "__SCREEN_OLDCMPS", "__SCREEN_TEXTAREACOLS", "__SCREEN_TEXTAREAROWS"
                CodeLine = Trim(CodeLine)
                _pos1 = InStr(CodeLine, " ")
                If _pos1 Then
                    _Part1 = Left(CodeLine, _pos1 - 1)
                    CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len(_Luc_Command)))
                    CodeLine = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(CodeLine)))
                    AsignaValor(CodeLine, _Part1)
                    If _Luc_Command = "__SCREEN_TABLENAME_KEY" Then
                        Call Calculate_Validated_Id()
                    End If
                End If
            ' __PRINTSTART, __SHOWPRINTBUTTON and __PRINTEND work as a set: the script emitted
            ' here binds clicks on the element with id printButton to printing the div with class
            ' printableArea through the jQuery PrintArea plugin in iframe mode; this command also
            ' opens that div and __PRINTEND closes it.
            Case "__PRINTSTART"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__PRINTSTART")))
                ctSend("<script src=" & Chr(34) & "/libs/jquery.PrintArea.js" & Chr(34) & "></script>" & vbNewLine)
                ctSend("<script>" & vbNewLine)
                ctSend("    $(document).ready(function(){" & vbNewLine)
                ctSend("      $(" & Chr(34) & "#printButton" & Chr(34) & ").click(function(){" & vbNewLine)
                ctSend("          var mode = 'iframe'; //popup" & vbNewLine)
                ctSend("          var close = mode == " & Chr(34) & "popup" & Chr(34) & ";" & vbNewLine)
                ctSend("          var options = { mode : mode, popClose : close};" & vbNewLine)
                ctSend("          $(" & Chr(34) & "div.printableArea" & Chr(34) & ").printArea( options );" & vbNewLine)
                ctSend("      });" & vbNewLine)
                ctSend("    });" & vbNewLine)
                ctSend("</script>" & vbNewLine)
                ctSend("<div class=" & Chr(34) & "printableArea" & Chr(34) & ">")
            Case "__PRINTEND"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__PRINTEND")))
                ctSend("</div>")
            Case "__SHOWPRINTBUTTON"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__SHOWPRINTBUTTON")))
                ctSend("<button id=" & Chr(34) & "printButton" & Chr(34) & ">Print Report</button>")
            ' Slot 0 of DB_Connection_Server is saved in Backup_Connection_0 and replaced by the
            ' external string, which __DB_CONNECTION_STRING_CLEAR undoes. The backup is taken on
            ' every call, so after two calls in a row the clear restores the first external
            ' string. The SQL commands below test the same variable to choose their connection,
            ' and Calculate_Validated_Id reads slot 0 when the table key has no prefix.
            Case "__DB_CONNECTION_STRING"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__DB_CONNECTION_STRING")))
                CodeLine = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(CodeLine)))
                AsignaValor(Trim(CodeLine), "__DB_Connection_String_External")
                Backup_Connection_0 = DB_Connection_Server(0)
                DB_Connection_Server(0) = ValorVariable("__DB_Connection_String_External")
            Case "__DB_CONNECTION_STRING_CLEAR"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__DB_CONNECTION_STRING_CLEAR")))
                CodeLine = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(CodeLine)))
                AsignaValor("", "__DB_Connection_String_External")
                DB_Connection_Server(0) = Backup_Connection_0
            Case "__EXECUTESQL"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__EXECUTESQL")))
                GoTo __executesql
            Case "__RETRIEVESQL"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__RETRIEVESQL")))
                GoTo __retrievesql
            Case "__DB_LIST"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__DB_LIST")))
                GoTo __db_list
            Case "__RETRIEVESQL_SIMPLE"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__RETRIEVESQL_SIMPLE")))
                GoTo __retrievesql_simple
            Case "__EXPORTSQL"
                CodeLine = Trim(Right(CodeLine, Len(CodeLine) - Len("__EXPORTSQL")))
                GoTo __exportsql

            Case Else
                FatalError = -1
                ' The message shows the command name and the stored line with Chr(255) turned back
                ' into double quotes, the same pattern as the other fatal messages here.
                FatalErrorMessage = "LU-C Runtime Error - Unknown Command [" & _Luc_Command & "]<br><br>Error at Line[" & Trim(Str(_Temp_Line)) & "] =" & Replace(_gl_Source(_gl_Counter), Chr(255), """")
                ctSend(FatalErrorMessage)
                GoTo Prog__Exit

        End Select
        GoTo NextCompiledLine

__let_command_break:
        ' "__LET X=<expr>" is split at the first "=", so the target cannot contain one while the
        ' expression can: "X=A=B" assigns the value of "A=B" to X. With no "=" at all, Left gets a
        ' negative length and the error goes to Err_Program.
        _pos1 = InStr(CodeLine, "=")
        _Part1 = Trim(Left(CodeLine, _pos1 - 1))
        _Part2 = Trim(Right(CodeLine, Len(CodeLine) - _pos1))
        _Part2 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part2)))
        AsignaValor(_Part2, _Part1)
        GoTo NextCompiledLine

' Runs "<cond> __THEN_GOTO <label> [__ELSE_GOTO <label>]". Only an evaluated result of "TRUE",
' "T", "FALSE" or "F" changes _Status_True_False; any other result keeps the value left by the
' previous __IF of this run, starting from 0. True jumps to the first label; false jumps to the
' __ELSE_GOTO label if present and otherwise continues with the next line. The passes above
' generate only the form without an else part.
Evaluate_a_line_of_code:
        _pos1 = InStr(CodeLine, " __THEN_GOTO ")
        If _pos1 = 0 Then
            _pos1 = InStr(CodeLine, " __THEN_GOTO")
            If _pos1 Then
                FatalError = -1
                FatalErrorMessage = "LU-C Runtime Error - __THEN_GOTO -without- a valid [line_label]<br><br>Error at Line[" & Trim(Str(_Temp_Line)) & "] =" & Replace(_gl_Source(_gl_Counter), Chr(255), """")
                ctSend(FatalErrorMessage)
                GoTo Prog__Exit
            End If
            FatalError = -1
            FatalErrorMessage = "LU-C Runtime Error - __IF -without- __THEN_GOTO [line_label] __ELSE_GOTO [line_label] <br><br>Error at Line[" & Trim(Str(_Temp_Line)) & "] =" & Replace(_gl_Source(_gl_Counter), Chr(255), """")
            ctSend(FatalErrorMessage)
            GoTo Prog__Exit
        End If
        ' The condition is the text before " __THEN_GOTO "; dropping "__THEN_GOTO" leaves the
        ' labels: "(A)==FALSE __THEN_GOTO L1 __ELSE_GOTO L2" gives condition "(A)==FALSE" and
        ' remainder "L1 __ELSE_GOTO L2", whose first word is the true target.
        _Part1 = Left(CodeLine, _pos1 - 1)
        CodeLine = Trim(Right(CodeLine, Len(CodeLine) - _pos1))
        _pos1 = InStr(CodeLine, " ")
        CodeLine = Trim(Right(CodeLine, Len(CodeLine) - _pos1))
        _Part1 = UCase(StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part1))))
        Select Case UCase(_Part1)
            Case "FALSE", "F"
                _Status_True_False = 0
            Case "TRUE", "T"
                _Status_True_False = -1
        End Select
        ' Both are cleared because they are shared with other commands, and an empty _Part2 is
        ' what signals a missing true target below.
        _Part2 = ""
        _Part3 = ""
        _pos1 = InStr(CodeLine & " ", " ")
        _Part2 = Trim(Left(CodeLine, _pos1 - 1))
        If _Part2 = "__ELSE_GOTO" Then
            FatalError = -1
            FatalErrorMessage = "LU-C Runtime Error - __THEN_GOTO -without- a valid [line_label]<br><br>Error at Line[" & Trim(Str(_Temp_Line)) & "] =" & Replace(_gl_Source(_gl_Counter), Chr(255), """")
            ctSend(FatalErrorMessage)
            GoTo Prog__Exit
        End If
        If Len(CodeLine) - _pos1 >= 0 Then
            CodeLine = Trim(Right(CodeLine, Len(CodeLine) - _pos1))
            ' Padding with spaces lets " __ELSE_GOTO " match even at either end; the false target
            ' is what follows its first space, so "__ELSE_GOTO L2" gives "L2" and a bare
            ' "__ELSE_GOTO" is fatal.
            _pos1 = InStr(" " & CodeLine & " ", " __ELSE_GOTO ")
            If _pos1 <> 0 Then
                _pos1 = InStr(CodeLine, " ")
                If Not _pos1 = 0 Then
                    CodeLine = Trim(Right(CodeLine, Len(CodeLine) - _pos1))
                    _Part3 = CodeLine
                Else
                    FatalError = -1
                    FatalErrorMessage = "LU-C Runtime Error - __ELSE_GOTO -without- a valid [line_label]<br><br>Error at Line[" & Trim(Str(_Temp_Line)) & "] =" & Replace(_gl_Source(_gl_Counter), Chr(255), """")
                    ctSend(FatalErrorMessage)
                    GoTo Prog__Exit
                End If
            End If
        Else
            _pos1 = InStr(" " & CodeLine & " ", " __ELSE_GOTO ")
            If _pos1 <> 0 Then
                FatalError = -1
                FatalErrorMessage = "LU-C Runtime Error - __ELSE_GOTO -without- a valid [line_label]<br><br>Error at Line[" & Trim(Str(_Temp_Line)) & "] =" & Replace(_gl_Source(_gl_Counter), Chr(255), """")
                ctSend(FatalErrorMessage)
                GoTo Prog__Exit
            End If
        End If
        If _Part2 = "" Then
            FatalError = -1
            FatalErrorMessage = "LU-C Runtime Error - __THEN_GOTO -without- a valid [line_label]<br><br>Error at Line[" & Trim(Str(_Temp_Line)) & "] =" & Replace(_gl_Source(_gl_Counter), Chr(255), """")
            ctSend(FatalErrorMessage)
            GoTo Prog__Exit
        End If
        If _Status_True_False = -1 Then
            CodeLine = _Part2
        Else
            If Not _Part3 = "" Then
                CodeLine = _Part3
            Else
                GoTo NextCompiledLine
            End If
        End If
' Shared by __GOTO and __IF: the target, already upper-case, is compared with each stored label in
' order. On a match the counter is set to the label's index and the next fetch takes the line
' after it; no match is fatal.
_God__:
        If _Labels_Count Then
            For _i_goto = 1 To _Labels_Count
                If _Labels(0, _i_goto) = CodeLine Then
                    _gl_Counter = _Labels(1, _i_goto)
                    GoTo NextCompiledLine
                End If
            Next
        End If
        FatalError = -1
        FatalErrorMessage = "LU-C Runtime Error - __Goto -without- valid target created with _Line_Label [label]<br><br>Error at Line[" & Trim(Str(_Temp_Line)) & "] =" & Replace(_gl_Source(_gl_Counter), Chr(255), """")
        ctSend(FatalErrorMessage)
        GoTo Prog__Exit

__Meta_Refresh:
        CodeLine = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(CodeLine)))
        ' A meta refresh with zero delay sends the browser to the evaluated URL; an empty title is
        ' emitted with it.
        ctSend("<META HTTP-EQUIV=Refresh CONTENT=" & Chr(34) & "0; URL=" & CodeLine & Chr(34) & "><title>&nbsp;</title>")
        GoTo NextCompiledLine

' "__SENDEMAIL" takes fifteen comma-separated arguments handed to SendMail in script order. Each
' of the first fourteen must be followed by a comma, otherwise the program stops with FatalError
' set and a short message that, unlike most errors here, is not sent through ctSend. The fifteenth
' takes all remaining text, commas included.
__Send_Email:
        _Part1 = ""
        _Part2 = ""
        _Part3 = ""
        _Part4 = ""
        _Part5 = ""
        _Part6 = 0
        _Part7 = ""
        _Part8 = ""
        _Part9 = ""
        _Part10 = ""
        _Part11 = ""
        _Part12 = ""
        _Part13 = ""
        _Part14 = ""
        _Part15 = ""
        _pos1 = InStr(CodeLine, ",")
        If _pos1 Then
            _Part1 = Left(CodeLine, _pos1 - 1)
            CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
            _Part1 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part1)))
        Else
            GoTo __Send_Email_error_in_parameters
        End If
        _pos1 = InStr(CodeLine, ",")
        If _pos1 Then
            _Part2 = Left(CodeLine, _pos1 - 1)
            CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
            _Part2 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part2)))
        Else
            GoTo __Send_Email_error_in_parameters
        End If
        _pos1 = InStr(CodeLine, ",")
        If _pos1 Then
            _Part3 = Left(CodeLine, _pos1 - 1)
            CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
            _Part3 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part3)))
        Else
            GoTo __Send_Email_error_in_parameters
        End If
        _pos1 = InStr(CodeLine, ",")
        If _pos1 Then
            _Part4 = Left(CodeLine, _pos1 - 1)
            CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
            _Part4 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part4)))
        Else
            GoTo __Send_Email_error_in_parameters
        End If
        _pos1 = InStr(CodeLine, ",")
        If _pos1 Then
            _Part5 = Left(CodeLine, _pos1 - 1)
            CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
            _Part5 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part5)))
        Else
            GoTo __Send_Email_error_in_parameters
        End If
        _pos1 = InStr(CodeLine, ",")
        If _pos1 Then
            _Part6 = Left(CodeLine, _pos1 - 1)
            CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
            _Part6 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part6)))
        Else
            GoTo __Send_Email_error_in_parameters
        End If
        _pos1 = InStr(CodeLine, ",")
        If _pos1 Then
            _Part7 = Left(CodeLine, _pos1 - 1)
            CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
            ' Arguments seven to nine have the "··[ENTER]··" marker removed after evaluation;
            ' Replace_Html_Entities turns "~[E]~" into that same marker.
            _Part7 = Replace(StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part7))), "··[ENTER]··", "")
        Else
            GoTo __Send_Email_error_in_parameters
        End If
        _pos1 = InStr(CodeLine, ",")
        If _pos1 Then
            _Part8 = Left(CodeLine, _pos1 - 1)
            CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
            _Part8 = Replace(StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part8))), "··[ENTER]··", "")
        Else
            GoTo __Send_Email_error_in_parameters
        End If
        _pos1 = InStr(CodeLine, ",")
        If _pos1 Then
            _Part9 = Left(CodeLine, _pos1 - 1)
            CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
            _Part9 = Replace(StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part9))), "··[ENTER]··", "")
        Else
            GoTo __Send_Email_error_in_parameters
        End If
        _pos1 = InStr(CodeLine, ",")
        If _pos1 Then
            _Part10 = Left(CodeLine, _pos1 - 1)
            CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
            _Part10 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part10)))
        Else
            GoTo __Send_Email_error_in_parameters
        End If
        _pos1 = InStr(CodeLine, ",")
        If _pos1 Then
            _Part11 = Left(CodeLine, _pos1 - 1)
            CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
            _Part11 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part11)))
        Else
            GoTo __Send_Email_error_in_parameters
        End If
        _pos1 = InStr(CodeLine, ",")
        If _pos1 Then
            _Part12 = Left(CodeLine, _pos1 - 1)
            CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
            _Part12 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part12)))
        Else
            GoTo __Send_Email_error_in_parameters
        End If
        _pos1 = InStr(CodeLine, ",")
        If _pos1 Then
            _Part13 = Left(CodeLine, _pos1 - 1)
            CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
            ' The thirteenth argument goes through Val, so text that is not numeric becomes 0.
            _Part13 = Val(StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part13))))
        Else
            GoTo __Send_Email_error_in_parameters
        End If
        _pos1 = InStr(CodeLine, ",")
        If _pos1 Then
            _Part14 = Left(CodeLine, _pos1 - 1)
            CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
            _Part14 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part14)))
        Else
            GoTo __Send_Email_error_in_parameters
        End If
        _Part15 = CodeLine
        CodeLine = ""
        _Part15 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part15)))
        Call SendMail(_Part1, _Part2, _Part3, _Part4, _Part5, _Part6, _Part7, _Part8, _Part9, _Part10, _Part11, _Part12, _Part13, _Part14, _Part15)
        GoTo NextCompiledLine
__Send_Email_error_in_parameters:
        FatalError = -1
        FatalErrorMessage = "LU-C Runtime Error - Send Email"
        GoTo Prog__Exit

' __PDF_CREATE takes file, creator, author and title, each followed by a comma since each is cut
' with Left(..., PDF_i - 1), then optionally width, height and options. A -1 from begin_document
' is fatal.
__PDF_Create:
        PDF_i = InStr(CodeLine, ",")
        PDF_File_name = Left(CodeLine, PDF_i - 1)
        PDF_File_name = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_File_name)))
        CodeLine = Right(CodeLine, Len(CodeLine) - PDF_i)
        PDF_i = InStr(CodeLine, ",")
        PDF_Creator = Left(CodeLine, PDF_i - 1)
        PDF_Creator = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Creator)))
        CodeLine = Right(CodeLine, Len(CodeLine) - PDF_i)
        PDF_i = InStr(CodeLine, ",")
        PDF_Author = Left(CodeLine, PDF_i - 1)
        PDF_Author = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Author)))
        CodeLine = Right(CodeLine, Len(CodeLine) - PDF_i)
        PDF_i = InStr(CodeLine, ",")
        PDF_Title = Left(CodeLine, PDF_i - 1)
        PDF_Title = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDF_Title)))
        CodeLine = Right(CodeLine, Len(CodeLine) - PDF_i)
        PDF_ret = oPDF.begin_document(PDF_File_name, "")
        If PDF_ret = -1 Then
            FatalError = -1
            FatalErrorMessage = "LU-C Runtime Error - PDFDoc _ [" & _Luc_Command & "]<br><br>Error at Line[" & Trim(Str(_Temp_Line)) & "] =" & Replace(_gl_Source(_gl_Counter), Chr(255), """")
            ctSend(FatalErrorMessage)
            GoTo Prog__Exit
        End If
        oPDF.set_info("Creator", PDF_Creator)
        oPDF.set_info("Author", PDF_Author)
        oPDF.set_info("Title", PDF_Title)
        ' A first page is begun only when width and height are both followed by commas; empty
        ' options become "topdown", and the page gets Calibri 11 at 50,50, remembered for
        ' __PDF_PAGEBREAK and __PDF_TEXT_FLOW.
        PDF_i = InStr(CodeLine, ",")
        If PDF_i <> 0 Then
            PDFWidth = Left(CodeLine, PDF_i - 1)
            PDFWidth = Val(StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDFWidth))))
            CodeLine = Right(CodeLine, Len(CodeLine) - PDF_i)
            PDF_i = InStr(CodeLine, ",")
            If PDF_i <> 0 Then
                PDFHeight = Left(CodeLine, PDF_i - 1)
                PDFHeight = Val(StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDFHeight))))
                CodeLine = Right(CodeLine, Len(CodeLine) - PDF_i)
                PDFOptions = CodeLine
                PDFOptions = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(PDFOptions)))
                If PDFOptions = "" Then
                    PDFOptions = "topdown"
                End If
                oPDF.begin_page_ext(PDFWidth, PDFHeight, PDFOptions)
                PDF_font = oPDF.load_font("Calibri", "unicode", "")
                oPDF.setfont(PDF_font, 11)
                PDF_last_font = "Calibri"
                PDF_last_fontsize = 11
                oPDF.set_text_pos(50, 50)
                PDF_lastX = 50
                PDF_lastY = 50
            End If
        End If
        GoTo NextCompiledLine

' "__JSON_TO_ARRAY <json>,<base>" flattens a JSON text into variables named from the key path. The
' raw text is stored as <base>_Json_Received before parsing, so it is kept even when
' JsonObject.Load fails, in which case the command ends there without an error. Each value found
' is also listed as <base>_VarName_<k> and <base>_Value_<k>, k counting from 1, and the final
' count goes to <base>_Json_Created.
__JSON_To_Array:
        _pos1 = InStr(CodeLine, ",")
        _Part1 = ""
        _Part1 = Left(CodeLine, _pos1 - 1)
        CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
        _Part2 = ""
        _Part2 = CodeLine
        Dim _Counter As Long = 0
        _Part1 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part1)))
        _Part2 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(Trim(_Part2))))
        Call AsignaValor(_Part1, _Part2 & "_Json_Received")
        Dim outJ As New Chilkat.JsonObject
        If Not outJ.Load(_Part1) Then
            GoTo NextCompiledLine
        End If
        ' Indented, non-compact output with LF line ends is emitted because the walker below reads
        ' structure from indentation. Rewriting ": [" to ": {" and every "]" to "}" makes array
        ' lines look like object lines to it.
        outJ.EmitCompact = False
        outJ.EmitCrLf = False
        _Part1 = outJ.Emit()
        _Part1 = Replace(_Part1, ": [", ": {")
        _Part1 = Replace(_Part1, "]", "}")
        Dim _i_j As Long = 0
        ' _indent_J(d) counts the array elements opened one level above d and becomes the index in
        ' names at depth d; _indent_J_Level(d) holds the name prefix for depth d. Both arrays end
        ' at index 100, so very deep nesting raises an index error that goes to Err_Program.
        Dim _indent_J(100) As Integer
        For _i_j = 1 To 100
            _indent_J(_i_j) = 0
        Next
        Dim _indent_J_Actual As Integer = 0, _indent_J_Actual_Line As String = ""
        Dim _indent_J_Level(100) As String
        _indent_J_Level(0) = _Part2
        Do
            ' Lines are taken off the front of _Part1 one at a time at each LF, the last one
            ' without a terminator.
            _i_j = InStr(_Part1, vbLf)
            If _i_j Then
                _indent_J_Actual_Line = Left(_Part1, _i_j - 1)
                _Part1 = Right(_Part1, Len(_Part1) - _i_j)
            Else
                _indent_J_Actual_Line = _Part1
                _Part1 = ""
            End If
            If Not _indent_J_Actual_Line = "" Then
                ' A line ending in "{" opens a level. At depth 0 the prefix is the base name; a
                ' line that is only "{" is an array element and bumps the element counter of its
                ' children; a keyed line appends "_<key>" to the parent prefix and resets the
                ' counter two levels down, so a new array numbers its elements from 1 again.
                If Right(_indent_J_Actual_Line, 1) = "{" Then
                    ' Depth is half the spaces trimmed from the line, so a line indented by four
                    ' spaces is at depth 2.
                    _indent_J_Actual = (Len(_indent_J_Actual_Line) - Len(Trim(_indent_J_Actual_Line))) / 2
                    _indent_J_Actual_Line = Trim(_indent_J_Actual_Line)
                    If _indent_J_Actual = 0 Then
                        _indent_J_Level(0) = _Part2
                    Else
                        If _indent_J_Actual_Line = "{" Then
                            _indent_J(_indent_J_Actual + 1) = _indent_J(_indent_J_Actual + 1) + 1
                        End If
                        _i_j = InStr(_indent_J_Actual_Line, Chr(34) & ":")
                        Dim _JsonVarName As String = ""
                        If _i_j Then
                            _JsonVarName = Trim(Left(_indent_J_Actual_Line, _i_j - 1))
                            _JsonVarName = Right(_JsonVarName, Len(_JsonVarName) - 1)
                            _indent_J_Level(_indent_J_Actual) = _indent_J_Level(_indent_J_Actual - 1) & "_" & _JsonVarName
                            _indent_J(_indent_J_Actual + 2) = 0
                        Else
                            _indent_J_Level(_indent_J_Actual) = _indent_J_Level(_indent_J_Actual - 1)
                        End If
                    End If
                Else
                    ' Any other line is a value only when it contains a quoted key followed by
                    ' ":"; closing braces and bare array items produce nothing. With base J and
                    ' two-space indentation, {"a":1,"b":{"c":"x"}} gives J_a = 1 and J_b_c = x,
                    ' with J_VarName_1 = "J_a", J_Value_2 = "x" and J_Json_Created = "2".
                    _indent_J_Actual = (Len(_indent_J_Actual_Line) - Len(Trim(_indent_J_Actual_Line))) / 2
                    _indent_J_Actual_Line = Trim(_indent_J_Actual_Line)
                    Dim _JsonVarName_2 As String = ""
                    If Not _indent_J_Actual - 1 < 0 Then
                        _JsonVarName_2 = _indent_J_Level(_indent_J_Actual - 1)
                        ' When the parent prefix is empty, the prefix two levels up is used
                        ' instead.
                        If _JsonVarName_2 = "" Then
                            _JsonVarName_2 = _indent_J_Level(_indent_J_Actual - 2)
                        End If
                    Else
                        _JsonVarName_2 = _indent_J_Level(0)
                    End If
                    _i_j = InStr(_indent_J_Actual_Line, Chr(34) & ":")
                    Dim _Jsonvalue_name As String = ""
                    If _i_j Then
                        _Jsonvalue_name = Trim(Left(_indent_J_Actual_Line, _i_j - 1))
                        _Jsonvalue_name = Right(_Jsonvalue_name, Len(_Jsonvalue_name) - 1)
                        Dim _Jsonvalue_value As String = ""
                        _Jsonvalue_value = Right(_indent_J_Actual_Line, Len(_indent_J_Actual_Line) - _i_j - 1)
                        _Jsonvalue_value = Trim(_Jsonvalue_value)
                        If Left(_Jsonvalue_value, 1) = Chr(34) Then
                            _Jsonvalue_value = Right(_Jsonvalue_value, Len(_Jsonvalue_value) - 1)
                        End If
                        ' The comma is removed before the closing quote is checked, so "x", loses
                        ' its leading quote, comma and trailing quote to become x, and 12, becomes
                        ' 12.
                        If Right(_Jsonvalue_value, 1) = "," Then
                            _Jsonvalue_value = Left(_Jsonvalue_value, Len(_Jsonvalue_value) - 1)
                        End If
                        If Right(_Jsonvalue_value, 1) = Chr(34) Then
                            _Jsonvalue_value = Left(_Jsonvalue_value, Len(_Jsonvalue_value) - 1)
                        End If
                        ' Inside an array element the element number goes between prefix and key:
                        ' the "v" of the second element of array L under base J becomes J_L_2_v.
                        If _indent_J(_indent_J_Actual) Then
                            Call AsignaValor(_Jsonvalue_value, _JsonVarName_2 & "_" & Trim(Str(_indent_J(_indent_J_Actual))) & "_" & _Jsonvalue_name)
                            _Counter = _Counter + 1
                            Call AsignaValor(_JsonVarName_2 & "_" & Trim(Str(_indent_J(_indent_J_Actual))) & "_" & _Jsonvalue_name, _Part2 & "_VarName_" & Trim(Str(_Counter)))
                            Call AsignaValor(_Jsonvalue_value, _Part2 & "_Value_" & Trim(Str(_Counter)))
                        Else
                            Call AsignaValor(_Jsonvalue_value, _JsonVarName_2 & "_" & _Jsonvalue_name)
                            _Counter = _Counter + 1
                            Call AsignaValor(_JsonVarName_2 & "_" & _Jsonvalue_name, _Part2 & "_VarName_" & Trim(Str(_Counter)))
                            Call AsignaValor(_Jsonvalue_value, _Part2 & "_Value_" & Trim(Str(_Counter)))
                        End If
                    End If
                End If
            End If
        Loop Until _Part1 = ""
        ' The count is stored only after the whole text has been walked and equals the number of
        ' _VarName_ entries written.
        Call AsignaValor(Trim(Str(_Counter)), _Part2 & "_Json_Created")
        GoTo NextCompiledLine
__LOADTEXT:
        _pos1 = InStr(CodeLine, ",")
        _folder = Left(CodeLine, _pos1 - 1)
        CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
        _Filename = CodeLine
        _Filename = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Filename)))
        _folder = Trim(_folder)
        Dim text As String = ReadFromDisk(_Filename.ToString)
        Call AsignaValor(text, _folder)
        GoTo NextCompiledLine
__SAVETEXT:
        _pos1 = InStr(CodeLine, ",")
        _folder = Left(CodeLine, _pos1 - 1)
        CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
        _Filename = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(CodeLine)))
        _folder = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_folder)))
        Call SavetoDisk(_Filename.ToString, _folder)
        GoTo NextCompiledLine
__SAVEBINARY:
        _pos1 = InStr(CodeLine, ",")
        _folder = Left(CodeLine, _pos1 - 1)
        CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
        _Filename = CodeLine
        _folder = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_folder)))
        _Filename = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Filename)))
        Call SaveBinarytoDisk(_Filename.ToString, _folder)
        GoTo NextCompiledLine
__KILL:
        ' __KILL, __MAKEDIR and __REMOVEDIR each take a single evaluated path.
        CodeLine = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(CodeLine)))
        Call DeleteFile(CodeLine.ToString)
        GoTo NextCompiledLine
__MAKEDIR:
        CodeLine = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(CodeLine)))
        Call MakeDir(CodeLine.ToString)
        GoTo NextCompiledLine
__FILECOPY:
        ' "__FILECOPY <source>,<destination>": both paths are evaluated and handed to the runtime
        ' FileCopy, whose failures raise and therefore end in Err_Program.
        _pos1 = InStr(CodeLine, ",")
        _folder = Left(CodeLine, _pos1 - 1)
        Dim _CopyDestination As String = Right(CodeLine, Len(CodeLine) - _pos1)
        _folder = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_folder)))
        _CopyDestination = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_CopyDestination)))
        FileCopy(_folder, _CopyDestination)
        GoTo NextCompiledLine
__REMOVEDIR:
        CodeLine = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(CodeLine)))
        Call RemoveDir(CodeLine.ToString)
        GoTo NextCompiledLine
__MAXSIZEIMAGE:
        '__MAXSIZEIMAGE [source] [maxwidth] [maxheight] [destination] [destinationtype]
        Dim _source As String, _maxwidth As String, _maxheight As String
        Dim _destination As String, _destinationtype As String
        ' The script order is source, width, height, destination, type, but MaxSizeImage receives
        ' the type before the destination, as do FixedSizeImage and FormatImage below; sizes stay
        ' as evaluated text.
        _pos1 = InStr(CodeLine, ",")
        _source = Left(CodeLine, _pos1 - 1)
        CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
        _source = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_source)))
        _pos1 = InStr(CodeLine, ",")
        _maxwidth = Left(CodeLine, _pos1 - 1)
        CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
        _maxwidth = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_maxwidth)))
        _pos1 = InStr(CodeLine, ",")
        _maxheight = Left(CodeLine, _pos1 - 1)
        CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
        _maxheight = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_maxheight)))
        _pos1 = InStr(CodeLine, ",")
        _destination = Left(CodeLine, _pos1 - 1)
        CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
        _destination = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_destination)))
        _destinationtype = CodeLine
        _destinationtype = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_destinationtype)))
        Call MaxSizeImage(_source, _maxwidth, _maxheight, _destinationtype, _destination)
        GoTo NextCompiledLine
__FIXEDSIZEIMAGE:
        '__FIXEDSIZEIMAGE [source] [width] [height] [destination] [destinationtype]
        Dim _source_1 As String, _width As String, _height As String
        Dim _destination_1 As String, _destinationtype_1 As String
        _pos1 = InStr(CodeLine, ",")
        _source_1 = Left(CodeLine, _pos1 - 1)
        CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
        _source_1 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_source_1)))
        _pos1 = InStr(CodeLine, ",")
        _width = Left(CodeLine, _pos1 - 1)
        CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
        _width = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_width)))
        _pos1 = InStr(CodeLine, ",")
        _height = Left(CodeLine, _pos1 - 1)
        CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
        _height = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_height)))
        _pos1 = InStr(CodeLine, ",")
        _destination_1 = Left(CodeLine, _pos1 - 1)
        CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
        _destination_1 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_destination_1)))
        _destinationtype_1 = CodeLine
        _destinationtype_1 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_destinationtype_1)))
        Call FixedSizeImage(_source_1, _width, _height, _destinationtype_1, _destination_1)
        GoTo NextCompiledLine
__FORMATIMAGE:
        '__FORMATIMAGE [source] [destination] [destinationtype]
        _pos1 = InStr(CodeLine, ",")
        _source_1 = Left(CodeLine, _pos1 - 1)
        CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
        _source_1 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_source_1)))
        _pos1 = InStr(CodeLine, ",")
        _destination_1 = Left(CodeLine, _pos1 - 1)
        CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)
        _destination_1 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_destination_1)))
        _destinationtype_1 = CodeLine
        _destinationtype_1 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_destinationtype_1)))
        Call FormatImage(_source_1, _destinationtype_1, _destination_1)
        GoTo NextCompiledLine
' Showing a screen or a report sets _p_ShowReport so Adjust_Screen_Report runs at Prog__Exit; a
' FatalError raised while showing ends the program.
__SHOWSCREEN:
        Call ScreenShow()
        _p_ShowReport = True
        If FatalError Then GoTo Prog__Exit
        ctSend("")
        GoTo NextCompiledLine
__SHOWREPORT:
        Call ReportShow()
        _p_ShowReport = True
        If FatalError Then GoTo Prog__Exit
        ctSend("")
        GoTo NextCompiledLine
' Resets the screen variables to empty and sets defaults: marquee "T", list width 90, text areas
' of 85 columns and 8 rows. It clears anything set earlier, so it belongs before the __SCREEN_
' commands that fill these variables.
__Screen_Init:
        Call AsignaValor("", "__Screen_Title")
        Call AsignaValor("", "__Screen_Commands")
        Call AsignaValor("", "__Screen_TableName_Key")
        Call AsignaValor("", "__Screen_Search")
        Call AsignaValor("", "__Screen_Row")
        Call AsignaValor("", "__Screen_OldCmps")
        Call AsignaValor("", "__Screen_NewDefaults")
        Call AsignaValor("T", "__Screen_Marquee")
        Call AsignaValor("90", "__Screen_DisplayListWidth")
        Call AsignaValor("85", "__Screen_TextAreaCols")
        Call AsignaValor("8", "__Screen_TextAreaRows")
        GoTo NextCompiledLine
__REPORT_INIT:

        ' Same reset for the report variables, with list width 90 and only-results "F".
        Call AsignaValor("", "__Report_Title")
        Call AsignaValor("", "__Report_TargetURL")
        Call AsignaValor("", "__Report_Commands")
        Call AsignaValor("", "__Report_Query")
        Call AsignaValor("", "__Report_Row")
        Call AsignaValor("90", "__Report_DisplayListWidth")
        Call AsignaValor("F", "__Report_OnlyResults")
        GoTo NextCompiledLine
__executesql:
        _Part1 = CodeLine
        _Part1 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part1)))
        ' Every SQL command passes the external connection string when one is set and otherwise
        ' the literal "WEBSITEDB", in the same argument position.
        If ValorVariable("__DB_Connection_String_External") <> "" Then
            Call ExecuteSql(ValorVariable("__DB_Connection_String_External"), _Part1, 0)
        Else
            Call ExecuteSql("WEBSITEDB", _Part1, 0)
        End If
        GoTo NextCompiledLine
__retrievesql:
        ' "__RETRIEVESQL <sql>,<name>" splits at the first comma, so the SQL text cannot contain a
        ' comma at this stage while the name takes the rest; __RETRIEVESQL_SIMPLE and __DB_LIST
        ' split the same way.
        _pos1 = InStr(CodeLine, ",")
        _Part1 = Left(CodeLine, _pos1 - 1)
        _Part2 = Right(CodeLine, Len(CodeLine) - _pos1)
        _Part1 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part1)))
        _Part2 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part2)))
        If ValorVariable("__DB_Connection_String_External") <> "" Then
            Call RetrieveSql_Detailed(ValorVariable("__DB_Connection_String_External"), _Part1, _Part2, 0)
        Else
            Call RetrieveSql_Detailed("WEBSITEDB", _Part1, _Part2, 0)
        End If

        GoTo NextCompiledLine

__retrievesql_simple:
        '__RetrieveSQL_simple [sqlcmd] [result_name]
        _pos1 = InStr(CodeLine, ",")
        _Part1 = Left(CodeLine, _pos1 - 1)
        _Part2 = Right(CodeLine, Len(CodeLine) - _pos1)
        _Part1 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part1)))
        _Part2 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part2)))
        If ValorVariable("__DB_Connection_String_External") <> "" Then
            Call RetrieveSql_Simple(ValorVariable("__DB_Connection_String_External"), _Part1, _Part2)
        Else
            Call RetrieveSql_Simple("WEBSITEDB", _Part1, _Part2)
        End If
        GoTo NextCompiledLine

__db_list:
        '__DB_List [sqlcmd] [result_name]
        _pos1 = InStr(CodeLine, ",")
        _Part1 = Left(CodeLine, _pos1 - 1)
        _Part2 = Right(CodeLine, Len(CodeLine) - _pos1)
        _pos2 = InStr(_Part2, ",")
        If _pos2 Then
        End If
        _Part1 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part1)))
        _Part2 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part2)))
        If ValorVariable("__DB_Connection_String_External") <> "" Then
            Call RetrieveSql_Simple_Create_List(ValorVariable("__DB_Connection_String_External"), _Part1, _Part2)
        Else
            Call RetrieveSql_Simple_Create_List("WEBSITEDB", _Part1, _Part2)
        End If
        GoTo NextCompiledLine

__exportsql:
        _pos1 = InStr(CodeLine, ",")
        _Part1 = Left(CodeLine, _pos1 - 1)
        CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)     'Sqlcmd, Filename, True/False
        _pos1 = InStr(CodeLine, ",")
        _Part2 = Left(CodeLine, _pos1 - 1)
        CodeLine = Right(CodeLine, Len(CodeLine) - _pos1)     'filename, True/false
        _Part3 = CodeLine                                 'True/False
        _Part3 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part3)))
        If _Part3.Trim.ToUpper = "TRUE" Then
            _If_Success = -1
        Else
            _If_Success = 0
        End If
        _Part1 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part1)))
        _Part2 = StripPlaceholderMarkers(ComputaOperacion(Replace_Strings_and_Arrobas(_Part2)))
        If ValorVariable("__DB_Connection_String_External") <> "" Then
            ExportSql_Detailed(ValorVariable("__DB_Connection_String_External"), _Part1, _Part2, _If_Success, 0)
        Else
            ExportSql_Detailed("WEBSITEDB", _Part1, _Part2, _If_Success, 0)
        End If
        GoTo NextCompiledLine
Prog__Exit:
        ' All exits except the Full_Break check at NextCompiledLine come through here, including
        ' __BREAK, fatal errors and Err_Program, so a shown screen or report is adjusted before
        ' returning.
        If _p_ShowReport = True Then
            Call Adjust_Screen_Report()
        End If
        ' In debug mode a message box reports completion; inDebug was set from the Set_inDebug
        ' argument of this run.
        If inDebug Then MsgBox("Completed [" & Programa & "] OK")
        Exit Sub

' Reports any runtime error with the stored text and submitted line number of the line at
' _gl_Counter. During the rewriting passes _gl_Counter still holds the line count, so errors
' raised there point at the last stored line.
Err_Program:
        If inDebug Then MsgBox("Completed [" & Programa & "] with error:" & ErrorToString())
        CodeLine = RTrim(CodeLine)
        _Temp_Line = _gl_Label_Line(_gl_Counter)
        FatalError = -1
        FatalErrorMessage = "LU-C Runtime Error - Err.Description =" & ErrorToString() & "<br><br>Error at Line[" & Trim(Str(_Temp_Line)) & "] =" & Replace(_gl_Source(_gl_Counter), Chr(255), """")
        ctSend(FatalErrorMessage)
        GoTo Prog__Exit
    End Sub

End Module
