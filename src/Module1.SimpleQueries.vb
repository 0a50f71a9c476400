Imports System.Data.Odbc          'libreria per database ODBC
Imports System.Data.SqlClient     'libreria per database SQL

Partial Module Module1

    'Variabili per gestione errori fatti passare alla funzione Trasforma

    'variabili per la connessione ai database (stringhe vuote vuol dire non attivi, "WEBSITEDB" è abbinato a DB_Connection_Server(Idx))

    'preparo stringa per generare un recordset compatibile con Data_Structure, quindi un "tabellone" che contiene queste 3 colonne: FIELD, RECORD, VALUE sia per sql sia per odbc



    Public Sub RetrieveSql_Simple(ByVal DbConnectionString As String, ByVal QuerytoRetrieve As String, ByVal XbuilderVarName As String)
        Dim TestoOriginale As String = DbConnectionString
        Dim QuerytoRetrieve_Originale As String = QuerytoRetrieve
        Dim XbuilderVarName_Originale As String = XbuilderVarName
        Dim Tx As String

        'Rimuovo eventuali apici inseriti da client
        QuerytoRetrieve = Replace(QuerytoRetrieve, Chr(34), "")
        DbConnectionString = "WEBSITEDB"

        'inizializzo variabili
        WarningError = False
        WarningErrorMessage = ""
        AsignaValor("F", "WarningError")
        AsignaValor("", "WarningErrorMessage")
        DB_Connection_Selected = 0
        'controllo se esistono codici DB_Connection_Selected (fino a 99 ammessi) da isolare con i due punti finali o elevato all'esponenziale (^) nella stringa di ricerca
        Tx = Left(QuerytoRetrieve, 3)
        If (Right(Tx, 1) = ":" Or Right(Tx, 1) = "^") And (Left(Tx, 2) >= "00" And Left(Tx, 2) <= "99") Then
            DB_Connection_Selected = CInt(Val(Left(Tx, 2))) 'la possibilità di variare la connessione in una pagina è unica e la uso solo per questo passaggio
            QuerytoRetrieve = Right(QuerytoRetrieve, Len(QuerytoRetrieve) - 3)
        Else 'metto DB_Connection_Selected a zero così come DB_Connection_Server(0) di norma contiene il web database, ma rimane a gestione nel programma
            DB_Connection_Selected = 0
            'tolgo eventuali caratteri pseudo escape residui su tutta la query, inseriti apposta per eventualmente evitare WEBSITEDB+"^"
            If Right(Tx, 1) = ":" Or Right(Tx, 1) = "^" Then
                QuerytoRetrieve = Right(QuerytoRetrieve, Len(QuerytoRetrieve) - 3)
            End If
        End If

        'controllo se siamo con il database del sito o con un database esterno
        If DbConnectionString.ToUpper().Trim() = "WEBSITEDB" Then
            DbConnectionString = DB_Connection_Server(DB_Connection_Selected)
        End If

        'se ho ricevuto un collegamento ad un database odbc chiamo la subroutine compatibile con ODBC e la lancio
        If Left(DbConnectionString, 4).ToUpper() = "DSN=" Then
            RetrieveODBC_Simple(TestoOriginale, QuerytoRetrieve_Originale, XbuilderVarName_Originale)
        Else

            'solo se è per SQLserver preparo stringa per generare un recordset compatibile con Data_Structure, quindi un "tabellone" che contiene queste 3 colonne: FIELD, RECORD, VALUE
            Rec_Structure = ValorVariable("Q_R_VAR") + "_DB_REC = {FIELDCOUNT = 0, RECORDCOUNT = 0, FIELDS = { NAME = {} },"

            'apro la connessione al database e la testo
            Dim XConnection As New SqlConnection
            Try
                AsignaValor(Left(DbConnectionString, 5) + "***", "ConnectionString") 'inserisco nel Data_expert solo la connessione SQL senza la password o altro che successivamente deve essere criptato
                XConnection.ConnectionString = DbConnectionString         'indico la Stringa di connessione ricevuta nel comando
                AsignaValor("SQL", "ConnectionType") 'inserisco nel Data_expert che si apre una connessione SQL per scopi di tracciamento nei software che possono agire in remoto
                XConnection.Open()                                        'Apro la connessione
            Catch ex As Exception
                WarningError = True
                WarningErrorMessage = ex.Message.ToString
                AsignaValor("T", "WarningError")
                AsignaValor(WarningErrorMessage, "WarningErrorMessage")
            End Try
            'se la connessione è aperta vado avanti
            If WarningError = False Then
                Dim IdxList As Long = 0
                Dim IdxField As Integer = 0
                Dim Myreaderxsql As SqlDataReader                         'se avessi dichiarato qua l'oggetto non avrei più visto il contenuto all'uscita da Try/Finally
                Dim XCommand As SqlCommand = New SqlCommand(QuerytoRetrieve, XConnection)
                Try
                    Myreaderxsql = XCommand.ExecuteReader()
                    Dim RowRead As Boolean = Myreaderxsql.Read()
                    Dim Valuefield As String = ""
                    Dim Namefield As String = ""
                    Dim Idx1 As Integer = 0
                    Dim Idx3 As Long = 0
                    Do
                        Idx3 += 1
                        Try
                            IdxField = 0
                            Dim VidxErr As Integer = 0
                            Do
                                Valuefield = ""
                                Namefield = ""
                                Try
                                    Namefield = Myreaderxsql.GetName(IdxField).ToString()
                                    Valuefield = Myreaderxsql.GetValue(IdxField).ToString() 'alcuni campi si trovano in alcune provincie come di tipo numerico, invece chiede che abbiano un nome di colonna altrimente salta la chiamata GetString
                                Catch
                                    If RowRead And IdxField < Myreaderxsql.FieldCount Then Throw
                                    If IdxField = 0 Then
                                        Idx1 = -1
                                    End If
                                    VidxErr = -1
                                Finally
                                    If VidxErr = 0 Then
                                        'inserisce nel Data Expert_structure
                                        Valuefield = Replace(Valuefield, "··[ENTER]··", vbCrLf)
                                        AsignaValor(Replace(Valuefield, Chr(34), "''"), XbuilderVarName + "." + Namefield + "[" + Idx3.ToString().Trim() + "]")
                                    End If
                                End Try
                                IdxField += 1
                            Loop Until VidxErr = -1
                        Catch
                            Idx1 = -1
                            Throw
                        Finally
                            If Not (Idx1 <> 0) Then
                                IdxList += 1
                            End If
                        End Try
                        RowRead = Myreaderxsql.Read()                               'passo al record successivo
                    Loop Until Idx1 <> 0
                    Dim tbl As DataTable = Myreaderxsql.GetSchemaTable() 'tabella proveniente db, non legata ad Expert_data
                    IdxField = 0
                    For Each row As DataRow In tbl.Rows
                        'preparazione per Rec_Structure
                        Rec_Structure += row(tbl.Columns("ColumnName")).ToString().ToUpper() + " = {},"
                        AsignaValor(row(tbl.Columns("ColumnName")).ToString(), XbuilderVarName + ".FIELDS.name[" + IdxField.ToString().Trim() + "]")
                        IdxField += 1
                    Next
                    'preparazione per Rec_Structure
                    If Right(Rec_Structure, 1) = "," Then Rec_Structure = Left(Rec_Structure, Len(Rec_Structure) - 1)
                    Rec_Structure = Rec_Structure + " }"

                    AsignaValor(IdxField.ToString(), XbuilderVarName + ".Fieldcount")
                    Myreaderxsql.Close()
                    XCommand.Dispose() 'libero risorse
                Catch ex As Exception
                    WarningError = True
                    WarningErrorMessage = ex.Message.ToString
                    AsignaValor("T", "WarningError")
                    AsignaValor(WarningErrorMessage, "WarningErrorMessage")
                End Try
                'simulo una stringa vuota di risultati, quindi inserisco solo i nomi delle colonne del query
                If IdxField = 0 Then
                    If Right(Rec_Structure, 1) = "," Then Rec_Structure = Left(Rec_Structure, Len(Rec_Structure) - 1)
                    Rec_Structure = Rec_Structure + " }"
                End If
                XConnection.Close()
                AsignaValor(IdxList.ToString(), XbuilderVarName + ".Recordcount")
            End If

            'ripristino DB_Connection_Selected a zero
            DB_Connection_Selected = 0
        End If
    End Sub
    Public Sub RetrieveODBC_Simple(ByVal DbConnectionString As String, ByVal QuerytoRetrieve As String, ByVal XbuilderVarName As String)
        Dim Tx As String

        'Rimuovo eventuali apici inseriti da client
        QuerytoRetrieve = Replace(QuerytoRetrieve, Chr(34), "")
        DbConnectionString = "WEBSITEDB"

        'inizializzo variabili
        WarningError = False
        WarningErrorMessage = ""
        AsignaValor("F", "WarningError")
        AsignaValor("", "WarningErrorMessage")
        DB_Connection_Selected = 0
        Tx = Left(QuerytoRetrieve, 3)
        If (Right(Tx, 1) = ":" Or Right(Tx, 1) = "^") And (Left(Tx, 2) >= "00" And Left(Tx, 2) <= "99") Then
            DB_Connection_Selected = CInt(Val(Left(Tx, 2))) 'la possibilità di variare la connessione in una pagina è unica e la uso solo per questo passaggio
            QuerytoRetrieve = Right(QuerytoRetrieve, Len(QuerytoRetrieve) - 3)
        Else 'metto DB_Connection_Selected a zero così come DB_Connection_Server(0) di norma contiene il web database, ma rimane a gestione nel programma
            DB_Connection_Selected = 0
            'tolgo eventuali caratteri pseudo escape residui su tutta la query, inseriti apposta per eventualmente evitare WEBSITEDB+"^"
            If Right(Tx, 1) = ":" Or Right(Tx, 1) = "^" Then
                QuerytoRetrieve = Right(QuerytoRetrieve, Len(QuerytoRetrieve) - 3)
            End If
        End If

        'controllo se siamo con il database del sito o con un database esterno
        If DbConnectionString.ToUpper().Trim() = "WEBSITEDB" Then
            DbConnectionString = DB_Connection_Server(DB_Connection_Selected)
        End If

        'preparo stringa per generare un recordset compatibile con Data_Structure, quindi un "tabellone" che contiene queste 3 colonne: FIELD, RECORD, VALUE
        Rec_Structure = ValorVariable("Q_R_VAR") + "_DB_REC = {FIELDCOUNT = 0, RECORDCOUNT = 0, FIELDS = { NAME = {} },"

        'apro la connessione al database e la testo
        Dim XConnection As New OdbcConnection
        Try
            AsignaValor(Left(DbConnectionString, 5) + "***", "ConnectionString") 'inserisco nel Data_expert solo la connessione senza la password o altro che successivamente deve essere criptato
            XConnection.ConnectionString = DbConnectionString         'indico la Stringa di connessione ricevuta nel comando
            AsignaValor("ODBC", "ConnectionType") 'inserisco nel Data_expert che si apre una connessione ODBC per scopi di tracciamento nei software che possono agire in remoto
            XConnection.Open()                                        'Apro la connessione
        Catch ex As Exception
            WarningError = True
            WarningErrorMessage = ex.Message.ToString
            AsignaValor("T", "WarningError")
            AsignaValor(WarningErrorMessage, "WarningErrorMessage")
        End Try
        'se la connessione è aperta vado avanti
        If WarningError = False Then
            Dim IdxList As Long = 0
            Dim IdxField As Integer = 0
            Dim Myreaderxodbc As OdbcDataReader
            Dim XCommand As OdbcCommand = New OdbcCommand(QuerytoRetrieve, XConnection)
            Try
                Myreaderxodbc = XCommand.ExecuteReader()
                Dim RowRead As Boolean = Myreaderxodbc.Read()
                Dim Valuefield As String = ""
                Dim Namefield As String = ""
                Dim Idx1 As Integer = 0
                Dim Idx3 As Long = 0
                Do
                    Idx3 += 1
                    Try
                        IdxField = 0
                        Dim VidxErr As Integer = 0
                        Do
                            Valuefield = ""
                            Namefield = ""
                            Try
                                Namefield = Myreaderxodbc.GetName(IdxField).ToString()
                                Valuefield = Myreaderxodbc.GetValue(IdxField).ToString() 'alcuni campi si trovano in alcune provincie come di tipo numerico, invece chiede che abbiano un nome di colonna altrimente salta la chiamata GetString
                            Catch
                                If RowRead And IdxField < Myreaderxodbc.FieldCount Then Throw
                                If IdxField = 0 Then
                                    Idx1 = -1
                                End If
                                VidxErr = -1
                            Finally
                                If VidxErr = 0 Then
                                    'inserisce nel Data Expert_structure
                                    Valuefield = Replace(Valuefield, "··[ENTER]··", vbCrLf)
                                    AsignaValor(Replace(Valuefield, Chr(34), "''"), XbuilderVarName + "." + Namefield + "[" + Idx3.ToString().Trim() + "]")
                                End If
                            End Try
                            IdxField += 1
                        Loop Until VidxErr = -1
                    Catch
                        Idx1 = -1
                        Throw
                    Finally
                        If Not (Idx1 <> 0) Then
                            IdxList += 1
                        End If
                    End Try
                    RowRead = Myreaderxodbc.Read()                               'passo al record successivo
                Loop Until Idx1 <> 0
                Dim tbl As DataTable = Myreaderxodbc.GetSchemaTable() 'tabella proveniente db, non legata ad Expert_data
                IdxField = 0
                For Each row As DataRow In tbl.Rows
                    'preparazione per Rec_Structure
                    Rec_Structure += row(tbl.Columns("ColumnName")).ToString().ToUpper() + " = {},"
                    AsignaValor(row(tbl.Columns("ColumnName")).ToString(), XbuilderVarName + ".FIELDS.name[" + IdxField.ToString().Trim() + "]")
                    IdxField += 1
                Next
                'preparazione per Rec_Structure
                If Right(Rec_Structure, 1) = "," Then Rec_Structure = Left(Rec_Structure, Len(Rec_Structure) - 1)
                Rec_Structure = Rec_Structure + " }"

                AsignaValor(IdxField.ToString(), XbuilderVarName + ".Fieldcount")
                Myreaderxodbc.Close()
                XCommand.Dispose()                                          'libero risorse
            Catch ex As Exception
                WarningError = True
                WarningErrorMessage = ex.Message.ToString
                AsignaValor("T", "WarningError")
                AsignaValor(WarningErrorMessage, "WarningErrorMessage")
            End Try
            'simulo una stringa vuota di risultati, quindi inserisco solo i nomi delle colonne del query
            If IdxField = 0 Then
                If Right(Rec_Structure, 1) = "," Then Rec_Structure = Left(Rec_Structure, Len(Rec_Structure) - 1)
                Rec_Structure = Rec_Structure + " }"
            End If
            XConnection.Close()
            AsignaValor(IdxList.ToString(), XbuilderVarName + ".Recordcount")
        End If
        'ripristino DB_Connection_Selected a zero
        DB_Connection_Selected = 0
    End Sub
    '
    Public Sub RetrieveSql_Simple_Create_List(ByVal DbConnectionString As String, ByVal QuerytoRetrieve As String, ByVal XbuilderVarName As String)
        Dim TestoOriginale As String = DbConnectionString
        Dim QuerytoRetrieve_Originale As String = QuerytoRetrieve
        Dim XbuilderVarName_Originale As String = XbuilderVarName
        Dim Tx As String

        'Rimuovo eventuali apici inseriti da client
        QuerytoRetrieve = Replace(QuerytoRetrieve, Chr(34), "")
        DbConnectionString = "WEBSITEDB"

        'inizializzo variabili
        WarningError = False
        WarningErrorMessage = ""
        AsignaValor("F", "WarningError")
        AsignaValor("", "WarningErrorMessage")
        DB_Connection_Selected = 0
        'controllo se esistono codici DB_Connection_Selected (fino a 99 ammessi) da isolare con i due punti finali o elevato all'esponenziale (^) nella stringa di ricerca
        Tx = Left(QuerytoRetrieve, 3)
        If (Right(Tx, 1) = ":" Or Right(Tx, 1) = "^") And (Left(Tx, 2) >= "00" And Left(Tx, 2) <= "99") Then
            DB_Connection_Selected = CInt(Val(Left(Tx, 2))) 'la possibilità di variare la connessione in una pagina è unica e la uso solo per questo passaggio
            QuerytoRetrieve = Right(QuerytoRetrieve, Len(QuerytoRetrieve) - 3)
        Else 'metto DB_Connection_Selected a zero così come DB_Connection_Server(0) di norma contiene il web database, ma rimane a gestione nel programma
            DB_Connection_Selected = 0
            'tolgo eventuali caratteri pseudo escape residui su tutta la query, inseriti apposta per eventualmente evitare WEBSITEDB+"^"
            If Right(Tx, 1) = ":" Or Right(Tx, 1) = "^" Then
                QuerytoRetrieve = Right(QuerytoRetrieve, Len(QuerytoRetrieve) - 3)
            End If
        End If

        'controllo se siamo con il database del sito o con un database esterno
        If DbConnectionString.ToUpper().Trim() = "WEBSITEDB" Then
            DbConnectionString = DB_Connection_Server(DB_Connection_Selected)
        End If

        'se ho ricevuto un collegamento ad un database odbc chiamo la subroutine compatibile con ODBC e la lancio
        If Left(DbConnectionString, 4).ToUpper() = "DSN=" Then
            RetrieveODBC_Simple_Create_List(TestoOriginale, QuerytoRetrieve_Originale, XbuilderVarName_Originale)
        Else

            'solo se è per SQLserver preparo stringa per generare un recordset compatibile con Data_Structure, quindi un "tabellone" che contiene queste 3 colonne: FIELD, RECORD, VALUE
            Rec_Structure = ValorVariable("Q_R_VAR") + "_DB_REC = {FIELDCOUNT = 0, RECORDCOUNT = 0, FIELDS = { NAME = {} },"

            'apro la connessione al database e la testo
            Dim XConnection As New SqlConnection
            Try
                AsignaValor(Left(DbConnectionString, 5) + "***", "ConnectionString") 'inserisco nel Data_expert solo la connessione SQL senza la password o altro che successivamente deve essere criptato
                XConnection.ConnectionString = DbConnectionString         'indico la Stringa di connessione ricevuta nel comando
                AsignaValor("SQL", "ConnectionType") 'inserisco nel Data_expert che si apre una connessione SQL per scopi di tracciamento nei software che possono agire in remoto
                XConnection.Open()                                        'Apro la connessione
            Catch ex As Exception
                WarningError = True
                WarningErrorMessage = ex.Message.ToString
                AsignaValor("T", "WarningError")
                AsignaValor(WarningErrorMessage, "WarningErrorMessage")
            End Try
            'se la connessione è aperta vado avanti
            If WarningError = False Then
                Dim IdxList As Long = 0
                Dim IdxField As Integer = 0
                Dim Myreaderxsql As SqlDataReader                         'se avessi dichiarato qua l'oggetto non avrei più visto il contenuto all'uscita da Try/Finally
                Dim XCommand As SqlCommand = New SqlCommand(QuerytoRetrieve, XConnection)
                Try
                    Myreaderxsql = XCommand.ExecuteReader()
                    Dim RowRead As Boolean = Myreaderxsql.Read()
                    Dim Valuefield As String = ""
                    Dim Namefield As String = ""
                    Dim Idx1 As Integer = 0
                    Dim Idx3 As Long = 0
                    Do
                        Idx3 += 1
                        Try
                            IdxField = 0
                            Dim VidxErr As Integer = 0
                            Do
                                Valuefield = ""
                                Namefield = ""
                                Try
                                    Namefield = Myreaderxsql.GetName(IdxField).ToString()
                                    Valuefield = Myreaderxsql.GetValue(IdxField).ToString() 'alcuni campi si trovano in alcune provincie come di tipo numerico, invece chiede che abbiano un nome di colonna altrimente salta la chiamata GetString
                                Catch
                                    If RowRead And IdxField < Myreaderxsql.FieldCount Then Throw
                                    If IdxField = 0 Then
                                        Idx1 = -1
                                    End If
                                    VidxErr = -1
                                Finally
                                    If VidxErr = 0 Then
                                        'inserisce nel Data Expert_structure
                                        Valuefield = Replace(Valuefield, "··[ENTER]··", vbCrLf)
                                        AsignaValor(Replace(Valuefield, Chr(34), "''"), XbuilderVarName + "." + Namefield + "[" + Idx3.ToString().Trim() + "]")
                                    End If
                                End Try
                                IdxField += 1
                            Loop Until VidxErr = -1
                        Catch
                            Idx1 = -1
                            Throw
                        Finally
                            If Not (Idx1 <> 0) Then
                                IdxList += 1
                            End If
                        End Try
                        RowRead = Myreaderxsql.Read()                               'passo al record successivo
                    Loop Until Idx1 <> 0
                    Dim tbl As DataTable = Myreaderxsql.GetSchemaTable() 'tabella proveniente db, non legata ad Expert_data
                    IdxField = 0
                    For Each row As DataRow In tbl.Rows
                        'preparazione per Rec_Structure
                        Rec_Structure += row(tbl.Columns("ColumnName")).ToString().ToUpper() + " = {},"
                        AsignaValor(row(tbl.Columns("ColumnName")).ToString(), XbuilderVarName + ".FIELDS.name[" + IdxField.ToString().Trim() + "]")
                        IdxField += 1
                    Next
                    'preparazione per Rec_Structure
                    If Right(Rec_Structure, 1) = "," Then Rec_Structure = Left(Rec_Structure, Len(Rec_Structure) - 1)
                    Rec_Structure = Rec_Structure + " }"

                    AsignaValor(IdxField.ToString(), XbuilderVarName + ".Fieldcount")
                    Myreaderxsql.Close()
                    XCommand.Dispose() 'libero risorse
                Catch ex As Exception
                    WarningError = True
                    WarningErrorMessage = ex.Message.ToString
                    AsignaValor("T", "WarningError")
                    AsignaValor(WarningErrorMessage, "WarningErrorMessage")
                End Try
                'simulo una stringa vuota di risultati, quindi inserisco solo i nomi delle colonne del query
                If IdxField = 0 Then
                    If Right(Rec_Structure, 1) = "," Then Rec_Structure = Left(Rec_Structure, Len(Rec_Structure) - 1)
                    Rec_Structure = Rec_Structure + " }"
                End If
                XConnection.Close()
                AsignaValor(IdxList.ToString(), XbuilderVarName + ".Recordcount")

            End If

            'ripristino DB_Connection_Selected a zero
            DB_Connection_Selected = 0
        End If
    End Sub
    Public Sub RetrieveODBC_Simple_Create_List(ByVal DbConnectionString As String, ByVal QuerytoRetrieve As String, ByVal XbuilderVarName As String)
        Dim Tx As String

        'Rimuovo eventuali apici inseriti da client
        QuerytoRetrieve = Replace(QuerytoRetrieve, Chr(34), "")
        DbConnectionString = "WEBSITEDB"

        'inizializzo variabili
        WarningError = False
        WarningErrorMessage = ""
        AsignaValor("F", "WarningError")
        AsignaValor("", "WarningErrorMessage")
        DB_Connection_Selected = 0
        Tx = Left(QuerytoRetrieve, 3)
        If (Right(Tx, 1) = ":" Or Right(Tx, 1) = "^") And (Left(Tx, 2) >= "00" And Left(Tx, 2) <= "99") Then
            DB_Connection_Selected = CInt(Val(Left(Tx, 2))) 'la possibilità di variare la connessione in una pagina è unica e la uso solo per questo passaggio
            QuerytoRetrieve = Right(QuerytoRetrieve, Len(QuerytoRetrieve) - 3)
        Else 'metto DB_Connection_Selected a zero così come DB_Connection_Server(0) di norma contiene il web database, ma rimane a gestione nel programma
            DB_Connection_Selected = 0
            'tolgo eventuali caratteri pseudo escape residui su tutta la query, inseriti apposta per eventualmente evitare WEBSITEDB+"^"
            If Right(Tx, 1) = ":" Or Right(Tx, 1) = "^" Then
                QuerytoRetrieve = Right(QuerytoRetrieve, Len(QuerytoRetrieve) - 3)
            End If
        End If

        'controllo se siamo con il database del sito o con un database esterno
        If DbConnectionString.ToUpper().Trim() = "WEBSITEDB" Then
            DbConnectionString = DB_Connection_Server(DB_Connection_Selected)
        End If

        'preparo stringa per generare un recordset compatibile con Data_Structure, quindi un "tabellone" che contiene queste 3 colonne: FIELD, RECORD, VALUE
        Rec_Structure = ValorVariable("Q_R_VAR") + "_DB_REC = {FIELDCOUNT = 0, RECORDCOUNT = 0, FIELDS = { NAME = {} },"

        'apro la connessione al database e la testo
        Dim XConnection As New OdbcConnection
        Try
            AsignaValor(Left(DbConnectionString, 5) + "***", "ConnectionString") 'inserisco nel Data_expert solo la connessione senza la password o altro che successivamente deve essere criptato
            XConnection.ConnectionString = DbConnectionString         'indico la Stringa di connessione ricevuta nel comando
            AsignaValor("ODBC", "ConnectionType") 'inserisco nel Data_expert che si apre una connessione ODBC per scopi di tracciamento nei software che possono agire in remoto
            XConnection.Open()                                        'Apro la connessione
        Catch ex As Exception
            WarningError = True
            WarningErrorMessage = ex.Message.ToString
            AsignaValor("T", "WarningError")
            AsignaValor(WarningErrorMessage, "WarningErrorMessage")
        End Try
        'se la connessione è aperta vado avanti
        If WarningError = False Then
            Dim IdxList As Long = 0
            Dim IdxField As Integer = 0
            Dim Myreaderxodbc As OdbcDataReader
            Dim XCommand As OdbcCommand = New OdbcCommand(QuerytoRetrieve, XConnection)
            Try
                Myreaderxodbc = XCommand.ExecuteReader()
                Dim RowRead As Boolean = Myreaderxodbc.Read()
                Dim Valuefield As String = ""
                Dim Namefield As String = ""
                Dim Idx1 As Integer = 0
                Dim Idx3 As Long = 0
                Do
                    Idx3 += 1
                    Try
                        IdxField = 0
                        Dim VidxErr As Integer = 0
                        Do
                            Valuefield = ""
                            Namefield = ""
                            Try
                                Namefield = Myreaderxodbc.GetName(IdxField).ToString()
                                Valuefield = Myreaderxodbc.GetValue(IdxField).ToString() 'alcuni campi si trovano in alcune provincie come di tipo numerico, invece chiede che abbiano un nome di colonna altrimente salta la chiamata GetString
                            Catch
                                If RowRead And IdxField < Myreaderxodbc.FieldCount Then Throw
                                If IdxField = 0 Then
                                    Idx1 = -1
                                End If
                                VidxErr = -1
                            Finally
                                If VidxErr = 0 Then
                                    'inserisce nel Data Expert_structure
                                    Valuefield = Replace(Valuefield, "··[ENTER]··", vbCrLf)
                                    AsignaValor(Replace(Valuefield, Chr(34), "''"), XbuilderVarName + "." + Namefield + "[" + Idx3.ToString().Trim() + "]")
                                End If
                            End Try
                            IdxField += 1
                        Loop Until VidxErr = -1
                    Catch
                        Idx1 = -1
                        Throw
                    Finally
                        If Not (Idx1 <> 0) Then
                            IdxList += 1
                        End If
                    End Try
                    RowRead = Myreaderxodbc.Read()                               'passo al record successivo
                Loop Until Idx1 <> 0
                Dim tbl As DataTable = Myreaderxodbc.GetSchemaTable() 'tabella proveniente db, non legata ad Expert_data
                IdxField = 0
                For Each row As DataRow In tbl.Rows
                    'preparazione per Rec_Structure
                    Rec_Structure += row(tbl.Columns("ColumnName")).ToString().ToUpper() + " = {},"
                    AsignaValor(row(tbl.Columns("ColumnName")).ToString(), XbuilderVarName + ".FIELDS.name[" + IdxField.ToString().Trim() + "]")
                    IdxField += 1
                Next
                'preparazione per Rec_Structure
                If Right(Rec_Structure, 1) = "," Then Rec_Structure = Left(Rec_Structure, Len(Rec_Structure) - 1)
                Rec_Structure = Rec_Structure + " }"

                AsignaValor(IdxField.ToString(), XbuilderVarName + ".Fieldcount")
                Myreaderxodbc.Close()
                XCommand.Dispose()                                          'libero risorse
            Catch ex As Exception
                WarningError = True
                WarningErrorMessage = ex.Message.ToString
                AsignaValor("T", "WarningError")
                AsignaValor(WarningErrorMessage, "WarningErrorMessage")
            End Try
            'simulo una stringa vuota di risultati, quindi inserisco solo i nomi delle colonne del query
            If IdxField = 0 Then
                If Right(Rec_Structure, 1) = "," Then Rec_Structure = Left(Rec_Structure, Len(Rec_Structure) - 1)
                Rec_Structure = Rec_Structure + " }"
            End If
            XConnection.Close()
            AsignaValor(IdxList.ToString(), XbuilderVarName + ".Recordcount")
        End If
        'ripristino DB_Connection_Selected a zero
        DB_Connection_Selected = 0
    End Sub

End Module
