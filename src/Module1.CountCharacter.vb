' Counts occurrences of one character in a string, e.g. "banana" with 'a' gives 3.
Partial Module Module1

    Public Function CountCharacter(ByVal [value] As String, ByVal ch As Char) As Integer
        ' In Visual Basic, Nothing compares equal to "", so a null string returns 0.
        If value = "" Or ch = "" Then Return 0

        Dim cnt As Integer = 0
        For Each c As Char In [value]
            If c = ch Then cnt += 1
        Next
        Return cnt
    End Function

End Module
