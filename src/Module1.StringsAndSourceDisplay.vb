' Pulls quoted literals out of source lines into numbered tokens and puts them back, renders
' program text as colored HTML, and inserts a line into parallel line arrays. ReplaceStrings fills
' the shared Enclosed_text array and nEnclosings counter. ReplaceStrings_Back_in_Place later looks
' entries up by token number, so it relies on ReplaceStrings having run on the same text first.
' Display_Html_Content calls Html_Conversion, which escapes angle brackets before
' Highlight_Commands colors command words, strings and operators.
Partial Module Module1

    ''' <summary>
    ''' Repeatedly takes the first pair of quotes, stores the text between them in the next slot of
    ''' Enclosed_text, and puts the token _$(n) in their place. Numbering continues from the current
    ''' nEnclosings, so tokens stay unique across calls.
    ''' </summary>
    Public Function ReplaceStrings(Source As String) As String
        Dim a, b As Long
        Do
            a = InStr(Source, Chr(34))
            If a <> 0 Then
                b = InStr(a + 1, Source, Chr(34), vbTextCompare)
                If b <> 0 Then
                    Dim lf, rl As String
                    lf = Left(Source, a - 1)
                    rl = Right(Source, Len(Source) - b)
                    nEnclosings = nEnclosings + 1
                    ReDim Preserve Enclosed_text(nEnclosings)
                    Enclosed_text(nEnclosings) = Mid(Source, a + 1, b - a - 1)
                    Source = lf + "_$(" + nEnclosings.ToString.Trim + ")" + rl
                    ' Later literals with the same text reuse this number instead of getting their
                    ' own slot: print "hi" + "hi" with nEnclosings at 0 becomes print _$(1) +
                    ' _$(1).
                    Source = Replace(Source, Chr(34) + Enclosed_text(nEnclosings) + Chr(34), "_$(" + nEnclosings.ToString.Trim + ")")
                Else
                    ' A quote with no partner ends the loop and is left in the text.
                    a = 0
                End If
            End If
        Loop While a <> 0

        Return Source
    End Function

    ''' <summary>
    ''' Finds each _$( token, reads the number before the next closing parenthesis with Val, and
    ''' swaps the token for the stored text wrapped in Chr(255) instead of a real quote. Each pass
    ''' removes one token, so the loop ends when none remain or a token has no closing parenthesis.
    ''' </summary>
    Public Function ReplaceStrings_Back_in_Place(Source As String) As String
        Dim a, b As Long
        Do
            a = InStr(Source, "_$(")
            If a <> 0 Then
                Dim lf, rl As String
                lf = Left(Source, a - 1)
                ' a points at the underscore, so dropping a + 2 characters leaves the text just
                ' after _$(.
                rl = Right(Source, Len(Source) - a - 2)
                b = InStr(rl, ")", vbTextCompare)
                If b <> 0 Then
                    Dim RN As Long
                    RN = Val(Left(rl, b - 1))
                    rl = Right(rl, Len(rl) - b)
                    Source = lf + Chr(255) + Enclosed_text(RN) + Chr(255) + rl
                Else
                    a = 0
                End If
            End If
        Loop While a <> 0

        Return Source
    End Function

    ''' <summary>
    ''' Replace_Arrobas runs only when the line holds Separa or both square brackets; leftover
    ''' quotes then become Chr(255), so every string delimiter in the result is the same character.
    ''' </summary>
    Public Function Replace_Strings_and_Arrobas(lin As String) As String

        lin = ReplaceStrings_Back_in_Place(lin)

        If InStr(lin, Separa) <> 0 Or (InStr(lin, "[") <> 0 And InStr(lin, "]") <> 0) Then
            lin = Replace_Arrobas(lin)
        End If

        lin = Replace(lin, Chr(34), Chr(255))
        lin = Trim(lin)
        Return lin
    End Function

    ''' <summary>
    ''' Writes markup as ·[·, ·]· and ·~· in place of &lt;, &gt; and / so the operator pass cannot
    ''' color the tag characters it inserts; they become real markup only at the end.
    ''' </summary>
    Public Function Highlight_Commands(code As String) As String
        Dim a, b, c As Long
        Dim NewCode, CodeL, CodeR As String
        Dim dec As String

        ' The added space marks each __ word, and the vbCr -- ( tail guarantees a later vbCr and (
        ' so the comparisons below never meet a missing delimiter, since InStr returning 0 fails a
        ' < b.
        code = Replace(code, "__", " __") + vbCr + "-- (" + vbCr

        Do
            a = InStr(code, " __")
            If a <> 0 Then
                NewCode = Left(code, a - 1) + "·[·font color=#e1597e·]·"
                ' Drops the added space, so CodeL starts at __ and the next search finds the
                ' following word.
                CodeL = Right(code, Len(code) - a)
                a = InStr(CodeL, " ")
                b = InStr(CodeL, vbCr)
                c = InStr(CodeL, "(")
                ' The word ends at whichever of space, ( or vbCr comes first; a space becomes
                ' &nbsp; inside the colored span, while ( and vbCr stay outside it.
                If a <> 0 And a < b And a < c Then
                    CodeR = Right(CodeL, Len(CodeL) - a)
                    CodeL = Left(CodeL, a - 1) + "&nbsp;·[··~·font·]·"
                    code = NewCode + CodeL + CodeR
                Else
                    a = InStr(CodeL, "(")
                    b = InStr(CodeL, vbCr)
                    c = InStr(CodeL, " ")
                    If a <> 0 And a < b And a < c Then
                        CodeR = Right(CodeL, Len(CodeL) - a)
                        CodeL = Left(CodeL, a - 1) + "·[··~·font·]·("
                        code = NewCode + CodeL + CodeR
                    Else
                        a = InStr(CodeL, vbCr)
                        b = InStr(CodeL, " ")
                        c = InStr(CodeL, "(")
                        If a <> 0 And a < b And a < c Then
                            CodeR = Right(CodeL, Len(CodeL) - a)
                            CodeL = Left(CodeL, a - 1) + "·[··~·font·]·" + vbCr
                            code = NewCode + CodeL + CodeR
                        Else
                            a = 0
                        End If
                    End If
                End If
            End If
        Loop While a <> 0

        Do
            a = InStr(code, Chr(34))
            If a <> 0 Then
                NewCode = Left(code, a - 1)
                CodeL = Right(code, Len(code) - a)
                a = InStr(CodeL, Chr(34))
                If a <> 0 Then
                    CodeR = Right(CodeL, Len(CodeL) - a)
                    CodeL = Left(CodeL, a - 1)
                    ' Writing the quotes as &#34; leaves no Chr(34) behind, which ends the loop.
                    code = NewCode + "·[·font color=#e6db74·]·&#34;" + CodeL + "&#34;" + "·[··~·font·]·" + CodeR
                Else
                    a = 0
                End If
            End If
        Loop While a <> 0

        dec = "+-/*,."

        code = Replace(code, "&lt;", "·[·b·]··[·font color=#df171d·]·&lt;" + "·[··~·font·]··[··~·b·]·")
        code = Replace(code, "&gt;", "·[·b·]··[·font color=#df171d·]·&gt;" + "·[··~·font·]··[··~·b·]·")

        Dim dn As Long
        dn = Len(dec)

        ' Closing tags inserted so far use ·~·, so the / pass cannot split them; the / operator
        ' itself is also written as ·~· and restored below.
        For a = 1 To dn
            If Mid(dec, a, 1) = "/" Then
                code = Replace(code, Mid(dec, a, 1), "·[·b·]··[·font color=#df171d·]··~··[··~·font·]··[··~·b·]·")
            Else
                code = Replace(code, Mid(dec, a, 1), "·[·b·]··[·font color=#df171d·]·" + Mid(dec, a, 1) + "·[··~·font·]··[··~·b·]·")
            End If
        Next a

        code = Replace(code, "·~·", "/")
        code = Replace(code, "·[·", "<")
        code = Replace(code, "·]·", ">")

        ' After the operator pass the tail -- ( appears as two colored minus signs, a space and (;
        ' removing it leaves only the two vbCr.
        code = Replace(code, "<b><font color=#df171d>-</font></b><b><font color=#df171d>-</font></b> (", "")

        Return code
    End Function

    Public Function Html_Conversion(Code As String) As String
        ' Turning spaces into &nbsp; also breaks the space inside the font tags, so the last three
        ' replacements restore it.
        Return Replace(Replace(Replace(Replace(Replace(Highlight_Commands(Replace(Replace(UrlEncode(Code), "<", "&lt;"), ">", "&gt;")), vbCr, "<br>"), " ", "&nbsp;"), "<font&nbsp;color=#e1597e>", "<font color=#e1597e>"), "<font&nbsp;color=#e6db74>", "<font color=#e6db74>"), "<font&nbsp;color=#df171d>", "<font color=#df171d>")
    End Function

    ''' <summary>
    ''' T1 appears bold and T2 plain in grey rows above the converted code, which is white on black;
    ''' T1 and T2 are inserted without conversion.
    ''' </summary>
    Public Function Display_Html_Content(ProgramObj As String, T1 As String, T2 As String) As String
        Return "<font face='Courier New'><table border=2 width=100% ><tr><td bgcolor=#aaaaaa><b>" + T1 + "</b></td></tr><tr><td bgcolor=#aaaaaa>" + T2 + "</td></tr><tr><td bgcolor=#000000><font color=#ffffff>" + Html_Conversion(ProgramObj) + "</font></td></tr></table></font><br><br>"
    End Function

    ''' <summary>
    ''' Appends a slot to both arrays, shifts entries from LineNumber + 1 up by one and writes
    ''' LineCode at LineNumber + 1. With NF1pointer 5 and LineNumber 2, entries 3 to 5 move to 4 to
    ''' 6 and the code lands at 3; RealLineNumber(3) keeps its old value, matching entry 4.
    ''' </summary>
    Public Sub Insert_Code_Below(LineNumber As Integer, LineCode As String, ByRef NF1pointer As Long, ByRef LInputNF1() As String, ByRef RealLineNumber() As Long)
        On Error GoTo L0

        NF1pointer = NF1pointer + 1
        ReDim Preserve LInputNF1(NF1pointer)
        ReDim Preserve RealLineNumber(NF1pointer)

        Dim n As Long
        For n = NF1pointer To LineNumber + 2 Step -1
            LInputNF1(n) = LInputNF1(n - 1)
            RealLineNumber(n) = RealLineNumber(n - 1)
        Next n
        LInputNF1(LineNumber + 1) = LineCode

        ' Leaves before the handler so a normal run reports nothing.
        Return

L0:
        ' An index outside the arrays, such as LineNumber + 1 above the new NF1pointer, arrives
        ' here after the counter and arrays have already grown.
        ctSend("Error During Insert_Code_Below !<br>")

    End Sub

End Module
