Imports System.Timers

Partial Module Module1


#Region "Definition of Structure FormPair"
    ''' <summary>
    ''' Holds one name and value pair as two plain strings.
    ''' </summary>
    Public Structure FormPair
        Public Name As String
        Public Value As String
    End Structure
#End Region

    ''' <summary>
    ''' Looks up the named page in the Website table, checks the caller's REMOTE_ADDR against the
    ''' page's Authorized_IPs list, and passes the page's stored code to EjecutaObjeto. Under On
    ''' Error Resume Next, a failing statement moves on to the next line instead of ending the Sub.
    ''' </summary>
    Public Sub Try_to_Run(notEncrypted_Pexec As String)
        On Error Resume Next
        Dim mCod As String = ""
        Dim mQuery As String = ""

        ' Single quotes in the name are doubled so it stays inside the SQL string literal, and
        ' upper on both sides makes the match ignore case.
        mQuery = "Select Code,Authorized_IPs from Website where upper(PageName)=upper('" & Replace(notEncrypted_Pexec, "'", "''") & "')"
        RetrieveSql_Detailed("WEBSITEDB", mQuery, "REC", 0)
        If ValorVariable("REC.RECORDCOUNT") = 0 Or WarningError Then
            ' Names starting with "__" end quietly. Any other name falls back once to the page
            ' named "Error". If that page is missing too, the recursive call reaches the ERROR
            ' branch and sends a fixed message, so it cannot loop.
            If Left(notEncrypted_Pexec, 2) = "__" Then
                Exit Sub 'To skip error section below.
            ElseIf UCase(notEncrypted_Pexec) <> "ERROR" Then
                Try_to_Run("Error")
            Else
                ctSend("The Page doesn't exist or the Request has not been properly encrypted !<br><br><font size=2>There is no Error Page to Display.</font>")
            End If
            Exit Sub
        End If

        Dim zIPs As String = Trim(ValorVariable("REC.Authorized_IPs[1]"))
        Dim xIP As String = ""
        Dim yPos As Integer
        Dim IPaddressOK As Integer = 0
        Dim addrMatch As Boolean

        'Verifica ha SC (Show Source Code) flag.
        If UCase(Microsoft.VisualBasic.Right(zIPs, 3)) = ",SC" Then
            ' A trailing ",SC" sets ShowSourceCode and is cut off before the address list is
            ' parsed.
            ShowSourceCode = -1
            zIPs = Left(zIPs, Len(zIPs) - 3)
        End If

        ' "*" or an empty list admits every address. Otherwise each comma-separated entry is tried
        ' in turn. Any match sets IPaddressOK to -1, and later entries never reset it.
        If zIPs <> "*" And zIPs <> "" Then
            Do
                yPos = InStr(zIPs, ",")
                If yPos <> 0 Then
                    xIP = Trim(Left(zIPs, yPos - 1))
                    zIPs = Trim(Right(zIPs, Len(zIPs) - yPos))
                Else
                    xIP = Trim(zIPs)
                    zIPs = ""
                End If
                If xIP = "*" Then
                    IPaddressOK = -1
                Else
                    yPos = InStr(xIP, "*")
                    If yPos <> 0 Then
                        xIP = Left(xIP, yPos - 1)
                        addrMatch = False
                        addrMatch = (Left(ValorVariable("REMOTE_ADDR"), Len(xIP)) = xIP)
                        If addrMatch Then
                            IPaddressOK = -1
                        End If
                    Else 'Absolute IP (Without *).
                        addrMatch = False
                        addrMatch = (ValorVariable("REMOTE_ADDR") = xIP)
                        If addrMatch Then
                            IPaddressOK = -1
                        End If
                    End If
                End If
            Loop Until zIPs = ""
        Else
            IPaddressOK = -1
        End If
        'Not Authorized - Send error message.
        If IPaddressOK = 0 Then
            ctSend("Unauthorized Access to this page.")
        Else
            'IP address Authorized - Process Page.
            mCod = ValorVariable("REC.Code[1]")
            ' Code that begins with this 21-character marker is decrypted first. The key is the
            ' hex ASCII codes of the first 10 characters of the lowercased page name, so "Home"
            ' gives "686F6D65".
            If Left(mCod, 21) = "~~~~~~~~~~|~~~~~~~~~~" Then
                Dim mKey As String
                Dim mCharPos As Integer
                Dim notEncrypted_Pexec_code As String
                'Decrypt code
                Err.Clear()
                mKey = LCase(notEncrypted_Pexec)
                notEncrypted_Pexec_code = ""
                For mCharPos = 1 To Len(Left(mKey, 10))
                    notEncrypted_Pexec_code = notEncrypted_Pexec_code & Hex(Asc(Mid(mKey, mCharPos, 1)))
                Next
                mCod = DEncrypt_Variante(Right(mCod, Len(mCod) - 21), notEncrypted_Pexec_code)
                ' Err was cleared before the key was built, so only a failure in the key loop or
                ' in DEncrypt_Variante is seen here.
                If Err.Number <> 0 Then
                    ctSend("The Page code could not be decrypted.")
                    Exit Sub
                End If
            End If
            ' Placeholders for CR, LF, single quote and double quote become the real characters
            ' again before the code runs.
            mCod = Replace(Replace(Replace(Replace(mCod, "~~[CHAR13]~~", vbCr), "~~[CHAR10]~~", vbLf), "~~[CHAR39]~~", "'"), "~~[CHAR34]~~", """")

            EjecutaObjeto(mCod, notEncrypted_Pexec, 0)
        End If
    End Sub

#Region "Eltatix_SetTimer"
    ''' <summary>
    ''' Starts a one-shot timer, since AutoReset is False, whose interval is in milliseconds. A
    ''' nonzero GeneralTimer stores it in gTimer with General_HandleTimer as its handler. Otherwise
    ''' it goes in aTimer with HandleTimer. Either way the field's earlier object is overwritten.
    ''' </summary>
    Public Sub Luc_SetTimer(nMsecs As Double, GeneralTimer As Integer)
        If GeneralTimer <> 0 Then
            gTimer = New Timers.Timer()
            gTimer.Interval = nMsecs
            ' Hook up the Elapsed event for the timer.  
            AddHandler gTimer.Elapsed, New ElapsedEventHandler(AddressOf General_HandleTimer)
            gTimer.AutoReset = False
            gTimer.Enabled = True
        Else
            aTimer = New Timers.Timer()
            aTimer.Interval = nMsecs
            ' Hook up the Elapsed event for the timer.  
            AddHandler aTimer.Elapsed, New ElapsedEventHandler(AddressOf HandleTimer)
            aTimer.AutoReset = False
            aTimer.Enabled = True
        End If

    End Sub
#End Region

End Module
