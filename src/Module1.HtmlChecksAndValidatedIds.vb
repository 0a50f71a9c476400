Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Partial Module Module1
    ''' <summary>
    ''' Returns -1 as soon as a space-separated token that begins with "&lt;" is not one of the
    ''' listed tag openers, and 0 otherwise; the input is only inspected, never returned cleaned.
    ''' Tokens that do not begin with "&lt;", such as attributes and plain text, are not checked at
    ''' all. Empty or all-space input gives no tokens and returns 0. Example: "Hi
    ''' &lt;b&gt;there&lt;/b&gt;" is rewritten to "Hi &lt;b &gt;there &lt;/b &gt;", whose tokens Hi,
    ''' &lt;b, &gt;there, &lt;/b and &gt; all pass, so the result is 0; "&lt;p&gt;x" yields the
    ''' token "&lt;p" and returns -1.
    ''' </summary>
    Function CheckInvalidHTML(ByVal value As String) As Integer
        ' Repeated because one Replace pass removes only one space per bracket: "<   b" needs
        ' three passes to reach "<b", so a spaced-out opener still compares equal to a listed tag
        ' below.
        Do
            value = Replace(value, "< ", "<", , , vbTextCompare)
            If InStr(value, "< ") = 0 Then
                Exit Do
            End If
        Loop
        ' Same collapse on the closing side, so "b  >" ends as "b>" before the bracket is split
        ' off again just below.
        Do
            value = Replace(value, " >", ">", , , vbTextCompare)
            If InStr(value, " >") = 0 Then
                Exit Do
            End If
        Loop
        ' Every bracket now gets a space in front, so each opener such as "<b" becomes a token of
        ' its own while ">" starts the next token: "a<b>c" becomes "a <b >c", and "</b>" gives
        ' "</b" followed by ">".
        value = Replace(value, "<", " <")
        value = Replace(value, ">", " >")

        value = Trim(value)
        Dim err As Integer = 0
        Dim text2 As String = ""
        Dim valuebis As String
        Dim pos As Double
        text2 = ""

        ' Runs of spaces are squeezed to one so that splitting on single spaces below never yields
        ' an empty token.
        Do
            value = Replace(value, "  ", " ")
            If InStr(value, "  ") = 0 Then
                Exit Do
            End If
        Loop

        ' Consumes one token per pass: pos is the first space, the token is the trimmed text
        ' before it, and the consumed text with its space moves from value to text2. When no space
        ' is left, the remainder is the last token and value is emptied, which ends the loop.
        Do
            pos = InStr(value, " ")
            If pos <> 0 Then
                valuebis = Trim(Left(value, pos))
                If Left(Trim(valuebis), 1) = "<" Then
                    ' The token is wrapped in "·" before the search so only a whole list entry
                    ' matches: "<b" matches "·<b·" but not the start of "·<br·", and "<bx" matches
                    ' nothing. vbTextCompare lets "<B" and "<BR" pass as well.
                    If InStr(1, "·<br· ·<b· ·<i· ·<u· ·<sqot· ·</b· ·</i· ·</u·", "·" & valuebis & "·", vbTextCompare) = 0 Then
                        Return -1
                    End If
                End If
                text2 = text2 & Left(value, pos)
                value = Right(value, Len(value) - pos)
            Else
                ' The final token has no space after it because of the earlier Trim, so it arrives
                ' in this branch and gets the same list test.
                If value <> "" Then
                    valuebis = value
                    If Left(Trim(valuebis), 1) = "<" Then
                        If InStr(1, "·<br· ·<b· ·<i· ·<u· ·<sqot· ·</b· ·</i· ·</u·", "·" & valuebis & "·", vbTextCompare) = 0 Then
                            Return -1
                        End If
                    End If
                    text2 = text2 & value
                    value = ""
                Else
                    Exit Do
                End If
            End If
        Loop Until value = ""

        If text2 = "" And value <> "" Then
            valuebis = value
            If Left(Trim(valuebis), 1) = "<" Then
                If InStr(1, "·<br· ·<b· ·<i· ·<u· ·<sqot· ·</b· ·</i· ·</u·", "·" & valuebis & "·", vbTextCompare) = 0 Then
                    Return -1
                End If
            End If
            text2 = value
        End If
        Return err
    End Function
    ''' <summary>
    ''' Replaces a fixed set of typographic and symbol characters with HTML named entities, after
    ''' first expanding two markers: "~[E]~" becomes "··[ENTER]··" and "~[P]~" becomes "%". The
    ''' __SENDEMAIL command of the script interpreter removes that same "··[ENTER]··" marker from
    ''' three of its arguments. With On Error Resume Next, a statement that raises is skipped and
    ''' the function still returns the working copy.
    ''' </summary>
    Function Replace_Html_Entities(ByVal c As String) As String
        On Error Resume Next
        Dim i As Integer
        Dim html(56) As String
        Dim enti(56) As String
        c = Replace(c, "~[E]~", "··[ENTER]··")
        c = Replace(c, "~[P]~", "%")
        ' html(i) and enti(i) form pairs by index, and the loop below uses indexes 1 to 55.
        ' Chr(147) and Chr(148) are converted through the current ANSI code page instead of being
        ' written as literals, and are paired with &ldquo; and &rdquo;.
        html(1) = "‘" : enti(1) = "&lsquo;"
        html(2) = "’" : enti(2) = "&rsquo;"
        html(3) = Chr(147) : enti(3) = "&ldquo;"
        html(4) = Chr(148) : enti(4) = "&rdquo;"
        html(5) = "–" : enti(5) = "&ndash;"
        html(6) = "—" : enti(6) = "&mdash;"
        html(7) = "‘" : enti(7) = "&lsquo;"
        html(8) = "’" : enti(8) = "&rsquo;"
        html(9) = "‚" : enti(9) = "&sbquo;"
        html(10) = "„" : enti(10) = "&bdquo;"
        html(11) = "†" : enti(11) = "&dagger;"
        html(12) = "‡" : enti(12) = "&Dagger;"
        html(13) = "•" : enti(13) = "&bull;"
        html(14) = "…" : enti(14) = "&hellip;"
        html(15) = "‰" : enti(15) = "&permil;"
        html(16) = "′" : enti(16) = "&prime;"
        html(17) = "″" : enti(17) = "&Prime;"
        html(18) = "‹" : enti(18) = "&lsaquo;"
        html(19) = "›" : enti(19) = "&rsaquo;"
        html(20) = "‾" : enti(20) = "&oline;"
        html(21) = "⁄" : enti(21) = "&frasl;"
        html(22) = "€" : enti(22) = "&euro;"
        html(23) = "™" : enti(23) = "&trade;"
        html(24) = "←" : enti(24) = "&larr;"
        html(25) = "↑" : enti(25) = "&uarr;"
        html(26) = "→" : enti(26) = "&rarr;"
        html(27) = "↓" : enti(27) = "&darr;"
        html(28) = "↔" : enti(28) = "&harr;"
        html(29) = "⇐" : enti(29) = "&lArr;"
        html(30) = "⇑" : enti(30) = "&uArr;"
        html(31) = "⇒" : enti(31) = "&rArr;"
        html(32) = "⇓" : enti(32) = "&dArr;"
        html(33) = "⇔" : enti(33) = "&hArr;"
        html(34) = "−" : enti(34) = "&minus;"
        html(35) = "∗" : enti(35) = "&lowast;"
        html(36) = "∧" : enti(36) = "&and;"
        html(37) = "∨" : enti(37) = "&or;"
        html(38) = "⋅" : enti(38) = "&sdot;"
        html(39) = "◊" : enti(39) = "&loz;"
        html(40) = "♠" : enti(40) = "&spades;"
        html(41) = "♣" : enti(41) = "&clubs;"
        html(42) = "♥" : enti(42) = "&hearts;"
        html(43) = "♦" : enti(43) = "&diams;"
        html(44) = "¡" : enti(44) = "&iexcl;"
        html(45) = "¢" : enti(45) = "&cent;"
        html(46) = "£" : enti(46) = "&pound;"
        html(47) = "¤" : enti(47) = "&curren;"
        html(48) = "¥" : enti(48) = "&yen;"
        html(49) = "¦" : enti(49) = "&brvbar;"
        html(50) = "¨" : enti(50) = "&uml;"
        html(51) = "©" : enti(51) = "&copy;"
        html(52) = "ª" : enti(52) = "&ordf;"
        html(53) = "«" : enti(53) = "&laquo;"
        html(54) = "®" : enti(54) = "&reg;"
        html(55) = "¯" : enti(55) = "&macr;"
        Dim tmp As String = c
        ' Pairs are applied in index order on a working copy. Each entity consists only of "&",
        ' ASCII letters and ";", none of which appears as a source character in the table, so no
        ' later pass rewrites an earlier result: "5€ ©" ends as "5&euro; &copy;". Characters not
        ' in the table, an existing "&" among them, pass through unchanged.
        For i = 1 To 55
            tmp = Replace(tmp, html(i), enti(i))
        Next
        Replace_Html_Entities = tmp
    End Function
    ''' <summary>
    ''' Computes the id passed to AsignaValor under "cmp_validated_id" when Calculate_Validated_Id
    ''' finds a connection string starting with "DSN=". The result is the search text itself when
    ''' the search column is "id", cmp_id when SetiCom is "5", the id column of the only matching
    ''' row when SetiCom is "1", "1b" or "2", and "0" in every other case, including no match,
    ''' several matches and a database error. DB_Connection_Selected and MAIN_Db_Connection_Selected
    ''' are set from the key prefix on the way.
    ''' </summary>
    Sub Calculate_ValidatedODBC_Id()
        Dim c_Table_name As String = ""
        Dim Cmd_Query As String
        Dim Cmd As String
        Dim id As String
        Dim SetiCom As String
        Dim CSeti_TexttoSearch As String
        Dim CSeti_CmptoSearch As String
        Dim TableName As String
        Dim query_n As String

        ' The table key may start with a three-character connection prefix: two characters between
        ' "00" and "99" and then ":" or "^". "02:orders" selects connection 2 and table "orders";
        ' "xx:orders" still loses its prefix but stays on connection 0; a key with neither
        ' character in third place is used whole on connection 0. The range test compares text,
        ' not numbers.
        c_Table_name = ValorVariable("__Screen_TableName_Key")
        MAIN_Db_Connection_Selected = 0
        DB_Connection_Selected = 0
        TableName = Left(c_Table_name, 3)
        If (Right(TableName, 1) = ":" Or Right(TableName, 1) = "^") And (Left(TableName, 2) >= "00" And Left(TableName, 2) <= "99") Then
            DB_Connection_Selected = Val(Left(TableName, 2))
            c_Table_name = Right(c_Table_name, Len(c_Table_name) - 3)
        Else
            DB_Connection_Selected = 0
            If (Right(TableName, 1) = ":" Or Right(TableName, 1) = "^") Then
                c_Table_name = Right(c_Table_name, Len(c_Table_name) - 3)
            End If
        End If
        MAIN_Db_Connection_Selected = DB_Connection_Selected

        'Solving case of more than one key in the table
        Dim k As Integer = 0
        ' For a key listing several columns, such as "orders,line", only the text before the first
        ' comma is kept as the table name.
        k = InStr(c_Table_name, ",")
        If k <> 0 Then
            c_Table_name = Left(c_Table_name, k - 1)
        End If


        SetiCom = ValorVariable("SetiCom")
        CSeti_TexttoSearch = ""
        CSeti_CmptoSearch = ""
        Cmd = ""
        Cmd_Query = ""
        ' Branch order decides the result: a search column of "id", in any case, wins over
        ' everything else and uses the search text as the id without any query, or "0" when that
        ' text is empty. Only when it does not apply is SetiCom "5" with a non-empty cmp_id
        ' considered.
        If ValorVariable("CSeti_CmptoSearch").ToUpper = "ID" Then
            If ValorVariable("CSeti_TexttoSearch") <> "" Then
                AsignaValor(ValorVariable("CSeti_TexttoSearch"), "cmp_validated_id")
            Else
                AsignaValor("0", "cmp_validated_id")
            End If
        ElseIf ValorVariable("cmp_id") <> "" And SetiCom = "5" Then
            AsignaValor(ValorVariable("cmp_id"), "cmp_validated_id")
        Else
            If SetiCom = "1" Or SetiCom = "1b" Or SetiCom = "2" Then
                CSeti_TexttoSearch = ValorVariable("CSeti_TexttoSearch")
                CSeti_CmptoSearch = ValorVariable("CSeti_CmptoSearch")
                ' Defaults: an empty search column means "id", and an empty search text means "*",
                ' which selects the unfiltered queries that contain no "?" placeholder.
                If CSeti_CmptoSearch = "" Then
                    CSeti_CmptoSearch = "id"
                End If
                If CSeti_TexttoSearch = "" Then
                    CSeti_TexttoSearch = "*"
                End If
                ' SetiCom "1" and "1b" filter on equality and "2" on containment through
                ' locate(?,column)<>0. Cmd_Query counts the rows and Cmd fetches them under the
                ' same filter, so the count describes exactly what Cmd returns. Table and column
                ' names are joined into the text; only the search value goes through the
                ' placeholder.
                If SetiCom = "1" Or SetiCom = "1b" Then
                    If CSeti_TexttoSearch = "*" Then
                        Cmd = "Select * from " & c_Table_name & " order by " & CSeti_CmptoSearch
                        Cmd_Query = "Select count(*) as n from " & c_Table_name
                    Else
                        Cmd = "Select * from " & c_Table_name & " where " & CSeti_CmptoSearch & "=? order by " & CSeti_CmptoSearch
                        Cmd_Query = "Select count(*) as n from " & c_Table_name & " where " & CSeti_CmptoSearch & "=?"
                    End If
                ElseIf SetiCom = "2" Then
                    If CSeti_TexttoSearch = "*" Then
                        Cmd = "Select * from " & c_Table_name & " order by " & CSeti_CmptoSearch
                        Cmd_Query = "Select count(*) as n from " & c_Table_name
                    Else
                        Cmd = "Select * from " & c_Table_name & " where locate(?," & CSeti_CmptoSearch & ")<>0 order by " & CSeti_CmptoSearch
                        Cmd_Query = "Select count(*) as n from " & c_Table_name & " where locate(?," & CSeti_CmptoSearch & ")<>0"
                    End If
                End If

                Try
                    Dim DBCmd As New System.Data.Odbc.OdbcConnection
                    DBCmd.ConnectionString = DB_Connection_Server(DB_Connection_Selected)
                    Dim myReader As System.Data.Odbc.OdbcDataReader
                    DBCmd.Open()
                    Dim myCommand As System.Data.Odbc.OdbcCommand = New System.Data.Odbc.OdbcCommand(Cmd_Query, DBCmd)
                    ' ODBC binds parameters by position, so the "?" name given to AddWithValue is
                    ' only a label, and each query here has at most one placeholder. The value is
                    ' added only when the text is not "*", matching exactly the queries that
                    ' contain "?".
                    If CSeti_TexttoSearch <> "*" Then
                        myCommand.Parameters.AddWithValue("?", CSeti_TexttoSearch)
                    End If
                    myReader = myCommand.ExecuteReader()
                    myReader.Read()
                    ' The count is read by column name "n"; assigning the Object result to a
                    ' String relies on the Option Strict Off setting at the top of the file.
                    query_n = myReader!n
                    myReader.Close()
                    myCommand.Dispose()

                    ' An id is accepted only when exactly one row matches; zero or several matches
                    ' both give "0". Since Cmd runs only in that one-row case, its ORDER BY cannot
                    ' change which id is read. The row's "id" column is read whichever column was
                    ' searched.
                    If CDbl(query_n) = 1 Then
                        Dim myCommand2 As System.Data.Odbc.OdbcCommand = New System.Data.Odbc.OdbcCommand(Cmd, DBCmd)
                        If CSeti_TexttoSearch <> "*" Then
                            myCommand2.Parameters.AddWithValue("?", CSeti_TexttoSearch)
                        End If
                        Dim myReader2 As System.Data.Odbc.OdbcDataReader = myCommand2.ExecuteReader()
                        myReader2.Read()
                        id = myReader2!id
                        AsignaValor(id, "cmp_validated_id")
                    Else
                        AsignaValor("0", "cmp_validated_id")
                    End If
                    DBCmd.Close()
                Catch ex As Exception
                    ' Any failure while connecting or querying sets the id to "0", sets the shared
                    ' FatalError flag to -1 and leaves an HTML-formatted message in
                    ' FatalErrorMessage.
                    AsignaValor("0", "cmp_validated_id")
                    FatalError = -1
                    FatalErrorMessage = "Xbuilder Runtime Error - ScreenShow - Error Executing QuerytoLocate_Validated_Id<br><br>&nbsp;Error:<i>" & ex.Message.ToString & "</i>"
                End Try
            Else
                AsignaValor("0", "cmp_validated_id")
            End If
        End If
    End Sub
    ''' <summary>
    ''' SQL Server counterpart of Calculate_ValidatedODBC_Id using SqlClient, with two additions: a
    ''' non-empty CSeti_FindQuery replaces the table as the row source, and a non-empty
    ''' Cseti_FindQuery_Order replaces the default descending order on the search column. It parses
    ''' the connection prefix first because the provider depends on the selected connection string.
    ''' </summary>
    Sub Calculate_Validated_Id()
        Dim c_Table_name As String = ""
        Dim Cmd_Query As String
        Dim Cmd As String
        Dim id As String
        Dim SetiCom As String
        Dim CSeti_TexttoSearch As String
        Dim CSeti_CmptoSearch As String
        Dim TableName As String
        Dim query_n As String

        c_Table_name = ValorVariable("__Screen_TableName_Key")
        MAIN_Db_Connection_Selected = 0
        DB_Connection_Selected = 0
        TableName = Left(c_Table_name, 3)
        If (Right(TableName, 1) = ":" Or Right(TableName, 1) = "^") And (Left(TableName, 2) >= "00" And Left(TableName, 2) <= "99") Then
            DB_Connection_Selected = Val(Left(TableName, 2))
            c_Table_name = Right(c_Table_name, Len(c_Table_name) - 3)
        Else
            DB_Connection_Selected = 0
            If (Right(TableName, 1) = ":" Or Right(TableName, 1) = "^") Then
                c_Table_name = Right(c_Table_name, Len(c_Table_name) - 3)
            End If
        End If
        MAIN_Db_Connection_Selected = DB_Connection_Selected
        ' A connection string beginning with "DSN=", in any case, is handed to the ODBC version,
        ' which parses the table key again from the start; this Sub then returns without doing
        ' anything else.
        If Left(UCase(DB_Connection_Server(DB_Connection_Selected)), 4) = "DSN=" Then
            Calculate_ValidatedODBC_Id()
            Return
        End If
        'Solving case of more than one key in the table
        Dim k As Integer = 0
        k = InStr(c_Table_name, ",")
        If k <> 0 Then
            c_Table_name = Left(c_Table_name, k - 1)
        End If


        SetiCom = ValorVariable("SetiCom")
        CSeti_TexttoSearch = ""
        CSeti_CmptoSearch = ""
        Cmd = ""
        Cmd_Query = ""
        If ValorVariable("CSeti_CmptoSearch").ToUpper = "ID" Then
            If ValorVariable("CSeti_TexttoSearch") <> "" Then
                AsignaValor(ValorVariable("CSeti_TexttoSearch"), "cmp_validated_id")
            Else
                AsignaValor("0", "cmp_validated_id")
            End If
        ElseIf ValorVariable("cmp_id") <> "" And SetiCom = "5" Then
            AsignaValor(ValorVariable("cmp_id"), "cmp_validated_id")
        Else
            If SetiCom = "1" Or SetiCom = "1b" Or SetiCom = "2" Then
                CSeti_TexttoSearch = ValorVariable("CSeti_TexttoSearch")
                CSeti_CmptoSearch = ValorVariable("CSeti_CmptoSearch")
                If CSeti_CmptoSearch = "" Then
                    CSeti_CmptoSearch = "id"
                End If
                If CSeti_TexttoSearch = "" Then
                    CSeti_TexttoSearch = "*"
                End If
                If SetiCom = "1" Or SetiCom = "1b" Then
                    ' Four shapes per SetiCom come from two choices, whether CSeti_FindQuery is
                    ' set and whether the text is "*". With a find query the text is wrapped as a
                    ' derived table named cseti_x and the column is qualified, as in "Select
                    ' count(*) as n from (<query>) cseti_x where
                    ' cseti_x.code=@CSeti_TexttoSearch".
                    If ValorVariable("CSeti_FindQuery") = "" Then
                        If CSeti_TexttoSearch = "*" Then
                            If ValorVariable("Cseti_FindQuery_Order") <> "" Then
                                Cmd = "Select * from " & c_Table_name & " order by " & ValorVariable("Cseti_FindQuery_Order")
                                Cmd_Query = "Select count(*) as n from " & c_Table_name
                            Else
                                Cmd = "Select * from " & c_Table_name & " order by " & CSeti_CmptoSearch & " desc"
                                Cmd_Query = "Select count(*) as n from " & c_Table_name
                            End If
                        Else
                            If ValorVariable("Cseti_FindQuery_Order") <> "" Then
                                Cmd = "Select * from " & c_Table_name & " where " & CSeti_CmptoSearch & "=@CSeti_TexttoSearch order by " & ValorVariable("Cseti_FindQuery_Order")
                                Cmd_Query = "Select count(*) as n from " & c_Table_name & " where " & CSeti_CmptoSearch & "=@CSeti_TexttoSearch"
                            Else
                                Cmd = "Select * from " & c_Table_name & " where " & CSeti_CmptoSearch & "=@CSeti_TexttoSearch order by " & CSeti_CmptoSearch & " desc"
                                Cmd_Query = "Select count(*) as n from " & c_Table_name & " where " & CSeti_CmptoSearch & "=@CSeti_TexttoSearch"
                            End If
                        End If
                    Else
                        If CSeti_TexttoSearch = "*" Then
                            If ValorVariable("Cseti_FindQuery_Order") <> "" Then
                                Cmd = "Select * from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x order by " & ValorVariable("Cseti_FindQuery_Order")
                                Cmd_Query = "Select count(*) as n from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x"
                            Else
                                Cmd = "Select * from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x order by cseti_x." & CSeti_CmptoSearch & " desc"
                                Cmd_Query = "Select count(*) as n from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x"
                            End If
                        Else
                            If ValorVariable("Cseti_FindQuery_Order") <> "" Then
                                Cmd = "Select * from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x where cseti_x." & CSeti_CmptoSearch & "=@CSeti_TexttoSearch order by " & ValorVariable("Cseti_FindQuery_Order")
                                Cmd_Query = "Select count(*) as n from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x where cseti_x." & CSeti_CmptoSearch & "=@CSeti_TexttoSearch"
                            Else
                                Cmd = "Select * from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x where cseti_x." & CSeti_CmptoSearch & "=@CSeti_TexttoSearch order by cseti_x." & CSeti_CmptoSearch & " desc"
                                Cmd_Query = "Select count(*) as n from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x where cseti_x." & CSeti_CmptoSearch & "=@CSeti_TexttoSearch"
                            End If
                        End If
                    End If
                ElseIf SetiCom = "2" Then
                    ' SetiCom "2" builds the same four shapes with charindex(@CSeti_TexttoSearch,
                    ' column)<>0 as the filter, so a row counts when its column contains the text
                    ' anywhere: "ab" matches both "abc" and "cab".
                    If ValorVariable("CSeti_FindQuery") = "" Then
                        If CSeti_TexttoSearch = "*" Then
                            If ValorVariable("Cseti_FindQuery_Order") <> "" Then
                                Cmd = "Select * from " & c_Table_name & " order by " & ValorVariable("Cseti_FindQuery_Order")
                                Cmd_Query = "Select count(*) as n from " & c_Table_name
                            Else
                                Cmd = "Select * from " & c_Table_name & " order by " & CSeti_CmptoSearch & " desc"
                                Cmd_Query = "Select count(*) as n from " & c_Table_name
                            End If
                        Else
                            If ValorVariable("Cseti_FindQuery_Order") <> "" Then
                                Cmd = "Select * from " & c_Table_name & " where charindex(@CSeti_TexttoSearch," & CSeti_CmptoSearch & ")<>0 order by " & ValorVariable("Cseti_FindQuery_Order")
                                Cmd_Query = "Select count(*) as n from " & c_Table_name & " where charindex(@CSeti_TexttoSearch," & CSeti_CmptoSearch & ")<>0"
                            Else
                                Cmd = "Select * from " & c_Table_name & " where charindex(@CSeti_TexttoSearch," & CSeti_CmptoSearch & ")<>0 order by " & CSeti_CmptoSearch & " desc"
                                Cmd_Query = "Select count(*) as n from " & c_Table_name & " where charindex(@CSeti_TexttoSearch," & CSeti_CmptoSearch & ")<>0"
                            End If
                        End If
                    Else
                        If CSeti_TexttoSearch = "*" Then
                            If ValorVariable("Cseti_FindQuery_Order") <> "" Then
                                Cmd = "Select * from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x order by " & ValorVariable("Cseti_FindQuery_Order")
                                Cmd_Query = "Select count(*) as n from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x"
                            Else
                                Cmd = "Select * from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x order by cseti_x." & CSeti_CmptoSearch & " desc"
                                Cmd_Query = "Select count(*) as n from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x"
                            End If
                        Else
                            If ValorVariable("Cseti_FindQuery_Order") <> "" Then
                                Cmd = "Select * from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x where charindex(@CSeti_TexttoSearch,cseti_x." & CSeti_CmptoSearch & ")<>0 order by " & ValorVariable("Cseti_FindQuery_Order")
                                Cmd_Query = "Select count(*) as n from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x where charindex(@CSeti_TexttoSearch,cseti_x." & CSeti_CmptoSearch & ")<>0"
                            Else
                                Cmd = "Select * from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x where charindex(@CSeti_TexttoSearch,cseti_x." & CSeti_CmptoSearch & ")<>0 order by cseti_x." & CSeti_CmptoSearch & " desc"
                                Cmd_Query = "Select count(*) as n from (" & ValorVariable("CSeti_FindQuery") & ") cseti_x where charindex(@CSeti_TexttoSearch,cseti_x." & CSeti_CmptoSearch & ")<>0"
                            End If
                        End If
                    End If
                End If

                Try
                    Dim DBCmd As New SqlConnection
                    DBCmd.ConnectionString = DB_Connection_Server(DB_Connection_Selected)
                    Dim myReader As SqlDataReader
                    DBCmd.Open()
                    Dim myCommand As SqlCommand = New SqlCommand(Cmd_Query, DBCmd)
                    ' The named parameter is added for every shape, including the "*" ones whose
                    ' text does not mention it; SqlClient binds by name, so the same value serves
                    ' both the count and the row query.
                    myCommand.Parameters.AddWithValue("@CSeti_TexttoSearch", CSeti_TexttoSearch)
                    myReader = myCommand.ExecuteReader()
                    myReader.Read()
                    query_n = myReader!n
                    myReader.Close()
                    myCommand.Dispose()

                    ' As in the ODBC version, exactly one match is required; on failure the
                    ' message here additionally carries the row query and the saved find query.
                    If CDbl(query_n) = 1 Then
                        Dim myCommand2 As SqlCommand = New SqlCommand(Cmd, DBCmd)
                        myCommand2.Parameters.AddWithValue("@CSeti_TexttoSearch", CSeti_TexttoSearch)
                        Dim myReader2 As SqlDataReader = myCommand2.ExecuteReader()
                        myReader2.Read()
                        id = myReader2!id
                        AsignaValor(id, "cmp_validated_id")
                    Else
                        AsignaValor("0", "cmp_validated_id")
                    End If
                    DBCmd.Close()
                Catch ex As Exception
                    AsignaValor("0", "cmp_validated_id")
                    FatalError = -1
                    FatalErrorMessage = "Xbuilder Runtime Error - ScreenShow - Error Executing QuerytoLocate_Validated_Id<br><br>Q:<br><br>" & Cmd & "<br><br>CSeti_FindQuery_Saved:<br><br>" & ValorVariable("CSeti_FindQuery") & "<br><br>&nbsp;Error:<i>" & ex.Message.ToString & "</i>"
                End Try
            Else
                AsignaValor("0", "cmp_validated_id")
            End If
        End If
    End Sub
End Module
