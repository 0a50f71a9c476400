' The page language: each job as a page run by the exe.
Public Class LanguageTests
    <Fact>
    Public Sub OutputCommands()
        Dim output = RunPage("lang_out", "<p>@@WHO@@</p>" & vbCrLf & "__WRITE ""a""" & vbCrLf & "__WRITE_LF ""b""" & vbCrLf & "__WRITE_CRLF ""c""" & vbCrLf &
                             "__REPLACERESULT ""<p>"", ""<div>""" & vbCrLf & "__METAREFRESH ""/next""", "who=Ann")
        Assert.Contains("<div>Ann</p>" & vbCrLf & "ab" & vbLf & "c" & vbCrLf, output)
        Assert.Contains("<META HTTP-EQUIV=Refresh CONTENT=""0; URL=/next"">", output)
        output = RunPage("lang_clear", "dropped" & vbCrLf & "__CLEARRESULT" & vbCrLf & "kept")
        Assert.DoesNotContain("dropped", output)
        Assert.Contains("kept", output)
        output = RunPage("lang_raw", "dropped" & vbCrLf & "__ENABLE_WRITE_OUTPUT" & vbCrLf & "__WRITE ""{raw}""")
        Assert.EndsWith(vbCrLf & vbCrLf & "{raw}", output)
    End Sub

    <Fact>
    Public Sub VariablesAndExpressions()
        Dim output = RunPage("lang_vars", "__LET A = 5" & vbCrLf & "__LET B = A * 2 + 1" & vbCrLf & "__ S = ""ab"" .. ""cd""" & vbCrLf &
                             "__LET ARR[2] = ""second""" & vbCrLf & "__LET I = 2" & vbCrLf & "__WRITE B .. ""|"" .. S .. ""|"" .. ARR[I] .. ""|""" & vbCrLf &
                             "__IF (A > 3) && (B == 11) __THEN" & vbCrLf & "__WRITE ""both""" & vbCrLf & "__END_IF" & vbCrLf &
                             "__IF (A < 3) || (B != 11) __THEN" & vbCrLf & "__WRITE ""or""" & vbCrLf & "__ELSE" & vbCrLf & "__WRITE ""else""" & vbCrLf & "__END_IF")
        Assert.Contains("11|abcd|second|", output)
        Assert.Contains("both", output)
        Assert.Contains("else", output)
    End Sub

    <Fact>
    Public Sub ControlFlow()
        Dim output = RunPage("lang_flow", String.Join(vbCrLf, {
            "__LET N = 0", "__LINE_LABEL TOP", "__LET N = N + 1", "__IF N < 3 __THEN_GOTO TOP __ELSE_GOTO DONE", "__LINE_LABEL DONE", "__WRITE ""n="" .. N",
            "__LET W = 0", "__WHILE W < 4 __DO", "__LET W = W + 1", "__END_WHILE", "__WRITE "" w="" .. W",
            "__LET R = 0", "__REPEAT", "__LET R = R + 2", "__UNTIL R >= 6", "__WRITE "" r="" .. R",
            "__LET T = """"", "__FOR K = 1 TO 10 __STEP 3", "__LET T = T .. K", "__NEXT", "__WRITE "" t="" .. T",
            "__SELECT 7", "__CASE 1", "__WRITE "" one""", "__CASE_ELSE", "__WRITE "" other""", "__END_SELECT",
            "__SELECT 2", "__CASE 1", "__WRITE "" b1""", "__CASE 2", "__WRITE "" b2""", "__END_SELECT"}))
        Assert.Contains("n=3", output)
        Assert.Contains(" w=4", output)
        Assert.Contains(" r=6", output)
        Assert.Contains(" t=14710", output)
        Assert.Contains(" other", output)
        Assert.Contains(" b2", output)
        Assert.DoesNotContain("Without", output)
    End Sub

    <Fact>
    Public Sub BreakEndsThePageAndFullBreakEndsTheRun()
        PutPage("lang_brk", "__WRITE ""in""" & vbCrLf & "__BREAK" & vbCrLf & "__WRITE ""never""")
        PutPage("lang_fbrk", "__WRITE ""in""" & vbCrLf & "__FULL_BREAK" & vbCrLf & "__WRITE ""never""")
        Dim output = RunPage("lang_brk_caller", "__RUN ""lang_brk""" & vbCrLf & "__WRITE ""back""")
        Assert.Contains("inback", output)
        Assert.DoesNotContain("never", output)
        output = RunPage("lang_fbrk_caller", "__RUN ""lang_fbrk""" & vbCrLf & "__WRITE ""back""")
        Assert.Contains("in", output)
        Assert.DoesNotContain("back", output)
    End Sub

    <Fact>
    Public Sub RuntimeErrorsForMissingLabelAndUnknownCommand()
        Assert.Contains("__Goto -without- valid target", RunPage("lang_goto", "__GOTO NOWHERE"))
        Assert.Contains("Unknown Command", RunPage("lang_unknown", "__NO_SUCH_COMMAND 1"))
    End Sub

    <Fact>
    Public Sub TimeoutEndsALoopingPage()
        Dim output = RunPage("lang_timeout", "__TIMEOUT 1000" & vbCrLf & "__LINE_LABEL L" & vbCrLf & "__GOTO L")
        Assert.Contains("App Timeout. It was set 1000 ms", output)
    End Sub
End Class
