Imports System.IO
Imports System.Net

Partial Module Module1

    'Function convierte numero a base nn
    Function Convert_to_any_base(ByVal number As Long, ByVal nn As Integer) As String
        ' Builds the digits by repeated division by the base, prepending each new digit to SS. For
        ' example, 300 in base 16 first emits 300 Mod 16 = 12 ("C") and continues with quotient
        ' 18. Then 18 / 16 gives quotient 1, which fits in one digit, so it emits 2 and then 1,
        ' giving "12C".
        Dim Cn As String
        Dim Q As Long, R As Long, T As Long
        Dim SS As String

        ' The base is clamped to 2..54 because Cn holds exactly 54 digit characters. Mid(Cn, d +
        ' 1, 1) therefore always addresses a character of the table.
        If nn > 54 Then
            nn = 54
        End If
        If nn < 2 Then
            nn = 2
        End If

        Cn = ""
        Cn = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ~!@#&_]|:;/*<>,={}"

        Q = number
        R = 0
        T = 0

        SS = ""
        ' Each pass either emits the lowest digit and continues with the quotient, or, once the
        ' quotient is a single digit, emits the last two digits and stops by setting Q to 0.
        Do

            '//Encuentra la division entera
            T = Int(Q / nn)

            '//routine to find individual number of the base system //
            If T <= nn - 1 Then
                Dim x As Long : x = 0
                ' The fractional part of Q / nn times nn recovers the remainder. For 255 in base
                ' 16, 255 / 16 = 15.9375, and 0.9375 * 16 = 15 gives "F"; the quotient 15 then
                ' adds another "F", giving "FF".
                x = ((Q / nn) - Int(Q / nn)) * nn          '//by multiplying with base //
                SS = Mid(Cn, x + 1, 1) & SS                '//associate alphabet to digit of base system and attach this alphabet at SS //
                SS = Mid(Cn, T + 1, 1) & SS              '//associate Quotient to alphabet //
                Q = 0
            Else
                R = Q Mod nn
                SS = Mid(Cn, R + 1, 1) & SS
                Q = T
            End If
        Loop Until Q = 0

        ' The final step always writes the quotient, even when it is zero. Input 5 in base 16
        ' yields "05" and becomes "5", and input 0 yields "00" and becomes "0". Only one leading
        ' character is removed.
        If Left(SS, 1) = "0" Then SS = Right(SS, Len(SS) - 1)

        Convert_to_any_base = SS
    End Function

    Function IsBadEmailFormat(ByVal EmailAddress As String) As String
        'Returns T or F, depending on whether the input is a valid email format or not
        Dim Rtn As String = "F"
        ' Returns "T" when System.Net.Mail.MailAddress rejects the text by throwing, and "F" when
        ' construction succeeds. "T" therefore means the format is bad. An empty string makes the
        ' constructor throw, so it also counts as bad.
        Try
            Dim m As New System.Net.Mail.MailAddress(EmailAddress)
        Catch ex As Exception
            Rtn = "T"
        End Try
        IsBadEmailFormat = Rtn
    End Function

    'Retorna el valor original, o vacío si contiene etiquetas de script
    Public Function CleanValue(ByVal Dato As String) As String
        ' With On Error Resume Next, a runtime error in a step below skips that statement and
        ' continues instead of reaching the caller.
        On Error Resume Next

        ' V keeps the untouched input. The normalising below works only on Dato for detection, so
        ' the result is either the original text unchanged or an empty string.
        Dim V As String : V = Dato
        Dim X As Long

        ' One Replace pass shrinks a run of spaces after "<" by only one space, so the loop
        ' repeats until none remain. For example, "<  SCRIPT>" becomes "< SCRIPT>" and then
        ' "<SCRIPT>".
        Do
            Dato = Replace(Dato, "< ", "<")
        Loop Until InStr(Dato, "< ") = 0

        Do
            Dato = Replace(Dato, " >", ">")
        Loop Until InStr(Dato, " >") = 0

        Do
            ' The comparison is textual, so "/ SCR" and "/ Scr" are collapsed as well, which lets
            ' the closing-tag check below see them.
            Dato = Replace(Dato, "/ scr", "/scr", 1, -1, CompareMethod.Text)
        Loop Until InStr(1, Dato, "/ scr", CompareMethod.Text) = 0

        ' Either match empties the result, in any letter case. A "/scr" on its own is enough, so
        ' text with a bare closing tag, or a path segment such as "/scripts", also comes back
        ' empty.
        X = InStr(1, Dato, "<scr", CompareMethod.Text)
        If X <> 0 Then V = ""

        X = InStr(1, Dato, "/scr", CompareMethod.Text)
        If X <> 0 Then V = ""

        CleanValue = V
    End Function

    Public Function CleanQuery(ByVal Query As String) As String
        Dim Before As String

        Do
            Before = Query
            Query = Replace(Query, "--", "")
            Query = Replace(Query, "0x", "", 1, -1, CompareMethod.Text)
            Query = Replace(Query, "/*", "")

            Query = Replace(Query, "*/", "")
            Query = Replace(Query, "CHAR(", "", 1, -1, CompareMethod.Text)
        Loop Until Query = Before

        CleanQuery = Query
    End Function

    'Function OpenURL
    Function OpenURL(ByVal Url As String) As String
        ' The shared warning flags are reset first so that, after the call, they describe only
        ' this request. The same state is passed to AsignaValor as "F"/"T" under the names
        ' "WarningError" and "WarningErrorMessage".
        WarningError = False
        WarningErrorMessage = ""

        AsignaValor("F", "WarningError")
        AsignaValor("", "WarningErrorMessage")

        Dim MyWebClient As WebRequest
        ' WebRequest.Create runs before the Try, so an exception it raises reaches the caller
        ' directly and the flags stay at "F".
        MyWebClient = WebRequest.Create(Url)

        Dim ReturnStr As String = ""

        Try
            ' A failure while sending, receiving or reading the body sets both flags with the
            ' exception message. The caller then gets an empty string.
            Dim MyWebResponse As WebResponse = MyWebClient.GetResponse()
            Dim strmReader As StreamReader = New StreamReader(MyWebResponse.GetResponseStream())
            ReturnStr = strmReader.ReadToEnd()

        Catch x As Exception
            WarningError = True
            WarningErrorMessage = "LU-C Runtime Error - OpenURL ('...') - Error Resolving URL Error=" + x.Message.ToString
            AsignaValor("T", "WarningError")
            AsignaValor(WarningErrorMessage, "WarningErrorMessage")

        End Try

        If WarningError = True Then ReturnStr = ""

        OpenURL = ReturnStr

    End Function


    '........................................................................................................................................
    'Function Process_at_Server
    '........................................................................................................................................
    'Función que abre una sesión con una URL y ejecutar, en el servidor, dicha URL
    'retornando mensajes de error
    Sub Process_at_Server(ByVal Url As String)
        WarningError = False
        WarningErrorMessage = ""

        AsignaValor("F", "WarningError")
        AsignaValor("", "WarningErrorMessage")

        Dim MyWebClient As WebRequest
        MyWebClient = WebRequest.Create(Url)
        ' WebRequest.Timeout is in milliseconds, so the server has half a second to answer before
        ' GetResponse throws and the warning flags are set.
        MyWebClient.Timeout = 500

        Dim ReturnStr As String : ReturnStr = ""

        Try
            ' The body is read to the end, but the caller learns the outcome only through
            ' WarningError and WarningErrorMessage.
            Dim MyWebResponse As WebResponse = MyWebClient.GetResponse()
            Dim strmReader As StreamReader = New StreamReader(MyWebResponse.GetResponseStream())
            ReturnStr = strmReader.ReadToEnd()

        Catch x As Exception
            WarningError = True
            WarningErrorMessage = "LU-C Runtime Error - Process_at_Server('...') - Error Resolving URL Error=" + x.Message.ToString
            AsignaValor("T", "WarningError")
            AsignaValor(WarningErrorMessage, "WarningErrorMessage")

        End Try

        If WarningError = True Then ReturnStr = ""

    End Sub


    '........................................................................................................................................
    'Function PostURL
    '........................................................................................................................................
    'Función que abre una sesión de POST con una URL y regresa los datos
    'de dicha URL. En PostData y Header debe pasarse datos conforme la tecnica de URL
    'Post: variable=valor&variable=valor...
    Function PostURL(ByVal URL As String, ByVal PostData As String, ByVal Headers As String, ByVal PostType As String) As String

        WarningError = False
        WarningErrorMessage = ""

        AsignaValor("F", "WarningError")
        AsignaValor("", "WarningErrorMessage")

        Dim rrp As String
        rrp = ""

        ' An empty PostType falls back to form-urlencoded, matching the name=value&name=value body
        ' format that callers are expected to pass in PostData.
        If PostType = "" Then PostType = "application/x-www-form-urlencoded"

        Try
            Dim P As Integer
            Dim Head As String, Value As String

            Dim MyWebClient As Object

            ' The late-bound MSXML2.ServerXMLHTTP object is opened with False as the third
            ' argument. This makes Send synchronous, so ResponseText is complete as soon as Send
            ' returns.
            MyWebClient = CreateObject("MSXML2.ServerXMLHTTP")
            MyWebClient.Open("POST", URL, False)
            MyWebClient.SetRequestHeader("Content-Type", PostType)

            Head = ""
            Value = ""
            ' Headers is split at each "&", and each piece is split at its first "=". For example,
            ' "X-A=1&X-B=a=b" sends X-A: 1 and X-B: a=b. A piece without "=" is skipped, and a
            ' trailing "&" simply ends the loop.
            If Headers <> "" Then
                Do
                    P = InStr(Headers, "&")
                    If (P) Then
                        Head = Left(Headers, P - 1)
                        ' Right with Length - P keeps the text after the separator. P is a 1-based
                        ' position, so the separator itself is dropped.
                        Headers = Right(Headers, Headers.Length - P)

                        P = InStr(Head, "=")
                        If P Then
                            Value = Right(Head, Head.Length - P)
                            Head = Left(Head, P - 1)

                            MyWebClient.SetRequestHeader(Head, Value)
                        End If
                    Else
                        Head = Headers
                        Headers = ""

                        P = InStr(Head, "=")
                        If P Then
                            Value = Right(Head, Head.Length - P)
                            Head = Left(Head, P - 1)
                            MyWebClient.SetRequestHeader(Head, Value)
                        End If
                    End If
                Loop Until Headers = ""
            End If

            MyWebClient.Send(PostData)

            ' rrp is assigned only here. Any exception before this point leaves the return value
            ' empty, besides setting the flags.
            rrp = MyWebClient.ResponseText
        Catch x As Exception
            WarningError = True
            WarningErrorMessage = "LU-C Runtime Error - PostURL ('...') - Error Resolving URL Error=" & x.Message.ToString
            AsignaValor("T", "WarningError")
            AsignaValor(WarningErrorMessage, "WarningErrorMessage")
        End Try

        PostURL = rrp

    End Function


    '........................................................................................................................................
    'Function PostURL  para cuando se va a trabajar con archivos
    '........................................................................................................................................
    'Función que arma una petición de POST con parámetros y archivos y regresa
    'el texto de dicha petición. En PostData y Header y PostFiles deben pasarse datos conforme la tecnica de URL
    'Post, pero separados por "|" en vez de "&":  variable=valor¦variable=valor...
    Function PostURL_with_Files(ByVal URL As String, ByVal PostData_SepValue As String, ByVal PostFiles_SepValue As String, ByVal Headers_SepValue As String, ByVal PostType As String) As String

        WarningError = False
        WarningErrorMessage = ""

        AsignaValor("F", "WarningError")
        AsignaValor("", "WarningErrorMessage")

        Dim rrp As String
        rrp = ""

        ' An empty PostType becomes multipart/form-data, which the file parts added below are
        ' built for.
        If (PostType = "") Then
            PostType = "multipart/form-data"
        End If

        Try

            Dim P As Integer
            Dim Head As String
            Dim Value As String


            ' Headers, parameters and files all go into this one Chilkat.HttpRequest. Nothing in
            ' this method sends it; the method only produces its text.
            Dim req As New Chilkat.HttpRequest()
            req.HttpVerb = "POST"

            'Pasa los headers a falta de unainformación de que el request es de POST
            Head = ""
            Value = ""

            ' Uses the same name=value parsing as PostURL, but with "|" between pairs. A value may
            ' therefore contain "&", but not "|".
            If (Not Headers_SepValue = "") Then
                Do
                    P = InStr(Headers_SepValue, "|")
                    If P Then
                        Head = Left(Headers_SepValue, P - 1)
                        Headers_SepValue = Right(Headers_SepValue, Headers_SepValue.Length - P)

                        P = InStr(Head, "=")
                        If P Then
                            Value = Right(Head, Head.Length - P)
                            Head = Left(Head, P - 1)

                            req.AddHeader(Head, Value)
                        End If
                    Else
                        Head = Headers_SepValue
                        Headers_SepValue = ""

                        P = InStr(Head, "=")
                        If P Then
                            Value = Right(Head, Head.Length - P)
                            Head = Left(Head, P - 1)

                            req.AddHeader(Head, Value)
                        End If
                    End If
                Loop Until Headers_SepValue = ""
            End If
            'Fin de pasar los parametros a falta de unainformación de que el request es de POST

            'Pasa los parámetros como data a postear
            If Not PostData_SepValue = "" Then
                ' Form fields use the same "|" and first-"=" splitting and are added with
                ' AddParam. Pieces without "=" are ignored.
                Do
                    P = InStr(PostData_SepValue, "|")
                    If P Then
                        Head = Left(PostData_SepValue, P - 1)
                        PostData_SepValue = Right(PostData_SepValue, PostData_SepValue.Length - P)

                        P = InStr(Head, "=")
                        If P Then
                            Value = Right(Head, Head.Length - P)
                            Head = Left(Head, P - 1)

                            req.AddParam(Head, Value)
                        End If
                    Else
                        Head = PostData_SepValue
                        PostData_SepValue = ""

                        P = InStr(Head, "=")
                        If P Then
                            Value = Right(Head, Head.Length - P)
                            Head = Left(Head, P - 1)

                            req.AddParam(Head, Value)
                        End If
                    End If
                Loop Until PostData_SepValue = ""
            End If

            'Agrega los archivos que se van a anexar
            If (Not PostFiles_SepValue = "") Then
                ' Each file entry is field=path and goes to AddFileForUpload. Any exception raised
                ' while adding it is caught below and reported through the warning flags.
                Do
                    P = InStr(PostFiles_SepValue, "|")
                    If P Then
                        Head = Left(PostFiles_SepValue, P - 1)
                        PostFiles_SepValue = Right(PostFiles_SepValue, PostFiles_SepValue.Length - P)

                        P = InStr(Head, "=")
                        If P Then
                            Value = Right(Head, Head.Length - P)
                            Head = Left(Head, P - 1)

                            req.AddFileForUpload(Head, Value)
                        End If
                    Else
                        Head = PostFiles_SepValue
                        PostFiles_SepValue = ""

                        P = InStr(Head, "=")
                        If P Then
                            Value = Right(Head, Head.Length - P)
                            Head = Left(Head, P - 1)

                            req.AddFileForUpload(Head, Value)
                        End If
                    End If
                Loop Until PostFiles_SepValue = ""
            End If
            ' The content type is set after every part has been added. GenerateRequestText then
            ' returns the assembled request, which becomes the function result.
            req.ContentType = PostType
            rrp = req.GenerateRequestText()

        Catch x As Exception
            WarningError = True
            WarningErrorMessage = "LU-C Runtime Error - PostURL_with_Files ('...') - Error Resolving URL Error=" & x.Message.ToString
            AsignaValor("T", "WarningError")
            AsignaValor(WarningErrorMessage, "WarningErrorMessage")
        End Try

        PostURL_with_Files = rrp

    End Function

    '********************************************************************************************************************
    'Función para enviar correo electrónico con adjuntos
    '
    'NOTA IMPORTANTE: los contenidos multilínea deben separarse con caracteres de retorno de carro
    '                 normalmente chr(13) o chr(10). Si no se concatena este caracter no se hace
    '                 el salto de línea en el contenido
    '*********************************************************************************************************************
    Sub SendMail(ByVal strFrom As String, ByVal strTo As String, ByVal strCC As String, ByVal strBCC As String, ByVal strSubject As String, ByVal isBodyHtml As Integer, ByVal strBody_onlyText As String, ByVal strBody_NonHtmlVersion As String, ByVal strBody_HtmlVersion As String, ByVal strAttachments As String, ByVal strSMTPServer As String, ByVal strSMTPPort As String, ByVal strSMTPSSL As Integer, ByVal strSMTPLogin As String, ByVal strSMTPPwd As String)
        ' The warning flags are cleared first; any failure in the steps below sets them again in
        ' the single Catch at the end.
        WarningError = False
        WarningErrorMessage = ""

        AsignaValor("F", "WarningError")
        AsignaValor("", "WarningErrorMessage")

        Try

            'Inicializa las dos objetos que nos van a servir para enviar el email (smtp mail agent y el correo)
            'Initializes the Email Objects, the smtp email generation object and the email object
            Dim MailMan As New CHILKATMAILLib2.ChilkatMailMan2
            Dim success As Long
            success = MailMan.UnlockComponent("CHILKAT_UNLOCK_CODE")

            'Configura los datos del servidor SMTP que se va a utilizar
            'Setup SMPT Server to be used
            MailMan.SmtpHost = strSMTPServer
            MailMan.SmtpSsl = strSMTPSSL
            ' CInt throws on a non-numeric port string. The Catch reports it through the flags,
            ' and no mail is sent.
            MailMan.SmtpPort = CInt(strSMTPPort)
            MailMan.SmtpUsername = strSMTPLogin
            MailMan.SmtpPassword = strSMTPPwd

            'Inicializa la preparación del mail
            'Set up Mail
            Dim Email As New CHILKATMAILLib2.ChilkatEmail2
            Email.subject = strSubject

            ' An isBodyHtml value of 0 uses a single plain body. Any other value attaches both a
            ' plain-text and an HTML alternative, and strBody_onlyText is ignored.
            If (isBodyHtml = 0) Then
                Email.Body = strBody_onlyText
            Else
                'Other Email Mail Reader Objectcs
                Email.AddPlainTextAlternativeBody(strBody_NonHtmlVersion)
                Email.AddHtmlAlternativeBody(strBody_HtmlVersion)
            End If

            'Agregando más de un archivo
            'adding more than 1 file
            Dim xAtt As Integer
            Dim Fic As String
            Dim Personas As String
            Dim ss As String
            Dim s2 As String

            ' Attachments are file paths separated by commas, each one trimmed. The first
            ' attachment that fails throws with Chilkat's LastErrorText, which aborts the whole
            ' send.
            If (Not strAttachments = "") Then
                Do
                    xAtt = InStr(strAttachments, ",")
                    If (xAtt) Then
                        Fic = Trim(Left(strAttachments, xAtt - 1))
                        strAttachments = Trim(Right(strAttachments, Len(strAttachments) - xAtt))
                    Else
                        Fic = strAttachments
                        strAttachments = ""
                    End If

                    Email.AddFileAttachment(Fic)
                    If Email.LastMethodSuccess <> 1 Then
                        Debug.Print(Email.LastErrorText)
                        Throw New Exception(Email.LastErrorText)
                    End If
                Loop Until strAttachments = ""
            End If

            Email.From = strFrom


            'Agrega las direcciones de correo a enviar
            Personas = Trim(strTo)
            ' Recipients are separated by commas, and each entry is either a bare address or "Name
            ' <address>". For example, "Ops <a@b>, c@d" calls AddTo("Ops ", "a@b") and then
            ' AddTo("", "c@d"). The display name keeps the space before "<".
            If (Not Personas = "") Then
                Do
                    xAtt = InStr(Personas, ",")
                    If (xAtt) Then
                        s2 = Trim(Left(Personas, xAtt - 1))
                        Personas = Trim(Right(Personas, Len(Personas) - xAtt))
                    Else
                        s2 = Personas
                        Personas = ""
                    End If

                    xAtt = InStr(s2, "<")
                    If (xAtt) Then
                        ss = Left(s2, xAtt - 1)
                        s2 = Trim(Right(s2, Len(s2) - xAtt))
                        xAtt = InStr(s2, ">")
                        ' An entry that has "<" but no closing ">" is skipped without adding any
                        ' recipient.
                        If (xAtt) Then
                            s2 = Trim(Left(s2, xAtt - 1))
                            success = Email.AddTo(ss, s2)
                        End If
                    Else
                        success = Email.AddTo("", s2)
                    End If

                Loop Until Personas = ""
            End If

            'Agrega las copias de las direcciones de correo a enviar
            Personas = Trim(strCC)
            ' Copy recipients follow exactly the same comma and angle-bracket rules as the To
            ' list.
            If (Not Personas = "") Then
                Do
                    xAtt = InStr(Personas, ",")
                    If (xAtt) Then
                        s2 = Trim(Left(Personas, xAtt - 1))
                        Personas = Trim(Right(Personas, Len(Personas) - xAtt))
                    Else
                        s2 = Personas
                        Personas = ""
                    End If

                    xAtt = InStr(s2, "<")
                    If (xAtt) Then
                        ss = Left(s2, xAtt - 1)
                        s2 = Trim(Right(s2, Len(s2) - xAtt))
                        xAtt = InStr(s2, ">")
                        If (xAtt) Then
                            s2 = Trim(Left(s2, xAtt - 1))
                            success = Email.AddCC(ss, s2)
                        End If
                    Else
                        success = Email.AddCC("", s2)
                    End If
                Loop Until Personas = ""
            End If

            'Agrega las copias ocultas de las direcciones de correo a enviar
            Personas = Trim(strBCC)
            ' Blind copies use the same parsing again, through AddBcc.
            If (Not Personas = "") Then
                Do
                    xAtt = InStr(Personas, ",")
                    If (xAtt) Then
                        s2 = Trim(Left(Personas, xAtt - 1))
                        Personas = Trim(Right(Personas, Len(Personas) - xAtt))
                    Else
                        s2 = Personas
                        Personas = ""
                    End If

                    xAtt = InStr(s2, "<")
                    If (xAtt) Then
                        ss = Left(s2, xAtt - 1)
                        s2 = Trim(Right(s2, Len(s2) - xAtt))
                        xAtt = InStr(s2, ">")
                        If (xAtt) Then
                            s2 = Trim(Left(s2, xAtt - 1))
                            success = Email.AddBcc(ss, s2)
                        End If
                    Else
                        success = Email.AddBcc("", s2)
                    End If
                Loop Until Personas = ""
            End If

            ' SendEmail must return 1; any other value throws its LastErrorText into the Catch
            ' below. CloseSmtpConnection runs only after a successful send.
            success = MailMan.SendEmail(Email)
            If Not success = 1 Then
                Debug.Print(MailMan.LastErrorText)
                Throw New Exception(MailMan.LastErrorText)
            End If

            success = MailMan.CloseSmtpConnection()

        Catch x As Exception
            ' The message prefix names SendEmail, not SendMail, so search for that text when
            ' tracing reported errors.
            WarningError = True
            WarningErrorMessage = "LU-C Runtime Error - SendEmail ('...','...',...) - Error:" + x.Message.ToString
            AsignaValor("T", "WarningError")
            AsignaValor(WarningErrorMessage, "WarningErrorMessage")
        End Try

    End Sub

    ''' <summary>
    ''' Splits the trimmed text at each occurrence of Separator_Char. Piece n is stored through
    ''' AsignaValor under the name "Name[n]", starting at 1, and the count is returned. Empty or
    ''' all-blank input stores nothing and returns 0. "a,,b" gives three elements, the middle one
    ''' empty, while "a,b," gives two.
    ''' </summary>
    Public Function Explode(ByVal Data_to_Explode As String, ByVal Separator_Char As String, ByVal Name_of_Array_to_Create As String) As Integer
        Dim PositionNumberOfSeparator_Char As Integer
        Dim Element_Counter As Integer

        Dim Temp As String = ""
        'Temporal variable that will be used to move the content before the separator char to the array that we are creating.

        PositionNumberOfSeparator_Char = 0
        Element_Counter = 0

        Data_to_Explode = Trim(Data_to_Explode)

        'Explode the string
        If Not Data_to_Explode = "" Then
            Do
                PositionNumberOfSeparator_Char = InStr(Data_to_Explode, Separator_Char)
                If (PositionNumberOfSeparator_Char) Then
                    Temp = Left(Data_to_Explode, PositionNumberOfSeparator_Char - 1)
                    ' Only the remainder is trimmed, so a piece keeps any spaces before the
                    ' separator. " a , b" stores "a " and "b". The remainder starts after the
                    ' separator's first character, so only a one-character separator is fully
                    ' removed.
                    Data_to_Explode = Trim(Right(Data_to_Explode, Len(Data_to_Explode) - PositionNumberOfSeparator_Char))
                Else
                    Temp = Data_to_Explode
                    Data_to_Explode = ""
                End If

                Element_Counter = Element_Counter + 1
                Name_of_Array_to_Create = Trim(Name_of_Array_to_Create)

                'METES EL VALOR DE LA VARIABLE AL ARRAY
                AsignaValor(Temp, Name_of_Array_to_Create & "[" & Trim(Str(Element_Counter)) & "]")
            Loop Until Data_to_Explode = ""
        End If

        'Return the number of elements that the array has
        Explode = Element_Counter
    End Function

    ''' <summary>
    ''' Works like Explode, except that every stored piece is also trimmed. " a , b" stores "a" and
    ''' "b" instead of "a " and "b".
    ''' </summary>
    Public Function Explode_Trim(ByVal Data_to_Explode As String, ByVal Separator_Char As String, ByVal Name_of_Array_to_Create As String) As Integer
        Dim PositionNumberOfSeparator_Char As Integer
        Dim Element_Counter As Integer

        Dim Temp As String = ""
        'Temporal variable that will be used to move the content before the separator char to the array that we are creating.

        PositionNumberOfSeparator_Char = 0
        Element_Counter = 0

        Data_to_Explode = Trim(Data_to_Explode)

        'Explode the string
        If Not Data_to_Explode = "" Then
            Do
                PositionNumberOfSeparator_Char = InStr(Data_to_Explode, Separator_Char)
                If (PositionNumberOfSeparator_Char) Then
                    Temp = Left(Data_to_Explode, PositionNumberOfSeparator_Char - 1)
                    Data_to_Explode = Trim(Right(Data_to_Explode, Len(Data_to_Explode) - PositionNumberOfSeparator_Char))
                Else
                    Temp = Data_to_Explode
                    Data_to_Explode = ""
                End If

                Element_Counter = Element_Counter + 1
                Name_of_Array_to_Create = Trim(Name_of_Array_to_Create)
                ' Trimming here also turns a piece of only spaces between two separators into an
                ' empty element, which still counts toward the returned total.
                AsignaValor(Trim(Temp), Name_of_Array_to_Create & "[" & Trim(Str(Element_Counter)) & "]")
            Loop Until Data_to_Explode = ""
        End If

        'Return the number of elements that the array has
        Explode_Trim = Element_Counter
    End Function

End Module
