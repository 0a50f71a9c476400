' Spells numbers out as words, turns amounts and dates into English prose, and makes random letter
' codes. NumToString is the English core: it writes groups below a thousand directly and walks
' larger numbers in steps of a thousand, recursing on each group. DollarToString, NumToStringTh
' and DateToString build on its space-prefixed output. GetMyNumberToWords is a separate recursive
' Spanish speller, and RandomCod stands alone.
Partial Module Module1


    ''' <summary>
    ''' Builds three pairs of random capital letters joined by hyphens, e.g. "QK-ZA-MB". The
    ''' generator is reseeded from the timer on every call.
    ''' </summary>
    Public Function RandomCod() As String
        Randomize(Microsoft.VisualBasic.DateAndTime.Timer)
        Dim aux As String

        ' Rnd yields a value in [0, 1), so Int(Rnd * 26) is 0 to 25 and 65 plus that gives a
        ' character code from "A" to "Z".
        aux = Chr(65.0! + Int((Rnd(Microsoft.VisualBasic.DateAndTime.Timer) * 26.0!))) & Chr(65.0! + Int((Rnd(Microsoft.VisualBasic.DateAndTime.Timer) * 26.0!))) & "-"
        aux = aux + Chr(65.0! + Int((Rnd(Microsoft.VisualBasic.DateAndTime.Timer) * 26.0!))) & Chr(65.0! + Int((Rnd(Microsoft.VisualBasic.DateAndTime.Timer) * 26.0!))) & "-"
        aux = aux + Chr(65.0! + Int((Rnd(Microsoft.VisualBasic.DateAndTime.Timer) * 26.0!))) & Chr(65.0! + Int((Rnd(Microsoft.VisualBasic.DateAndTime.Timer) * 26.0!)))

        Return aux

    End Function


    ''' <summary>
    ''' Splits the amount into whole dollars and two-digit cents and pluralises each unit unless it
    ''' is exactly one, e.g. 12.34 gives " twelve dollars and thirty-four cents".
    ''' </summary>
    Public Function DollarToString(ByVal nAmount As Double) As String

        Dim nDollar As Double, nCents As Double
        Dim SDollar As String

        nDollar = Fix(nAmount)
        ' Cents come from the absolute value rounded to hundredths, so 1.999 rounds to 200 and Mod
        ' 100 gives 0 cents while the dollar part stays 1.
        nCents = Math.Round(Math.Abs(nAmount) * 100) Mod 100
        SDollar = NumToString(nDollar) + " dollar"
        If Math.Abs(nDollar) <> 1 Then SDollar = SDollar & "s"
        ' No space follows " and" because NumToString output already begins with one.
        SDollar = SDollar & " and" + NumToString(nCents) & " cent"
        If Math.Abs(nCents) <> 1 Then SDollar = SDollar & "s"
        DollarToString = SDollar

    End Function
    ''' <summary>
    ''' Takes the number as text and converts it with culture-sensitive parsing, then recurses on
    ''' smaller parts until it reaches an exact word.
    ''' </summary>
    Public Function GetMyNumberToWords(ByVal value As String) As String

        Dim snum As String = String.Empty
        ' Cases are tested top to bottom, so exact values such as 15, 20 or 100 must stay ahead of
        ' the range checks that follow them.
        Select Case Int(Convert.ToDouble(value))

            Case Is < 0
                snum = "Menos " + GetMyNumberToWords(CStr(-CDbl(value)))
            Case 0
                snum = "Cero"
            Case 1
                snum = "Un"
            Case 2
                snum = "Dos"
            Case 3
                snum = "Tres"
            Case 4
                snum = "Cuatro"
            Case 5
                snum = "Cinco"
            Case 6
                snum = "Seis"
            Case 7
                snum = "Siete"
            Case 8
                snum = "Ocho"
            Case 9
                snum = "Nueve"
            Case 10
                snum = "Diez"
            Case 11
                snum = "Once"
            Case 12
                snum = "Doce"
            Case 13
                snum = "Trece"
            Case 14
                snum = "Catorce"
            Case 15
                snum = "Quince"
            Case Is < 20
                ' Handles 16 to 19. For 17 it appends the word for 7, giving "DieciSiete".
                snum = "Dieci" + GetMyNumberToWords(CStr(CDbl(value) - 10))
            Case 20
                snum = "Veinte"
            Case Is < 30
                snum = "Veinti" + GetMyNumberToWords(CStr(CDbl(value) - 20))
            Case 30
                snum = "Treinta"
            Case 40
                snum = "Cuarenta"
            Case 50
                snum = "Cincuenta"
            Case 60
                snum = "Sesenta"
            Case 70
                snum = "Setenta"
            Case 80
                snum = "Ochenta"
            Case 90
                snum = "Noventa"
            Case Is < 100
                ' Splits off the tens and the units, e.g. 47 gives "Cuarenta" + " y " + "Siete".
                snum = GetMyNumberToWords(CStr(Int(Int(CDbl(value)) \ 10) * 10)) + " y " + GetMyNumberToWords(CStr(CDbl(value) Mod 10))
            Case 100
                snum = "Cien"
            Case Is < 200
                snum = "Ciento " & GetMyNumberToWords(CStr(CDbl(value) - 100))
            Case 200, 300, 400, 600, 800
                ' Prefixes the hundreds digit's word, so 300 gives "Tres" + "Cientos".
                snum = GetMyNumberToWords(CStr(Int(Int(CDbl(value)) \ 100))) + "Cientos"
            Case 500
                snum = "Quinientos"
            Case 700
                snum = "Setecientos"
            Case 900
                snum = "Novecientos"
            Case Is < 1000
                ' Joins the word for the round hundreds to the word for the rest, e.g. 345 gives
                ' "TresCientos Cuarenta y Cinco".
                snum = GetMyNumberToWords(CStr(Int(Int(CDbl(value)) \ 100) * 100)) + " " + GetMyNumberToWords(CStr(CDbl(value) Mod 100))
            Case 1000
                snum = "Mil"
            Case Is < 2000
                snum = "Mil " + GetMyNumberToWords(CStr(CDbl(value) Mod 1000))
            Case Is < 1000000
                ' Spells the count of thousands, then appends the remainder only if it is
                ' non-zero, so 2500 gives "Dos Mil Quinientos".
                snum = GetMyNumberToWords(CStr(Int(Int(CDbl(value)) \ 1000))) + " Mil"
                If (CDbl(value) Mod 1000) <> 0 Then snum = snum + " " + GetMyNumberToWords(CStr(CDbl(value) Mod 1000))
            Case 1000000
                snum = "Un Millon"
            Case Is < 2000000
                snum = "Un Millon " + GetMyNumberToWords(CStr(CDbl(value) Mod 1000000))
            Case Is < 1000000000000
                ' Millions are counted by floating division and the remainder is found by
                ' subtracting the whole millions, not by Mod. The appended part covers only a
                ' non-zero remainder.
                snum = GetMyNumberToWords(CStr(Int(CDbl(value) / 1000000))) + " Millones "
                If (CDbl(value) - Int(CDbl(value) / 1000000) * 1000000) <> 0 Then snum = snum + " " + GetMyNumberToWords(CStr(CDbl(value) - Int(CDbl(value) / 1000000) * 1000000))
            Case 1000000000000
                snum = "Un Billon"
            Case Is < 2000000000000
                snum = "Un Billon " + GetMyNumberToWords(CStr(CDbl(value) - Int(CDbl(value) / 1000000000000) * 1000000000000))
            Case Else
                snum = GetMyNumberToWords(CStr(Int(CDbl(value) / 1000000000000))) + " Billones"
                If (CDbl(value) - Int(CDbl(value) / 1000000000000) * 1000000000000) <> 0 Then snum = snum + " " + GetMyNumberToWords(CStr(CDbl(value) - Int(CDbl(value) / 1000000000000) * 1000000000000))

        End Select

        Return snum

    End Function
    ''' <summary>
    ''' Returns English words, each preceded by a space, e.g. 45 gives " forty-five". Any fraction
    ''' is dropped by Int, and the sign is kept as a flag.
    ''' </summary>
    Public Function NumToString(ByVal nNumber As Double) As String

        Dim nHundred As Double, nTen As Long
        Dim bHas0 As Boolean, bLessThan20 As Boolean, bNegative As Boolean
        Dim SNumber As String, l As Double
        SNumber = ""
        ' The sign is read before Abs removes it, and it is applied once at the end.
        If nNumber < 0 Then bNegative = True
        nNumber = Math.Abs(Int(nNumber))
        If nNumber < 1000 Then
            nHundred = CDbl(nNumber) \ 100
            If nHundred > 0 Then
                SNumber = SNumber & NumToString(nHundred) & " hundred"
                ' Marks that hundreds were written, so a zero remainder does not add " zero" (300
                ' gives " three hundred").
                bHas0 = True
            End If
            nNumber = nNumber - ((CDbl(nNumber) \ 100) * 100)
            bLessThan20 = False
            ' Integer division picks the tens digit. Digits 0 and 1 are spelled as whole words for
            ' 0 to 19, and higher digits get a tens word here and a units word in the step below.
            nTen = CDbl(nNumber) \ 10
            Select Case nTen
                Case 0
                    l = nNumber Mod 10
                    Select Case l
                        Case 0
                            If Not bHas0 Then SNumber = SNumber & " zero"
                        Case 1
                            SNumber = SNumber & " one"
                        Case 2
                            SNumber = SNumber & " two"
                        Case 3
                            SNumber = SNumber & " three"
                        Case 4
                            SNumber = SNumber & " four"
                        Case 5
                            SNumber = SNumber & " five"
                        Case 6
                            SNumber = SNumber & " six"
                        Case 7
                            SNumber = SNumber & " seven"
                        Case 8
                            SNumber = SNumber & " eight"
                        Case 9
                            SNumber = SNumber & " nine"
                    End Select
                    bLessThan20 = True
                Case 1
                    l = nNumber Mod 10
                    Select Case l
                        Case 0
                            SNumber = SNumber & " ten"
                        Case 1
                            SNumber = SNumber & " eleven"
                        Case 2
                            SNumber = SNumber & " twelve"
                        Case 3
                            SNumber = SNumber & " thirteen"
                        Case 4
                            SNumber = SNumber & " fourteen"
                        Case 5
                            SNumber = SNumber & " fifteen"
                        Case 6
                            SNumber = SNumber & " sixteen"
                        Case 7
                            SNumber = SNumber & " seventeen"
                        Case 8
                            SNumber = SNumber & " eighteen"
                        Case 9
                            SNumber = SNumber & " nineteen"
                    End Select
                    bLessThan20 = True
                Case 2
                    SNumber = SNumber & " twenty"
                Case 3
                    SNumber = SNumber & " thirty"
                Case 4
                    SNumber = SNumber & " forty"
                Case 5
                    SNumber = SNumber & " fifty"
                Case 6
                    SNumber = SNumber & " sixty"
                Case 7
                    SNumber = SNumber & " seventy"
                Case 8
                    SNumber = SNumber & " eighty"
                Case 9
                    SNumber = SNumber & " ninety"
            End Select
            If Not bLessThan20 Then
                ' Mid drops the leading space of the units word so it can follow a hyphen, e.g. "
                ' forty" & "-" & "five".
                If nNumber Mod 10 <> 0 Then SNumber = SNumber & "-" & Mid(NumToString(nNumber Mod 10), 2)
            End If
        Else
            ' Tries each scale from 10^12 down to 10^0, dividing by 1000 each pass. Each scale the
            ' number reaches adds its group's words and a scale name.
            l = 1000000000000
            Do While l >= 1
                If nNumber >= l Then
                    SNumber = SNumber & NumToString(Int(nNumber / l))
                    ' Recovers the exponent from l. Adding 0.5 before Int keeps floating log error
                    ' from turning 3 into 2. Exponent 0 has no case, so the last group gets no
                    ' scale word.
                    Select Case Int((Math.Log(l) / Math.Log(10)) + 0.5)
                        Case 12
                            SNumber = SNumber & " trillion"
                        Case 9
                            SNumber = SNumber & " billion"
                        Case 6
                            SNumber = SNumber & " million"
                        Case 3
                            SNumber = SNumber & " thousand"
                    End Select
                    ' Removes the group just written, e.g. 1234 at l = 1000 leaves 234 for the l =
                    ' 1 pass, giving " one thousand two hundred thirty-four".
                    nNumber = nNumber - (Int(nNumber / l) * l)
                End If
                l = l / 1000
            Loop
        End If
        ' The leading space keeps the same format as the rest of the output. A negative result
        ' therefore starts with " negative ".
        If bNegative Then SNumber = " negative " & SNumber
        NumToString = SNumber

    End Function
    ''' <summary>
    ''' Makes an ordinal by rewriting only the last word of the cardinal, e.g. " twenty-one" becomes
    ''' " twenty-first" and " one hundred" becomes " one hundredth".
    ''' </summary>
    Public Function NumToStringTh(ByVal nNumber As Double) As String

        Dim sNumber As String, sString As String, nLen As String
        sNumber = NumToString(nNumber)
        nLen = Len(sNumber)
        ' Scans back from the end to the last space or hyphen. NumToString output always starts
        ' with a space, so a separator is always found.
        Do While Mid(sNumber, CInt(nLen), 1) <> " " And Mid(sNumber, CInt(nLen), 1) <> "-"
            nLen = nLen - 1
        Loop
        sString = Mid(sNumber, nLen + 1)
        ' The kept prefix still ends with its separator, so the ordinal is appended directly.
        sNumber = Mid(sNumber, 1, nLen)
        Select Case sString
            Case "hundred"
                Return sNumber & "hundredth"
            Case "zero"
                Return sNumber & "zero"
            Case "one"
                Return sNumber & "first"
            Case "two"
                Return sNumber & "second"
            Case "three"
                Return sNumber & "third"
            Case "four"
                Return sNumber & "fourth"
            Case "five"
                Return sNumber & "fifth"
            Case "six"
                Return sNumber & "sixth"
            Case "seven"
                Return sNumber & "seventh"
            Case "eight"
                Return sNumber & "eighth"
            Case "nine"
                Return sNumber & "ninth"
            Case "ten"
                Return sNumber & "tenth"
            Case "eleven"
                Return sNumber & "eleventh"
            Case "twelve"
                Return sNumber & "twelfth"
            Case "thirteen"
                Return sNumber & "thirteenth"
            Case "fourteen"
                Return sNumber & "fourteenth"
            Case "fifteen"
                Return sNumber & "fifteenth"
            Case "sixteen"
                Return sNumber & "sixteenth"
            Case "seventeen"
                Return sNumber & "seventeenth"
            Case "eighteen"
                Return sNumber & "eighteenth"
            Case "nineteen"
                Return sNumber & "nineteenth"
            Case "twenty"
                Return sNumber & "twentieth"
            Case "thirty"
                Return sNumber & "thirtieth"
            Case "forty"
                Return sNumber & "fortieth"
            Case "fifty"
                Return sNumber & "fiftieth"
            Case "sixty"
                Return sNumber & "sixtieth"
            Case "seventy"
                Return sNumber & "seventieth"
            Case "eighty"
                Return sNumber & "eightieth"
            Case "ninety"
                Return sNumber & "ninetieth"
            Case "trillion"
                Return sNumber & "trillionth"
            Case "billion"
                Return sNumber & "billionth"
            Case "million"
                Return sNumber & "millionth"
            Case "thousand"
                Return sNumber & "thousandth"
            Case Else
                ' Any last word not listed above falls back to the plain cardinal.
                Return NumToString(nNumber)
        End Select

    End Function
    ''' <summary>
    ''' Formats a parsable date string as the full month name, " the" plus the ordinal day, then a
    ''' comma and the cardinal year, e.g. day 22 becomes " the twenty-second". The string is parsed
    ''' by CDate and by each DatePart call under the current culture.
    ''' </summary>
    Public Function DateToString(ByVal FromDate As String) As String

        DateToString = Format(CDate(FromDate), "MMMM") & " the" & NumToStringTh(DatePart("d", FromDate)) & "," & NumToString(DatePart("yyyy", FromDate))

    End Function
End Module
