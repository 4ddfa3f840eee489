Imports IxbeVex.MNumbers
Imports IxbeVex.MStrings
Imports IxbeVex.MSql
Imports IxbeVex.MXml
Imports IxbeVex.MDateTime

Module MSms

    ''' <summary>
    ''' Send sms
    ''' </summary>
    ''' <param name="sTo">The phone number or numbers divided by comma or semicolon</param>
    ''' <param name="sFrom">From where</param>
    ''' <param name="sMessage">The message</param>
    ''' <param name="sSmsWay">"HTTP GET" or "HTTP POST"</param>
    ''' <param name="sSmsUrl">For HTTP GET</param>
    ''' <param name="sSmsWebMethod">For HTTP POST ("SendSMS")</param>
    ''' <param name="sDbTable">The database table (if number is present in database, the where to to update SMS information)</param>
    ''' <param name="sUpdateAfterSendFullString">String which stores update directions to after sending SMS, for example, "fldMemo|<mem> SMS <dat>: <me> <sms>|fldSmsDate|{CurrentDateTime}"</param>
    ''' <param name="sUserIdOrRole">User ID or role for reading administrator information (password and so on)</param>
    ''' <param name="drForReplace">The datarow which stores data to replace expressions in the angles</param>
    Public Function SendSms(ByVal sTo As String, ByVal sFrom As String, ByVal sMessage As String,
                            ByVal sSmsProvider As String, ByVal sSmsWay As String, ByVal sSmsUrl As String,
                            ByVal sSmsWebMethod As String, ByVal sSmsLogin As String, ByVal sSmsPassword As String,
                            ByVal sDbTable As String, ByVal sPhoneField As String, ByVal sUpdateAfterSendFullString As String,
                            ByVal sUserIdOrRole As String,
                            Optional ByVal drForReplace As DataRow = Nothing) As String
        On Error Resume Next

        If Trim(sTo) = "" Then
            SendSms = "0"
            Exit Function
        End If

        Dim Params() As String, i As Integer, dtVar As DataTable
        Dim num As Integer, sSql As String, iRecordsAffected As Integer
        Dim sResult As String
        SendSms = ""
        Dim sNumbers As String = "", sMessages As String = ""

        'Заполняем значения по умолчанию - настройки СМС-провайдера.
        If sSmsProvider = "" Then
            ' Each empty argument is filled from the database setting of the same purpose, so a
            ' non-empty argument always overrides the stored value. The same pattern repeats for
            ' way, URL, web method, login and password.
            sSmsProvider = CDb.ReadDbSetting("SmsProvider", "", Nothing, Nothing, False, False, False)
        End If
        If sSmsWay = "" Then
            sSmsWay = CDb.ReadDbSetting("SmsWay", "", Nothing, Nothing, False, False, False)
        End If
        If sSmsUrl = "" Then
            sSmsUrl = CDb.ReadDbSetting("SmsUrl", "", Nothing, Nothing, False, False, False)
        End If
        If sSmsWebMethod = "" Then
            sSmsWebMethod = CDb.ReadDbSetting("SmsWebMethod", "", Nothing, Nothing, False, False, False)
        End If
        If sSmsLogin = "" Then
            sSmsLogin = CDb.ReadDbSetting("SmsLogin", "", Nothing, Nothing, False, False, False)
        End If
        If sSmsPassword = "" Then
            sSmsPassword = CDb.ReadDbSetting("SmsPassword", "", Nothing, Nothing, False, False, False)
        End If

        ' The provider is lowercased and the way uppercased so the literal comparisons below match
        ' however the values were typed in the settings.
        sSmsProvider = LCase(sSmsProvider)
        sSmsWay = UCase(sSmsWay)

        ' A semicolon marks a list of numbers. One query loads every row whose phone field is in
        ' the list, with semicolons turned into commas for the IN clause. The function then calls
        ' itself once per number. For example, "79110000000;79220000000" gives two recursive calls
        ' without semicolons, so each takes the single-number branch. Their results are discarded,
        ' and this path returns "1".
        If sTo Like "*;*" Then 'This is the condition when phone numbers are prepared to send and sending start here
            sSql = "SELECT * FROM " & sDbTable & " WHERE " & sPhoneField & " IN (" &
                   QuotesPartsForIN(Replace(sTo, ";", ",")) & ")"
            dtVar = MyOpenDataTable(sSql, "")
            Params = Split(sTo, ";")

            For i = 0 To UBound(Params)
                ' The row and search position are reset before every lookup. Under Resume Next, a
                ' number that is not found, or a lookup that raises, therefore passes Nothing
                ' instead of the previous number's row.
                drForReplace = Nothing
                num = -1
                drForReplace = IxbeVex.MDatasets.MyFind(dtVar, sPhoneField, Params(i), "", Nothing, num, False)
                SendSms(Params(i), sFrom, sMessage, sSmsProvider, sSmsWay, sSmsUrl, sSmsWebMethod, sSmsLogin,
                        sSmsPassword, sDbTable, sPhoneField, sUpdateAfterSendFullString, sUserIdOrRole, drForReplace)
            Next
            SendSms = "1"
        Else
            ' This is a string comparison, so it is true for any non-empty recipient.
            If sTo > "" Then
                'Заменяем значения, которые должны быть в подчеркнутых скобках, на значения из текущей строки.
                sTo = Trim(sTo)
                ' Only the text before a comma is used here. The semicolon branch above is the
                ' only path that splits a list into several sends.
                sTo = BeforeSubstr(sTo, ",", False, 1, True, True, False, 0)

                ' Angle-bracket placeholders in the message are filled from the row found for this
                ' number. When no row was passed, drForReplace is Nothing.
                sMessage = ReplaceSomethingInAnglesByDataTable(sMessage, Nothing, Nothing, 0, drForReplace)

                If sSmsWay = "HTTP GET" Then
                    sResult = SendSmsByHttpGet(sSmsLogin, sSmsPassword, sTo, sMessage, sFrom, sSmsUrl, , , , sSmsProvider)
                Else
                    If sSmsWay = "HTTP POST" Then
                        ' This provider takes a list of dictionaries. A single entry is built with
                        ' the phone, the current time as the send time and an empty validity
                        ' period, which are the keys SendSmsMessageByPostSms16 reads from each
                        ' element.
                        If (sSmsProvider = "sms16.ru") Then
                            'This is for sms16.ru
                            Dim abonents As Object = New ArrayList
                            ' This is a late-bound COM dictionary, and assigning through the
                            ' indexer adds each key.
                            Dim abonent As Object = CreateObject("Scripting.Dictionary", "")

                            abonent("phone") = sTo
                            abonent("time_send") = AbsDateTimeFormat(Now(), "", False, False, True, False)
                            abonent("validity_period") = ""
                            abonents.Add(abonent)

                            sResult = SendSmsMessageByPostSms16(sSmsLogin, sSmsPassword,
                                                                sFrom, sMessage, "", abonents)
                        Else
                            If (sSmsProvider = "epochtasms.ru") Then
                                Debug.Assert(LCase(sSmsProvider) = "epochtasms.ru")
                                ' The configured URL is passed here, unlike the previous provider,
                                ' which reads its own URL setting.
                                sResult = SendSmsMessageByPostEpochtasms(sSmsUrl, sSmsLogin, sSmsPassword,
                                                                         sFrom, sMessage, sTo)
                            Else
                                If sSmsProvider = "sms-assistent.by" Then
                                    Debug.Assert(Microsoft.VisualBasic.Day(Now) = 10)
                                    ' The number and message are appended to tilde-separated
                                    ' lists, and the tilde is omitted when the list is empty. For
                                    ' example, "" plus "79110000000" gives "79110000000", and a
                                    ' second number would give "79110000000~79220000000".
                                    sNumbers = IIf(sNumbers > "", sNumbers & "~", "") & sTo
                                    sMessages = IIf(sMessages > "", sMessages & "~", "") & sMessage
                                End If
                            End If
                        End If
                    End If
                End If

                ' The raw provider answer becomes the result.
                SendSms = sResult
                ' The database update runs only when a directive was given and the answer does not
                ' start with the "ОШИБКА" prefix that SendSmsMessageByPostSms16 puts on error
                ' answers.
                If sUpdateAfterSendFullString > "" And Not sResult Like "ОШИБКА*" Then
                    Dim s1, s2, sParamToUpdate As String
                    ' The directive is split on "|". s1 is the field to set, s2 is the text
                    ' between the first pair of pipes, and sParamToUpdate is the text after the
                    ' last pipe, which is the value written.
                    s1 = BeforeSubstr(sUpdateAfterSendFullString, "|", False, 1, True, True, False, 0)
                    s2 = AfterAndBeforeSubstr(sUpdateAfterSendFullString, "|", "|", True, False, False, True, 1, "")
                    sParamToUpdate = AfterSubstrRev(sUpdateAfterSendFullString, "|", False, False, False, -1, 0)

                    sSql = "UPDATE " & sDbTable & " SET " & s1 & " = TRIM("
                    ' When s2 contains "+=", the new value is appended to the existing field with
                    ' a space between them; otherwise the field is replaced. For example, with s1
                    ' "fldMemo" and "+=" present, the statement becomes "UPDATE t SET fldMemo =
                    ' TRIM(fldMemo & ' ' & value)". Here the value is whatever Surround3 produces
                    ' for that table and field.
                    If s2 Like "*+=*" Then
                        sSql = sSql & s1 & " & ' ' & " & Surround3(sParamToUpdate, sDbTable, s1) & ")"
                    Else
                        sSql = sSql & Surround3(sParamToUpdate, sDbTable, s1) & ")"
                    End If
                    ' The WHERE clause is a prefix LIKE on the bracketed phone field, so every row
                    ' whose phone starts with the number is updated. Apostrophes in the number are
                    ' doubled for the SQL literal.
                    sSql = AppendExpression(sSql, " WHERE " & Brackets(sPhoneField, "[", "]") & " LIKE '" & Replace(sTo, "'", "''") & "%'")
                    ExecSqlQuery(sSql, Nothing, Nothing, iRecordsAffected, False, "", False, "", False, False, False, "", "", False)
                End If
            End If
        End If

        Return SendSms
    End Function

    ''' <summary>
    ''' Send sms easy
    ''' </summary>
    Public Function DoSendSms(ByVal sSmsTo As String, ByVal sSmsFrom As String, ByVal sSender As String,
                              ByVal sMessage As String) As Integer
        ' Runtime errors jump to ErrHandler. The result is therefore 1 on success, 0 on failure or
        ' on an early exit, or an error number.
        On Error GoTo ErrHandler

        ' An empty recipient returns the Integer default 0 without reading any settings.
        If sSmsTo = "" Then
            Exit Function
        End If

        Dim sSmsWay, sSmsLogin, sSmsPassword, sWebMethod, sWsdlUrl As String
        Dim sServerAnswer As String = ""
        Dim bIsSendingSuccess As Boolean, bWriteInLog As Boolean, dtCurr As String, sProvider As String
        Dim sMess As String, iLine As Integer

        'Читаем настройки отправки сообщения SMS из базы данных.
        sProvider = LCase(CDb.ReadDbSetting("SmsProvider", "", Nothing, Nothing, False, False, False))
        ' Unlike SendSms, every setting comes from the database here. The URL comes from
        ' SmsWsdlUrl and is used by both the GET path and the final POST branch.
        sSmsWay = UCase(CDb.ReadDbSetting("SmsWay", "", Nothing, Nothing, False, False, False))
        sWsdlUrl = CDb.ReadDbSetting("SmsWsdlUrl", "", Nothing, Nothing, False, False, False)
        sWebMethod = CDb.ReadDbSetting("SmsWebMethod", "", Nothing, Nothing, False, False, False)
        sSmsLogin = CDb.ReadDbSetting("SmsLogin", "", Nothing, Nothing, False, False, False)
        sSmsPassword = CDb.ReadDbSetting("SmsPassword", "", Nothing, Nothing, False, False, False)
        ' Logging is off unless the SmsWriteInLog setting is present and converts to true, because
        ' the default is "0".
        bWriteInLog = CBoolPS(CDb.ReadDbSetting("SmsWriteInLog", "0", Nothing, Nothing, False, False, False))

        'Проверяем наличие номера телефона, кому отправляется SMS.
        If sSmsTo = "" Then
            MsgBox("Не задан номер телефона получателя для отправки сообщения SMS.",
                   vbExclamation, "Отправка сообщения SMS")
        End If
        ' The number is normalised to the 11-digit form. An empty result means it could not be
        ' used, so the function exits and returns 0.
        sSmsTo = CorrectPhoneForSms(sSmsTo)
        If sSmsTo = "" Then Exit Function

        'Проверяем наличие текста сообщения.
        If sMessage = "" Then
            ' This only warns, and sending continues with an empty text.
            MsgBox("Не задан текст сообщения для отправки сообщения SMS.",
                   vbExclamation, "Отправка сообщения SMS")
        End If

        'Проводим некоторые проверки.
        If sWsdlUrl = "" Then
            ' This is also only a warning, and the empty URL is still passed on.
            MsgBox("Не задан URL для выполнения метода HTTP GET. " &
                   "Необходимо указать его в форме ""SMS рассылка"".",
                   vbExclamation, "Отправка сообщения SMS")
        End If

        If bWriteInLog Then
            dtCurr = AbsDateTimeFormat(Now, "", True, False, True, False)
        End If

        '******************************* Send message by HTTP GET ******************************
        If sSmsWay = "HTTP GET" Then
            ' bShowInStatus is True here, so SendSmsByHttpGet also classifies the answer itself.
            sServerAnswer = SendSmsByHttpGet(sSmsLogin, sSmsPassword, sSmsTo, sMessage, sSmsFrom,
                                             sWsdlUrl, False, bWriteInLog, True, sProvider)

            '******************************* Send message by HTTP POST *****************************
        Else
            If sSmsWay = "HTTP POST" Then
                ' Only this provider gets the dictionary list. Every other POST provider, whatever
                ' its name, falls into the Else branch.
                If (sProvider = "sms16.ru") Then
                    Dim abonents As Object = New ArrayList
                    Dim abonent As Object = CreateObject("Scripting.Dictionary", "")

                    abonent("phone") = sSmsTo
                    abonent("time_send") = AbsDateTimeFormat(Now(), "", False, False, True, False)
                    abonent("validity_period") = ""
                    abonents.Add(abonent)

                    'This is for sms16.ru
                    sServerAnswer = SendSmsMessageByPostSms16(sSmsLogin, sSmsPassword,
                                                              sSmsFrom, sMessage, "", abonents)
                Else
                    ' Debug.Assert acts only in debug builds, so an unexpected provider still
                    ' posts through this sender.
                    Debug.Assert(sProvider = "epochtasms.ru")
                    sServerAnswer = SendSmsMessageByPostEpochtasms(sWsdlUrl, sSmsLogin, sSmsPassword,
                                                                   sSmsFrom, sMessage, sSmsTo)
                End If
            End If
        End If

        'Читаем результат отправки сообщения.
        bIsSendingSuccess = GetSendSmsResult(sServerAnswer, sProvider)
        If bWriteInLog Then
        End If

        'Проверяем, что сообщение было отправлено нормально.
        If bIsSendingSuccess Then
            Debug.Assert(True)
        Else
            ' A failed send is reported to the user only when the answer contains "error" or
            ' "invalid". Other failures, including an empty answer, stay silent and just return 0.
            If LikesAny(sServerAnswer, False, "*error*", "*invalid*") Then
                sMess = "Ответ сервис-провайдера " & sProvider & ":" & vbCr & vbCr & sServerAnswer

                MsgBox(sMess, vbInformation, "Отправка SMS")
            End If
        End If

        ' In VB, True converts to -1. MyAbs therefore turns success into 1 and failure into 0, and
        ' ParseSmsInfoAndSend checks for that 1.
        DoSendSms = MyAbs(bIsSendingSuccess)

        Exit Function
ErrHandler:
        ' The handler reports through ErrorHandler and returns Err.Number. That value is nonzero,
        ' so callers testing for 1 treat it as a failure.
        ErrorHandler("DoSendSms line " & iLine + 1, "", "", 0, "")
        DoSendSms = Err.Number
    End Function

    ''' <summary>
    ''' Builds a GET URL, either from a configured template or from the default gateway, then calls
    ''' it synchronously and returns the raw response text. It returns an empty string when there is
    ''' nothing to send or the number is unusable.
    ''' </summary>
    Public Function SendSmsByHttpGet(ByVal sSmsLogin As String, ByVal sSmsPassword As String,
                                     ByVal sSmsPhone As String, ByVal sMessage As String,
                                     ByVal sSender As String, Optional ByVal sSmsUrl As String = "",
                                     Optional ByVal bShowUrl As Boolean = False,
                                     Optional ByVal bWriteInLog As Boolean = False,
                                     Optional ByVal bShowInStatus As Boolean = False,
                                     Optional ByVal sSmsProvider As String = "") As String
        'https://gate.prostor-sms.ru/send/?
        'user=<Логин>&
        'pass=<Пароль>&
        'phone=<Номер_телефона>&
        'sender=<Отправитель>&
        'text=<Текст_cообщения>

        On Error Resume Next

        ' The function exits only when both phone and message are empty. A phone alone still goes
        ' on to normalisation below.
        If sSmsPhone = "" And sMessage = "" Then
            SendSmsByHttpGet = ""
            Exit Function
        End If

        Dim bIsSendingSuccess As Boolean, sWsdlUrl As String
        Dim sSendedMessage As String, sNow As String, sMessage2 As String

        ' The phone is normalised the same way as in DoSendSms. Normalisation here catches callers
        ' that pass a raw number.
        sSmsPhone = CorrectPhoneForSms(sSmsPhone)
        If sSmsPhone = "" Then
            SendSmsByHttpGet = ""
            Exit Function
        End If

        If bWriteInLog Then
            sNow = AbsDateTimeFormat(Now, "", True, False, True, False)
        End If

        ' This is a late-bound XMLHTTP object that is used once for the synchronous request below.
        Dim gate As Object = CreateObject("Microsoft.XMLHTTP", "") 'This is the best variant

        sMessage2 = sMessage
        ' Only the message text is URL-encoded. Login, password, phone and sender are inserted
        ' into the URL as they are.
        sMessage2 = URLEncode(sMessage2)

        Debug.Assert(EqualsAny(sSender, "ProstorSMS", "MirSMS"))

        ' The template uses the placeholders [Login], [Password], [Phone], [Sender] and [Text].
        ' CompareMethod.Text makes their case irrelevant.
        If sSmsUrl > "" Then
            sWsdlUrl = Trim(sSmsUrl)

            If StartsWith(sWsdlUrl, "'", False) Or Contains(sWsdlUrl, "' & [", False, 0) Then
                sWsdlUrl = Replace(sWsdlUrl, "[Login]", Quotes(sSmsLogin, "'", False, True, "", False), 1, -1, CompareMethod.Text)
                sWsdlUrl = Replace(sWsdlUrl, "[Password]", Quotes(sSmsPassword, "'", False, True, "", False), 1, -1, CompareMethod.Text)
                sWsdlUrl = Replace(sWsdlUrl, "[Phone]", Quotes(sSmsPhone, "'", False, True, "", False), 1, -1, CompareMethod.Text)
                sWsdlUrl = Replace(sWsdlUrl, "[Sender]", Quotes(sSender, "'", False, True, "", False), 1, -1, CompareMethod.Text)
                sWsdlUrl = Replace(sWsdlUrl, "[Text]", Quotes(sMessage2, "'", False, True, "", False), 1, -1, CompareMethod.Text)
            Else
                sWsdlUrl = Replace(sWsdlUrl, "[Login]", sSmsLogin, 1, -1, CompareMethod.Text)
                sWsdlUrl = Replace(sWsdlUrl, "[Password]", sSmsPassword, 1, -1, CompareMethod.Text)
                sWsdlUrl = Replace(sWsdlUrl, "[Phone]", sSmsPhone, 1, -1, CompareMethod.Text)
                sWsdlUrl = Replace(sWsdlUrl, "[Sender]", sSender, 1, -1, CompareMethod.Text)
                sWsdlUrl = Replace(sWsdlUrl, "[Text]", sMessage2, 1, -1, CompareMethod.Text)
            End If
            sWsdlUrl = RemoveQuotes(Replace(sWsdlUrl, "' & '", ""), False, False)
        Else
            ' Without a template, the credentials go into the user-info part of the URL. The phone
            ' is preceded by %2B, which is an encoded plus sign, because normalisation removed the
            ' plus.
            sWsdlUrl = "http://" & sSmsLogin & ":" & sSmsPassword & "@gate.prostor-sms.ru/send/?" &
                       "phone=%2B" & sSmsPhone & "&sender=" & sSender & "&text=" & sMessage2
        End If

        ' This shows the final URL, with credentials substituted, before the request is made.
        If bShowUrl Then
            MsgBox("Сейчас будет вызван URL:" & vbCr & sWsdlUrl, vbInformation, "Способ отправки 'HTTP GET'")
        End If

        ' The third argument False makes the call synchronous, so send blocks until the response
        ' text is available.
        gate.Open("GET", sWsdlUrl, False)
        gate.send()
        sSendedMessage = gate.responseText

        'Читаем результат отправки сообщения.
        If bShowInStatus Then
            bIsSendingSuccess = GetSendSmsResult(sSendedMessage, sSmsProvider)

            If bIsSendingSuccess Then
            End If
        End If

        If bShowUrl Then
        End If
        SendSmsByHttpGet = sSendedMessage
    End Function

    ''' <summary>
    ''' Normalises a phone to an 11-digit string starting with 7, or returns an empty string. For
    ''' example, "+7 (912) 345-67-89" loses its dashes and parentheses to give "+7 912 3456789". Its
    ''' first space is at position 3, so spaces are removed, giving "+79123456789". Dropping the
    ''' plus gives "79123456789", which passes the length check.
    ''' </summary>
    Public Function CorrectPhoneForSms(ByVal sPhone As String) As String
        On Error Resume Next

        Dim iSpacePos As Integer

        CorrectPhoneForSms = sPhone
        ' Only the first number is kept when several are joined by comma, semicolon or slash.
        CorrectPhoneForSms = BeforeNearestSubstr(CorrectPhoneForSms, True, ",", ";", "/")
        CorrectPhoneForSms = RemoveSubstrs(CorrectPhoneForSms, True, "-", "(", ")")

        iSpacePos = InStr(1, CorrectPhoneForSms, " ")
        ' A space after position 11 means a full number followed by extra text, so everything from
        ' that space on is dropped. For example, "79123456789 ext" becomes "79123456789". An
        ' earlier space is treated as grouping and removed.
        If iSpacePos > 11 Then
            'Проверяем, чтобы если длина номера больше 11 цифр, то обрезаем его
            CorrectPhoneForSms = Left(CorrectPhoneForSms, iSpacePos - 1)
        Else
            CorrectPhoneForSms = Replace(CorrectPhoneForSms, " ", "")
        End If

        ' If letters remain, Val keeps only the leading numeric part. For example, "3462fax"
        ' becomes "3462", which later fails the length check.
        If CorrectPhoneForSms Like "*[A-zА-я]*" Then 'If this is fax that has format "###-##-##; fax: (3462) ## 05 #5"
            CorrectPhoneForSms = Val(CorrectPhoneForSms)
        End If
        If CorrectPhoneForSms Like "+#*" Then
            CorrectPhoneForSms = Trim(Mid(CorrectPhoneForSms, 2))
        End If
        ' Trailing non-digits are removed, for example a stray dot after the last digit.
        If CorrectPhoneForSms Like "#*[!0-9]" Then
            CorrectPhoneForSms = RemoveEndNonNumbers(CorrectPhoneForSms, "", "", "", "", "", "")
        End If
        ' An 11-digit number starting with 8 gets 7 in place of the 8, so "89123456789" becomes
        ' "79123456789". A 12-digit one gets the same swap but stays 12 long and is cleared below.
        ' A 10-digit one starting with "812" gets a 7 in front, so "8123456789" becomes
        ' "78123456789".
        If CorrectPhoneForSms Like "8###*" Then
            If Len(CorrectPhoneForSms) = 11 Then
                CorrectPhoneForSms = "7" & Mid(CorrectPhoneForSms, 2)
            ElseIf Len(CorrectPhoneForSms) = 12 Then
                CorrectPhoneForSms = "7" & Mid(CorrectPhoneForSms, 2)
                Debug.Assert(Microsoft.VisualBasic.Day(Now) = 3)
            ElseIf Len(CorrectPhoneForSms) = 10 And Left(CorrectPhoneForSms, 3) = "812" Then
                CorrectPhoneForSms = "7" & CorrectPhoneForSms
            Else
                Debug.Assert(Microsoft.VisualBasic.Day(Now) = 3)
            End If
        End If
        ' Anything whose first character is not 7 at this point is rejected. For example,
        ' "9123456789" becomes empty.
        If CorrectPhoneForSms Like "[!7]###*" Then
            Debug.Assert(Microsoft.VisualBasic.Day(Now) = 3)
            CorrectPhoneForSms = ""
        End If
        ' Only exactly 11 characters are accepted. Any other length, including 12, ends as an
        ' empty string.
        If Len(CorrectPhoneForSms) = 11 Then
            Debug.Assert(True)
        Else
            Debug.Assert(Microsoft.VisualBasic.Day(Now) = 3)
            CorrectPhoneForSms = ""
        End If
    End Function

    ''' <summary>
    ''' Classifies a provider answer, and the order of tests matters. Success patterns come first:
    ''' digits ending in "=accepted" such as "12345=accepted", a JSON answer starting with code 1,
    ''' or exactly "send". Error words and an empty answer then give False. For the provider named
    ''' below, success requires a status of 1. Any other non-empty answer counts as success.
    ''' </summary>
    Public Function GetSendSmsResult(ByVal sServerAnswer As String, Optional ByVal sProvider As String = "") As Boolean
        On Error Resume Next

        Dim sCondition As String

        If sServerAnswer Like "#*#=accepted" Then
            GetSendSmsResult = True
        ElseIf StartsWith(sServerAnswer, "{""code"":1,", False) Then
            GetSendSmsResult = True
        ElseIf sServerAnswer = "send" Then
            GetSendSmsResult = True
        ElseIf LikesAny(sServerAnswer, False, "*error*", "*invalid*", "ОШИБКА*") Then
            GetSendSmsResult = False
        ElseIf sServerAnswer = "" Then
            GetSendSmsResult = False
            sServerAnswer = "no answer"
        ElseIf sProvider = "epochtasms.ru" Then
            sCondition = sServerAnswer
            sCondition = RemoveCRs(sCondition)
            ' CRs are removed and only the text after the RESPONSE tag is searched, so a status
            ' element earlier in the answer is ignored.
            sCondition = MyTrim(AfterSubstr(sCondition, "<RESPONSE>", False, 1, False, False, 1, 0), "")
            If Contains(sCondition, "<status>1</status>", False, 0) Then
                GetSendSmsResult = True
            End If
        Else
            GetSendSmsResult = True
        End If
    End Function

    ''' <summary>
    ''' Builds an XML request with a message element (sender, text, one abonent element per list
    ''' entry) and a security element (login and password as value attributes). It posts this
    ''' synchronously to the SmsPostUrl setting and parses the answer. The result is the text of the
    ''' last information element. "send" stays unchanged, any other non-empty text gets the "ОШИБКА:
    ''' " prefix, and no element gives an empty string.
    ''' </summary>
    Public Function SendSmsMessageByPostSms16(ByVal login, ByVal password, ByVal sender, ByVal text, ByVal vCard, ByVal abonents) As String
        ' отправляет СМС
        ' login - Логин пользователя
        ' password - Пароль пользователя
        ' sender - Наименование отправителя
        ' text - Текст сообщения
        ' vCard - Карточка VCard в xml (нужно кодировать base64)
        ' abonents - массив из словарей данных (будут переданны дата-треду)
        Dim phone, infos, info
        SendSmsMessageByPostSms16 = ""
        ' An empty login returns an empty string before any request is made.
        If (login = "") Then Exit Function

        'Подготовка Xml
        Dim n As String : n = ""
        Dim xml : xml = CreateObject("Microsoft.XMLDOM", "")

        'activateCardRequest
        Dim request : request = xml.createElement("request")
        Call xml.appendChild(request)

        'Message
        Dim message : message = xml.createElement("message")
        Call message.setAttribute("type", "sms")
        Call request.appendChild(message)
        Dim s_sender : s_sender = xml.createElement("sender")
        s_sender.text = sender
        Call message.appendChild(s_sender)

        Dim s_text : s_text = xml.createElement("text")
        s_text.text = text
        Call message.appendChild(s_text)

        For Each phone In abonents
            Dim abonent : abonent = xml.createElement("abonent")
            ' client_id_sms is the entry's index plus the seconds since 1970 by local time, so
            ' entries sent in the same second still differ. number_sms is the 1-based position, so
            ' the first entry gets 1.
            Call abonent.setAttribute("client_id_sms", abonents.IndexOf(phone, 0) + DateDiff("s", "01/01/1970 00:00:00", Now))
            Call abonent.setAttribute("validity_period", phone("validity_period"))
            Call abonent.setAttribute("phone", phone("phone"))
            Call abonent.setAttribute("time_send", phone("time_send"))
            Call abonent.setAttribute("number_sms", abonents.IndexOf(phone, 0) + 1)
            Call message.appendChild(abonent)
        Next

        'secure
        Dim secure : secure = xml.createElement("security")
        Call request.appendChild(secure)

        'login
        Dim l : l = xml.createElement("login")
        Call l.setAttribute("value", login)
        Call secure.appendChild(l)

        'password
        Dim p : p = xml.createElement("password")
        Call p.setAttribute("value", password)
        Call secure.appendChild(p)

        Dim xmlRoot : xmlRoot = xml.createProcessingInstruction("xml", "version=""1.0"" encoding=""utf-8""")
        ' The declaration is inserted before the first child so it precedes the request root.
        Call xml.InsertBefore(xmlRoot, xml.ChildNodes(0))

        Dim oHttpReq : oHttpReq = CreateObject("MSXML2.XMLHTTP", "")
        Call oHttpReq.Open("POST", CDb.ReadDbSetting("SmsPostUrl", "http://xml.sms16.ru/xml/"), False)
        Call oHttpReq.setRequestHeader("Content-Type", "text/xml")
        Call oHttpReq.setRequestHeader("charset", "utf-8")
        Call oHttpReq.send(xml)

        'запрос на сервер
        xml.resolveExternals = False
        Call xml.loadXML(oHttpReq.responseText)

        'Подготовка ответа
        Dim ids : ids = xml.getElementsByTagName("information")
        If (ids.Length > 0) Then
            infos = CreateObject("Scripting.Dictionary", "")
            For Each info In ids
                ' infos is keyed by id_sms, and n ends up holding the text of the last information
                ' element only.
                Call infos.Add(info.GetAttribute("id_sms"), info.text)
                n = info.text
            Next
        End If

        'вывод результата
        If (n <> "send") And (n > "") Then
            n = "ОШИБКА: " & n
        End If
        SendSmsMessageByPostSms16 = n
    End Function

    Public Function SendSmsMessageByPostEpochtasms(ByVal sUrl As String, ByVal login As String, ByVal password As String,
                                                   ByVal sender As String, ByVal text As String,
                                                   ByVal number As String) As String
        ' An empty URL returns an empty string without a request.
        If sUrl = "" Then
            SendSmsMessageByPostEpochtasms = ""
            Exit Function
        End If

        Dim sXml As String, sRes As String

        ' WinHttp is opened with async 0, so send waits for the response.
        Dim dom = CreateObject("Winhttp.Winhttprequest.5.1", "")
        Call dom.Open("POST", sUrl, 0)
        Call dom.setRequestHeader("Content-type", "application/x-www-form-urlencoded")

        sXml = "<?xml version='1.0' encoding='UTF-8'?>" & vbCrLf
        sXml = sXml & "<SMS>" & vbCrLf
        sXml = sXml & "<operations>" & vbCrLf
        sXml = sXml & "<operation>SEND</operation>" & vbCrLf
        sXml = sXml & "</operations>" & vbCrLf
        sXml = sXml & "<authentification>" & vbCrLf
        sXml = sXml & "<username>" & login & "</username>" & vbCrLf
        sXml = sXml & "<password>" & password & "</password>" & vbCrLf
        sXml = sXml & "</authentification>" & vbCrLf
        sXml = sXml & "<message>" & vbCrLf
        sXml = sXml & "<sender>" & sender & "</sender>" & vbCrLf
        ' Only the message text is XML-escaped, for example "a & b" becomes "a &amp; b". The other
        ' values are inserted as given.
        sXml = sXml & "<text>" & System.Security.SecurityElement.Escape(text) & "</text>" & vbCrLf
        sXml = sXml & "<type></type>"
        sXml = sXml & "<asender></asender>"
        sXml = sXml & "</message>" & vbCrLf
        sXml = sXml & "<numbers>" & vbCrLf
        sXml = sXml & "<number>" & number & "</number>" & vbCrLf
        sXml = sXml & "</numbers>" & vbCrLf
        sXml = sXml & "</SMS>"

        ' The whole XML document is percent-encoded and posted as the form field XML, matching the
        ' urlencoded content type set above.
        Call dom.send("XML=" & System.Uri.EscapeDataString(sXml))

        sRes = dom.responseText

        dom = Nothing

        Return sRes
    End Function

    ''' <summary>
    ''' Returns a template for the keyword format that ParseSms reads. With the defaults, this gives
    ''' "SmsTo: 79991234567", "Message: My message" and "SQL:" on separate lines, because Trim
    ''' removes the trailing space after "SQL:".
    ''' </summary>
    Public Function GetSendSmsParamsExample(Optional ByVal sRowDelim As String = vbCr,
                                            Optional ByVal sColDelim As String = ": ") As String
        On Error Resume Next

        GetSendSmsParamsExample = "SmsTo" & sColDelim & "79991234567"
        GetSendSmsParamsExample = GetSendSmsParamsExample & sRowDelim & "Message" & sColDelim & "My message"
        GetSendSmsParamsExample = GetSendSmsParamsExample & sRowDelim & "SQL" & sColDelim
        GetSendSmsParamsExample = Trim(GetSendSmsParamsExample)
    End Function

    ''' <summary>
    ''' Returns True only when DoSendSms returned 1. It accepts the keyword format "SmsTo:…
    ''' Message:… SQL:…" or a plain "number;message" or "number,message" pair.
    ''' </summary>
    Public Function ParseSmsInfoAndSend(ByVal sInfo As String, Optional ByVal dtForReplace As DataTable = Nothing,
                                        Optional ByVal sOperation As String = "",
                                        Optional ByRef dicVarsTable As Dictionary(Of String, String) = Nothing) As Boolean
        On Error Resume Next

        If sInfo = "" Then
            Exit Function
        End If

        Dim Params() As String, iRecordsAffected As Integer

        Dim sSmsTo As String = "", sMessage As String = "", sMessageForLog As String = ""
        Dim sFrom As String, sError As String, i As Integer, sDelim As String

        Dim s As String
        If sOperation = "Remind" Then
            s = "Напоминание - отправка SMS..."
        ElseIf sOperation = "Trigger" Then
            s = "Триггер - отправка SMS..."
        Else
            s = "Отправка SMS..."
        End If

        'Если есть ";", то разбираем строку, где указан номер телефона и сообщение, по отдельности
        If LikesAny(sInfo, False, "SmsTo:*") Then
            ' ParseSms fills the recipient, the message and sMessageForLog. sMessageForLog
            ' receives the SQL: part, which runs after a successful send.
            ParseSms(sInfo, sSmsTo, sMessage, sMessageForLog, dtForReplace)

            ' The sample number from GetSendSmsParamsExample aborts with a warning, returning
            ' False.
            If sSmsTo = "79991234567" Then
                MsgBox("Номер получателя 79991234567, который был задан для примера, необходимо заменить на правильный. " &
                       "Отправка отменена.",
                       vbExclamation, "Отправка SMS")
                Exit Function
            End If
            ' A recipient given as a query has its angle placeholders filled from dtForReplace and
            ' is executed, and the returned value becomes the number.
            If Contains(sSmsTo, "SELECT ", False, 0) Then
                sSmsTo = ReplaceSomethingInAngles(sSmsTo, dtForReplace, 0, "", "?", True, True, True)

                sSmsTo = ExecSqlQuery(sSmsTo, Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "", False)
                Debug.Assert(IsPhoneNumber(sSmsTo))
            ElseIf sSmsTo = "" Then
                ' With no recipient, the current user's phone from tblUsers is used. If that is
                ' empty too, the function returns False.
                sSmsTo = ExecSqlQuery("SELECT UserPhone FROM tblUsers WHERE UserName=" & Quotes(CDb.UserName, "'", False, True, "", False),
                                      Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "", False)
                If sSmsTo = "" Then
                    Exit Function
                End If
            End If
        Else
            'Приводим к одному виду все случаи, когда для отправки указано 2 номера телефона
            Debug.Assert(Microsoft.VisualBasic.Day(Now) = 29)
            ' The delimiter is whichever of ";" or "," comes first, and Split is limited to two
            ' parts so the message keeps its own punctuation. For example, "79110000000, Hi; bye"
            ' splits at the comma into "79110000000" and "Hi; bye".
            If ContainsAny(sInfo, True, ";", ",") Then
                If InStr(sInfo, ";") > 0 And (InStr(sInfo, ",") = 0 Or InStr(sInfo, ";") < InStr(sInfo, ",")) Then
                    sDelim = ";"
                ElseIf sInfo Like "*,*" Then
                    sDelim = ","
                End If

                Params = Split(sInfo, sDelim, 2)
                sSmsTo = RemoveQuotation(Trim(Params(0)))
                sMessage = RemoveQuotation(Trim(Params(1)))

                ' A first part that is not a phone number clears the recipient, which leads to the
                ' warning below.
                If Not IsPhoneNumber(sSmsTo) Then
                    sSmsTo = ""
                End If
            End If

            If sSmsTo = "" Then
                sError = "Не указано, кому отправлять SMS!" & vbCr &
                         "Переданные параметры: " & sInfo
                MsgBox(sError, vbInformation, "Отправка SMS")
            End If
        End If

        'Выполняем отправку SMS.
        If sSmsTo > "" Then
            ' The same setting serves as both the From value and the sender name.
            sFrom = CDb.ReadDbSettingWithByAdmin("SmsFrom", "")

            i = DoSendSms(sSmsTo, sFrom, sFrom, sMessage)
        End If

        ' The log SQL runs only after a successful send. Its placeholders are filled from
        ' dtForReplace after ArrangeSql.
        If sMessageForLog > "" Then
            If i = 1 Then
                sMessageForLog = ArrangeSql(sMessageForLog, False, True, True, "", "", "")
                sMessageForLog = ReplaceSomethingInAnglesByDataTable(sMessageForLog, dtForReplace, Nothing, 0, Nothing)

                ExecSqlQuery(sMessageForLog, Nothing, Nothing, iRecordsAffected, False, "", False, "", False, False, False, "", "", False)
                Debug.Assert(iRecordsAffected <> 0)
            End If
        End If

        ' i stays 0 when nothing was sent, so the result is False.
        ParseSmsInfoAndSend = i = 1
    End Function

    Public Sub ParseSms(ByVal sInfo As String, Optional ByRef sSmsTo_out As String = "",
                        Optional ByRef sMessage_out As String = "", Optional ByRef sSql_out As String = "",
                        Optional ByRef dtForReplace As DataTable = Nothing)
        On Error Resume Next

        ' The outputs are cleared first, so an empty input or an early failure under Resume Next
        ' never leaves a caller's earlier values in place.
        sSmsTo_out = ""
        sMessage_out = ""
        sSql_out = ""
        If sInfo = "" Then Exit Sub

        Dim iMessagePos As Integer, sError As String, sSql As String, sSqlReplaced As String

        Dim sAll As String = sInfo

        ' Square-bracket fields are handled first, and only when both brackets are present. Angle
        ' placeholders are then filled: from the table when one is given, otherwise through
        ' ReplaceSomethingInAngles with "?".
        If ContainsAll(sAll, "[", "]") Then
            sAll = ReplaceBracketsForAnglesEx(sAll, dtForReplace)
        End If

        If dtForReplace Is Nothing Then
            sAll = ReplaceSomethingInAngles(sAll, dtForReplace, 0, "", "?", True, True, True)
        Else
            sAll = ReplaceSomethingInAnglesByDataTable(sAll, dtForReplace, Nothing, 0, Nothing)
        End If

        ' Inline "(SELECT" subqueries are replaced with their values before the keywords are
        ' searched.
        If Contains(sAll, "(SELECT ", False, 0) Then
            sAll = ReplaceSubqueriesWithValues(sAll, "", "", 0)
        End If

        sAll = ChangeDateFormatsInText(sAll, "dd.MM.yyyy")

        If Contains(sAll, "SmsTo:", False, 0) Then
            ' The recipient is the text after "SmsTo:", with a leading "=" removed.
            sSmsTo_out = RemoveStartSubstr(Trim(AfterSubstr(sAll, "SmsTo:", False, 1, False, False, 1, 0)), "=", False, False)
        End If

        If sSmsTo_out > "" Then
            ' The recipient ends before the nearest "Message:" or "SMS:", or otherwise before the
            ' first CR or space. For example, "79110000000 Message: Hi" finds "Message:" at 13,
            ' keeps the first 12 characters and trims them to "79110000000".
            iMessagePos = GetNearestSubstrIn(sSmsTo_out, False, "Message:", "SMS:")
            If iMessagePos > 0 Then
                sSmsTo_out = MyTrim(Left(sSmsTo_out, iMessagePos - 1), "")
            Else
                sSmsTo_out = MyTrim(BeforeAnySubstr(sSmsTo_out, True, vbCr, " "), "")
            End If

            sSmsTo_out = RemoveEndSubstrs(Trim(sSmsTo_out), True, ",")

            ' A query recipient has surrounding apostrophes stripped, its placeholders filled and
            ' the query executed. A result that is not a phone number triggers a warning but is
            ' still returned.
            If Contains(sSmsTo_out, "SELECT ", False, 0) Then
                sSql = sSmsTo_out
                If StartsWithApostrophe(sSql) Then
                    sSql = Mid(sSql, 2)
                    sSql = RemoveEndSubstr(sSql, "'", False, True)
                End If
                sSqlReplaced = ReplaceSomethingInAnglesByDataTable(sSql, dtForReplace, Nothing, 0, Nothing)
                sSmsTo_out = ExecSqlQuery(sSqlReplaced, Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "", False)
                Debug.Assert(sSmsTo_out > "" Or Microsoft.VisualBasic.Day(Now) = 22)

                If Not IsPhoneNumber(sSmsTo_out) Then
                    sError = "Выражение " & sSql & " не вернуло правильный номер телефона для отправки SMS!"
                    MsgBox(sError, vbExclamation, "Отправка SMS")
                End If
            End If

            ' A leading "=", a trailing "," and quotes are removed, so forms like
            ' "SmsTo:=79110000000," still yield the bare number.
            sSmsTo_out = RemoveStartAndEndSubstrs(sSmsTo_out, "=", ",", False)
            sSmsTo_out = RemoveQuotes(sSmsTo_out, False, False)
        End If

        ' "Message:" takes precedence over "SMS:". The text is then cut before "SQL:" and its
        ' dates, quotes and a leading "=" are cleaned.
        If Contains(sAll, "Message:", False, 0) Then
            sMessage_out = Trim(AfterSubstr(sAll, "Message:", False, 1, False, False, 1, 0))
        ElseIf Contains(sAll, "SMS:", False, 0) Then
            sMessage_out = Trim(AfterSubstr(sAll, "SMS:", False, 1, False, False, 1, 0))
        End If

        sMessage_out = BeforeSubstrRev(sMessage_out, "SQL:", True, False)
        sMessage_out = ChangeDateFormatsInText(sMessage_out, "dd.MM.yyyy")
        sMessage_out = RemoveAllQuotes(sMessage_out, True, True)

        sMessage_out = RemoveStartSubstr(sMessage_out, "=", False, False)
        sMessage_out = RemoveStartAndEndSubstrs(sMessage_out, "=", ",", False)

        If Contains(sAll, "SQL:", False, 0) Then
            ' The SQL part runs only to the first CR, so text on later lines is not part of it.
            sSql_out = Trim(AfterSubstr(sAll, "SQL:", False, 1, False, False, 1, 0))

            If sSql_out > "" Then
                sSql_out = BeforeSubstr(sSql_out, vbCr, False, 1, True, True, False, 0)
            End If
        End If

        ' A final trim is applied, so callers can compare the outputs with "" directly.
        sSmsTo_out = MyTrim(sSmsTo_out, "")
        sMessage_out = MyTrim(sMessage_out, "")
        sSql_out = MyTrim(sSql_out, "")
    End Sub
End Module
