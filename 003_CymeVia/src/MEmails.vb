Imports System.Web.HttpContext
Imports IxbeVex

''' <summary>
''' Sends application emails over SMTP, either from labelled free-form text or from a stored
''' template applied to the rows of a query. ParseEmailInfoAndSend is the entry point. For labelled
''' text it calls ParseEmail to split out the recipient, subject, body, attachment and an after-send
''' SQL, and loads SMTP settings from tblEmailAccounts. For TemplateID/ForAll/InTable/Filter text it
''' loads the template and fills each mail from a row, resolving attachments through
''' ProcesssAttachment. Every mail goes through SendEmail, which fills missing SMTP settings from
''' database settings, calls itself once per address of a semicolon list, fills [Field] placeholders
''' through ReplaceFieldsWithValues and records the last recipient in the session. Results are
''' strings, not exceptions: callers count a result whose part before '|' is 1 as success and a
''' result starting with ОШИБКА as an error.
''' </summary>
Module MEmails

    ''' <summary>
    ''' Send email through SMTP 
    ''' </summary>
    ''' <param name="sTo">Destination email</param>
    ''' <param name="sFrom">Sender email</param>
    ''' <param name="sSender">Replyto Email</param>
    ''' <param name="sSubject">Subject</param>
    ''' <param name="sBody">Email body</param>
    ''' <param name="sAttachment">attachments separated by |</param>
    ''' <param name="sSmtpServer">SMTP server</param>
    ''' <param name="sSmtpServerLogin">SMTP user login</param>
    ''' <param name="sSmtpServerPassword">SMTP user password</param>
    ''' <returns>"1|Email sent to: ..." in case of success ("1" for a list of addresses)</returns>
    Public Function SendEmail(ByVal sTo As String, ByVal sFrom As String, ByVal sSender As String, ByVal sSubject As String, _
                        ByVal sBody As String, Optional ByVal sAttachment As String = "", Optional ByVal sSmtpServer As String = "", _
                        Optional ByVal sSmtpServerLogin As String = "", Optional ByVal sSmtpServerPassword As String = "", _
                        Optional ByVal iSmtpServerPort As Integer = 0, Optional ByVal sSmtpServerSSL As String = "", _
                        Optional ByVal sProxyServer As String = "", Optional ByVal sFormat As String = "", Optional ByVal sCharset As String = "", _
                        Optional ByVal sDbTable As String = "", Optional ByVal sEmailField As String = "", _
                        Optional ByVal sUpdateAfterSendFullString As String = "", Optional ByVal sUserIdOrRole As String = "", _
                        Optional ByVal bBccToAdmin As Boolean = False) As String


        Dim arrTmpLst() As String, i As Integer, iAffected As Integer, sEmailFrom As String
        Dim sUpdateAfterSendOperation, sUpdateAfterSendFieldname, sUpdateAfterSendValue As String
        Dim sUpdateSql As String, sItemResult As String

        ' A blank recipient returns "0" without reading any settings. Otherwise the result starts
        ' empty, so the list branch below can tell whether any item reported an error.
        If Trim(sTo) = "" Then
            SendEmail = "0"
            Exit Function
        Else
            SendEmail = ""
        End If

        ' Each SMTP parameter left at its default is read from the database settings, so an
        ' explicit argument always wins. When no setting exists, SSL falls back to "0" and the
        ' port to 25.
        If sSmtpServer = "" Then sSmtpServer = CDb.ReadDbSetting("SmtpServer")
        If sSmtpServerLogin = "" Then sSmtpServerLogin = CDb.ReadDbSetting("SmtpServerLogin")
        If sSmtpServerPassword = "" Then sSmtpServerPassword = CDb.ReadDbSetting("SmtpServerPassword")
        If sSmtpServerSSL = "" Then sSmtpServerSSL = CDb.ReadDbSetting("SmtpServerSSL", "0")
        If iSmtpServerPort = 0 Then iSmtpServerPort = CDb.ReadDbSetting("SmtpServerPort", "25")
        ' When CBoolPS reads the SSL value as true, port 25 is rejected before any mail is
        ' attempted. For example, SSL "1" with no port argument and no stored port resolves to 25
        ' and returns this error.
        If CBoolPS(sSmtpServerSSL) = True Then
            If iSmtpServerPort = 25 Then
                SendEmail = "ОШИБКА SendMail: Incorrect Port when using SSL. It mustn't be 25"
                Exit Function
            End If
        End If
        If sProxyServer = "" Then sProxyServer = CDb.ReadDbSetting("ProxyServer")

        ' ЕСЛИ Логин на сервере задан как Емейл!
        If Contains(sSmtpServerLogin, "@") Then
            ' то заменяем адрес отправителя на этот Емейл
            If sFrom = "" Or sSender = "" Or sSender <> sSmtpServerLogin Then
                ' A login containing @ becomes both sender and reply-to, unless a non-empty From
                ' was given together with a reply-to equal to that login. This keeps the visible
                ' sender the same as the account the server authenticates.
                sFrom = sSmtpServerLogin
                sSender = sSmtpServerLogin
            End If
            ' This runs after the login was copied into From and reply-to, so only the
            ' authentication name is shortened here.
            If sSmtpServerLogin = "mailer@mail.example" Then sSmtpServerLogin = "mailer"
        End If

        ' A value containing ';' is a list. Each trimmed item is sent by a recursive call with the
        ' same arguments except an empty reply-to, so each address gets its own placeholder
        ' filling and its own after-send update.
        If sTo Like "*;*" Then
            ' Проверяем, не список ли адресов? Если да - делаем массив
            arrTmpLst = Split(sTo, ";")
            For i = 0 To UBound(arrTmpLst)
                ' Ф-ция повторяется многократно для каждого адреса в массиве
                sItemResult = SendEmail(Trim(arrTmpLst(i)), sFrom, "", sSubject, sBody, sAttachment, sSmtpServer, sSmtpServerLogin, _
                sSmtpServerPassword, iSmtpServerPort, sSmtpServerSSL, sProxyServer, sFormat, sCharset, sDbTable, sEmailField, _
                sUpdateAfterSendFullString, sUserIdOrRole, bBccToAdmin)
                ' Only error results overwrite the result. If the 2nd and 3rd of three items fail,
                ' the 3rd error is returned. The empty item after a trailing ';' comes back as "0"
                ' and is ignored.
                If sItemResult Like "ОШИБКА*" Then SendEmail = sItemResult
            Next
            ' When no item failed, the list reports plain "1" rather than a per-address message.
            If SendEmail = "" Then SendEmail = "1"

        ElseIf sTo Like "*@*" And Not sTo Like "*_" Then
            ' если не список - то единичный адрес

            sTo = Trim(sTo)
            ' A single address must contain @ and must not end with an underscore; any other value
            ' falls through with an empty result. Only the text before a comma is kept as the
            ' recipient.
            sTo = BeforeSubstr(sTo, ",")
            sEmailFrom = Trim(BeforeSubstr(sFrom, "<"))  ' Может быть (Admin <admin@admin.com>). Надо вычленить чистый адрес admin@admin.com

            ' Subject and body are filled for this recipient only. A [Name] is replaced by a
            ' global constant, or else by that column of sDbTable on the row whose sEmailField
            ' matches this address.
            sSubject = ReplaceFieldsWithValues(sSubject, sDbTable, sEmailField, sTo)
            sBody = ReplaceFieldsWithValues(sBody, sDbTable, sEmailField, sTo)

            ' The session values are written before delivery, so they are set even when the send
            ' then fails.
            Current.Session("LastEmailSentTo") = sTo
            Current.Session("LastEmailSentTime") = Now

            ' Delivery is delegated to IxbeVex.MEmails.SendMail with an empty reply-to, and its
            ' result string becomes this function's result.
            SendEmail = IxbeVex.MEmails.SendMail(sTo, sFrom, "", sSubject, sBody, sAttachment, sSmtpServer, sSmtpServerLogin, sSmtpServerPassword, iSmtpServerPort,
            sSmtpServerSSL, sProxyServer, sFormat, sCharset, bBccToAdmin)

            ' sUpdateAfterSendFullString is field|operation|value and is applied only after a
            ' non-error send. For example, "Status|+=|sent" appends: SET Status = TRIM(Status & '
            ' ' & value). Any operation without += overwrites the field with TRIM(value). The
            ' value is formatted by Surround3 for that field.
            If sUpdateAfterSendFullString > "" And Not SendEmail Like "ОШИБКА*" Then
                sUpdateAfterSendFieldname = BeforeSubstr(sUpdateAfterSendFullString, "|")
                sUpdateAfterSendOperation = AfterAndBeforeSubstr(sUpdateAfterSendFullString, "|", "|")
                sUpdateAfterSendValue = AfterSubstrRev(sUpdateAfterSendFullString, "|")
                sUpdateSql = "UPDATE " & sDbTable & " SET " & sUpdateAfterSendFieldname & " = TRIM("
                If sUpdateAfterSendOperation Like "*+=*" Then
                    sUpdateSql = sUpdateSql & sUpdateAfterSendFieldname & " & ' ' & " & Surround3(sUpdateAfterSendValue, sDbTable, sUpdateAfterSendFieldname) & ")"
                Else
                    sUpdateSql = sUpdateSql & Surround3(sUpdateAfterSendValue, sDbTable, sUpdateAfterSendFieldname) & ")"
                End If
                ' The row is matched with LIKE 'address%' after doubling single quotes, so every
                ' row whose email field starts with this address is updated.
                sUpdateSql = AppendExpression(sUpdateSql, " WHERE " & Brackets(sEmailField) & " LIKE '" & Replace(sTo, "'", "''") & "%'")

                ExecSqlQuery(sUpdateSql, , , iAffected)
            End If
        End If

    End Function

    ''
    '' Парсит переданный набор строк в переменные и отправляет собственно, сам Емейл.
    Public Function ParseEmailInfoAndSend(ByVal sEmailInfo As String, Optional ByRef dtForReplace As DataTable = Nothing, _
                                Optional ByVal sOperation As String = "", Optional ByRef sEmailSentTo_out As String = "", _
                                Optional ByRef dicVarsTable As Object = Nothing, Optional ByVal sUserIdOrRole As String = "", _
                                Optional ByRef iAccountID_out As Integer = 0, Optional ByRef iTemplateID_out As Integer = 0) As String

        ' Any runtime error jumps to ErrParseSend, which returns the error description after an
        ' ОШИБКА prefix, together with the addresses reached so far.
        On Error GoTo ErrParseSend

        Dim i As Integer, dtRecepients As DataTable, dtEmailInfo As DataTable, iAccountRows As Integer, iLastEmail As Integer
        Dim iAccountID, iTemplateID, iAffected, iSmtpPort, iSentCount As Integer
        Dim sEmailTo, sEmailFrom, sSubject, sMessage, sAttachement, sSql, sRowId, sResult, sEmailSentTo, sUpdateAfterSendSql As String
        Dim sSubjectNow, sBodyNow, sAttachmentNow, s1, sTableName, sFilterCondition, sTemplateID, sForAll, sTableFields As String
        Dim sSeparator, sAttachmentFolder, sEmailFieldName, sTemplatesFolder, sDocumentsFolder As String
        Dim arrEmails() As String

        ' Ниже - только переменные, взятые из настроек аккаунта. НЕ ИЗ СТРОКИ С ИНФОЙ ДЛЯ Емейла!!!
        Dim sSmtpServer As String, sSmtpServerLogin As String, sSmtpServerPassword As String, sSmtpServerSSL As String

        ' Output parameters are reset first, so the early return for empty input leaves them empty
        ' or zero.
        sEmailSentTo_out = ""
        iAccountID_out = 0
        iTemplateID_out = 0

        If sEmailInfo = "" Then Return ""

        sEmailTo = ""
        sEmailFrom = ""
        sSubject = ""
        sMessage = ""
        sAttachement = ""
        sSql = ""
        i = 0
        sRowId = ""
        sResult = ""
        sEmailSentTo = ""
        sUpdateAfterSendSql = ""
        sSeparator = ""
        sAttachmentFolder = ""

        sTemplatesFolder = Current.Session("TemplatesFolder")
        sDocumentsFolder = Current.Session("DocumentsFolder")

        ' Text that starts with Subject: or Message:, or has Email before a later Subject:, is a
        ' one-off message. Anything else is read as a template mailing.
        If LikesAny(sEmailInfo, False, {"Email*Subject:*", "Subject:*", "Message:*"}) Then ' Или любое другое слово на месте звездочки

            ' ParseEmail fills placeholders from dtForReplace, and the SQL it extracts is kept as
            ' the statement to run after sending.
            Call ParseEmail(sEmailInfo, sEmailTo, sSubject, sMessage, sAttachement, sUpdateAfterSendSql, iAccountID, iTemplateID, dtForReplace)
            If iAccountID = 0 Then iAccountID = 1 ' Используем 1-й аккаунт по-умолчанию, unless it's explicitely set
            iAccountID_out = iAccountID
            ' SMTP settings come from the account row. If no row has this ID they stay empty, and
            ' SendEmail later falls back to the database settings for each of them.
            dtEmailInfo = GetDataTableBySql("SELECT * FROM tblEmailAccounts WHERE ID = " & iAccountID)
            iAccountRows = dtEmailInfo.Rows.Count
            If iAccountRows > 0 Then
                sSmtpServer = GetFieldValue(dtEmailInfo, "SmtpServer")
                sSmtpServerLogin = GetFieldValue(dtEmailInfo, "SmtpUserName")
                sSmtpServerPassword = GetFieldValue(dtEmailInfo, "SmtpPassword")
                iSmtpPort = GetFieldValue(dtEmailInfo, "SmtpPort")
                sSmtpServerSSL = GetFieldValue(dtEmailInfo, "UseSSL")
            End If

            ' A message with no recipient is not sent: the function returns "1" with an empty
            ' address list and skips the after-send SQL. With no message either, the email of the
            ' tblUsers row named after the current database is used, and a missing one is an
            ' error.
            If sEmailTo = "" Then
                If sMessage > "" Then
                    sRowId = "1"
                    GoTo Embed929282
                Else ' Найдем Емейл юзера текущей базы
                    sEmailTo = ExecSqlQuery("SELECT UserEmail FROM tblUsers WHERE UserName=" & Quotes(CDb.DbName))
                    If sEmailTo = "" Then
                        sRowId = "ОШИБКА: Адрес получателя не обнаружен."
                        GoTo Embed929282
                    End If
                End If
            Else
                ' Не присылать Емейл по адресу test@test.com
                If sEmailTo = "test@test.com" Then
                    ' A placeholder test address cancels the send with an error instead of mailing
                    ' it.
                    sRowId = "ОШИБКА: Адрес test@test.com необходимо заменить на правильный. Отправка отменена."
                    GoTo Embed929282
                End If
            End If

            If sAttachement > "" Then
                ' For a DocumentByTemplate(...) attachment this branch only checks that parameters
                ' are present in parentheses, and it returns an error with a usage example when
                ' they are not. dtForReplace must be supplied, because its TableName is read.
                If sAttachement Like "DocumentByTemplate*" Then
                    s1 = sAttachement
                    s1 = AfterAndBeforeSubstr(s1, "(", ")")
                    If s1 > "" Then
                        sTableName = dtForReplace.TableName
                        If sAttachement = "" Then
                            sRowId = "ОШИБКА: Не Не удалось сгенерировать файл по каким-то причинам. Отправка емейла отменена."
                            GoTo Embed929282
                        End If
                    Else
                        sRowId = "ОШИБКА: Не указаны параметры команды DocumentByTemplate. Пример: DocumentByTemplate(Template:=Шаблон Счета.xls;FileFormula:=[ID] & '.xls')"
                        GoTo Embed929282
                    End If
                End If
                ' Если в Аттачментах задано только имя файла - то приписываем ПАПКУ вложений этого приложения
                If IsShortFileName(sAttachement) Then
                    ' A bare file name gets the documents folder prepended only when the file
                    ' exists there; otherwise the name is passed on unchanged.
                    If FileExists(BuildPath(GetDocumentsFolder(), sAttachement)) Then sAttachmentFolder = GetDocumentsFolder()
                    If sAttachmentFolder > "" Then
                        sAttachement = BuildPath(sAttachmentFolder, sAttachement)
                    End If
                Else
                    If IsFullPath(sAttachement) Then
                        ' проверяем наличие файла вложения, т.к. пустое вложение отправлять нельзя
                        If Not FileExists(sAttachement) Then
                            ' The missing path is named in the error, and the attachment is
                            ' cleared before the early exit.
                            sRowId = "ОШИБКА: Файл вложения " & sAttachement & " не найден."
                            sAttachement = ""
                            GoTo Embed929282
                        End If
                    End If
                End If
            End If

        Else
            ' Рассылка по шаблону: TemplateID:=, ForAll:=, InTable:=, Filter:=

            sTemplateID = BeforeComma(AfterSubstr(sEmailInfo, "TemplateID:="))
            ' Each parameter is the text after its label up to the next comma. For example,
            ' "TemplateID:=5, ForAll:=1, InTable:=tblClients" gives 5, 1 and tblClients. A Filter
            ' that contains commas is therefore cut at its first comma.
            sForAll = BeforeComma(AfterSubstr(sEmailInfo, "ForAll:="))
            sTableName = BeforeComma(AfterSubstr(sEmailInfo, "InTable:="))
            sFilterCondition = BeforeComma(AfterSubstr(sEmailInfo, "Filter:="))

            ' With a positive template ID, subject, body, attachment and sender come from the
            ' tblEmailsTemplates row. Without one they stay empty.
            If Val(sTemplateID) > 0 Then
                dtRecepients = GetDataTableBySql("SELECT * FROM tblEmailsTemplates WHERE ID = " & Val(sTemplateID))
                sTableFields = GetFieldsLineByDataTable(dtRecepients, " ")
                sSubject = GetFieldValue(dtRecepients, "EmailSubject")
                sMessage = GetFieldValue(dtRecepients, "EmailBody")
                sAttachement = GetFieldValue(dtRecepients, "EmailAttachement")
                sEmailFrom = GetFieldValue(dtRecepients, "EmailFrom")
            End If

            ' When ForAll reads as true, every row of the query gets its own mail. A Filter that
            ' is a complete SELECT is used as is; otherwise it becomes the WHERE clause on
            ' InTable.
            If CBoolPS(sForAll) Then
                ' Обрабатываем случай, когда дан ВЕСЬ SQL-запрос 
                If IsSelectQuery(sFilterCondition) Then
                    sSql = sFilterCondition
                Else
                    sSql = "SELECT * FROM " & sTableName & IIf(sFilterCondition > "", " WHERE " & sFilterCondition, "")
                End If
                dtRecepients = GetDataTableBySql(sSql)
                sTableFields = GetFieldsLineByDataTable(dtRecepients, " ")
                If DataTableIsOpen(dtRecepients) Then

                    ' The recipient column is the one GetFieldByPatterns finds for names starting
                    ' or ending with Email. The assertion acts only in debug builds.
                    sEmailFieldName = GetFieldByPatterns(dtRecepients, False, {"Email*", "*Email"})
                    System.Diagnostics.Debug.Assert(sEmailFieldName > "")

                    For i = 0 To dtRecepients.Rows.Count - 1
                        sEmailTo = GetFieldValue(dtRecepients, sEmailFieldName, , , , , , , , , , , , i)

                        ' Вставляем вместо названий ПОЛЕЙ их ЗНачения из текущей строки
                        sSubjectNow = sSubject
                        ' Subject and body restart from the template text for each row, so values
                        ' from one row never carry into the next. [Field] bookmarks are converted
                        ' to angle form and filled from row i.
                        If ContainsBookmarksInBrackets(sSubjectNow) Then
                            sSubjectNow = ReplaceSomethingInAngles(ReplaceBracketsForAngles(sSubjectNow), dtRecepients, i, "ReplaceInMessage")
                        End If
                        sBodyNow = sMessage
                        If ContainsBookmarksInBrackets(sBodyNow) Then
                            sBodyNow = ReplaceSomethingInAngles(ReplaceBracketsForAngles(sBodyNow), dtRecepients, i, "ReplaceInMessage")
                        End If

                        ' An attachment that cannot be produced does not stop the mailing. The
                        ' error text is appended to this row's body, and the mail goes out without
                        ' an attachment.
                        sAttachmentNow = ProcesssAttachment(sAttachement, dtRecepients, i)
                        If sAttachmentNow Like "ОШИБКА*" Then
                            sBodyNow = sBodyNow & " " & vbCr & sAttachmentNow
                            sAttachmentNow = ""
                        End If

                        ' The sender is resolved from the From setting, then the E-MAIL and
                        ' НАШ_EMAIL global constants. Because sEmailFrom is then no longer empty,
                        ' this runs at most once, and later rows reuse the value.
                        If sEmailFrom = "" Then
                            sEmailFrom = MyGetSetting("From", "", "Settings")
                            If sEmailFrom = "" Then sEmailFrom = CDb.GetGlobalConstant("E-MAIL", sEmailFrom)
                            If sEmailFrom = "" Then sEmailFrom = CDb.GetGlobalConstant("НАШ_EMAIL")
                        End If

                        ' No account settings are passed, so SMTP comes from the database
                        ' settings. The first error aborts the loop and is returned, and rows
                        ' already mailed stay sent.
                        sResult = SendEmail(sEmailTo, sEmailFrom, sEmailFrom, sSubjectNow, sBodyNow, sAttachmentNow)
                        If BeforeSubstr(sResult, "|") = "1" Then
                            iSentCount = iSentCount + 1
                            sEmailSentTo = sEmailSentTo & IIf(sEmailSentTo > "", ", ", "") & sEmailTo
                        ElseIf sResult Like "ОШИБКА*" Then
                            Return sResult
                        End If
                    Next i

                Else
                    ' A query that could not be opened returns an error naming the SQL.
                    Return "ОШИБКА: Не выполнился запрос " & sSql
                End If

                If sUpdateAfterSendSql > "" Then
                    sUpdateAfterSendSql = PrepareSql(sUpdateAfterSendSql)
                    sUpdateAfterSendSql = ReplaceSomethingInAngles2(sUpdateAfterSendSql, dtForReplace, "NULL")
                    ExecSqlQuery(sUpdateAfterSendSql, , , iAffected)
                End If
                ' Возвращаем кол-во отправленных сообщений и адреса
                Return iSentCount & "|" & sEmailSentTo
            Else
                ' Одно письмо по первой строке выборки
                If IsSelectQuery(sFilterCondition) Then
                    sSql = sFilterCondition
                Else
                    sSql = "SELECT * FROM " & sTableName & IIf(sFilterCondition > "", " WHERE " & sFilterCondition, "")
                End If

                dtRecepients = GetDataTableBySql(sSql, , , , , , , , , sTableFields)
                If DataTableIsOpen(dtRecepients) Then
                    sEmailFieldName = GetFieldByPatterns(dtRecepients, False, {"Email*", "*Email"})
                    System.Diagnostics.Debug.Assert(sEmailFieldName > "")

                    ' i still holds 0 from its initialisation, so the first row of the selection
                    ' supplies the recipient and the placeholder values.
                    sEmailTo = GetFieldValue(dtRecepients, sEmailFieldName, , , , , , , , , , , , i)

                    ' Вставляем вместо названий ПОЛЕЙ их ЗНачения из датасета
                    sSubjectNow = sSubject
                    If ContainsBookmarksInBrackets(sSubjectNow) Then
                        sSubjectNow = ReplaceSomethingInAngles(ReplaceBracketsForAngles(sSubjectNow), dtRecepients, i, "ReplaceInMessage")
                    End If
                    sBodyNow = sMessage
                    If ContainsBookmarksInBrackets(sBodyNow) Then
                        sBodyNow = ReplaceSomethingInAngles(ReplaceBracketsForAngles(sBodyNow), dtRecepients, i, "ReplaceInMessage")
                    End If

                    sAttachmentNow = ProcesssAttachment(sAttachement, dtRecepients, i)
                    If sAttachmentNow Like "ОШИБКА*" Then
                        sBodyNow = sBodyNow & " " & vbCr & sAttachmentNow
                        sAttachmentNow = ""
                    End If

                    If sEmailFrom = "" Then
                        sEmailFrom = MyGetSetting("From", "", "Settings")
                        If sEmailFrom = "" Then sEmailFrom = CDb.GetGlobalConstant("E-MAIL", sEmailFrom)
                        If sEmailFrom = "" Then sEmailFrom = CDb.GetGlobalConstant("НАШ_EMAIL")
                    End If

                    ' A success returns "1|address" at once and an error is returned as is. Any
                    ' other result continues to the shared code after the branch.
                    sResult = SendEmail(sEmailTo, sEmailFrom, sEmailFrom, sSubjectNow, sBodyNow, sAttachmentNow)
                    If BeforeSubstr(sResult, "|") = "1" Then
                        iSentCount = iSentCount + 1
                        sEmailSentTo = sEmailSentTo & IIf(sEmailSentTo > "", ", ", "") & sEmailTo
                        Return iSentCount & "|" & sEmailSentTo
                    ElseIf sResult Like "ОШИБКА*" Then
                        Return sResult
                    End If
                End If

            End If

        End If  ' If ПРОСТАЯ (On the fly) or SEND BY TEMPLATE

        ' The sender is re-read from the settings here, so a template's EmailFrom does not apply.
        ' It is replaced by the account login when that login is an email address.
        If sEmailTo > "" Then
            sEmailFrom = MyGetSetting("From", "", "Settings")
            If sEmailFrom = "" Then sEmailFrom = CDb.GetGlobalConstant("E-MAIL", sEmailFrom)
            If sEmailFrom = "" Then sEmailFrom = CDb.GetGlobalConstant("НАШ_EMAIL")
            ' Если логин аккаунта задан как емейл - отправляем от его имени
            If IsEmail(sSmtpServerLogin) Then sEmailFrom = sSmtpServerLogin

            ' Адресов может быть несколько - разбиваем их в массив
            If Contains(sEmailTo, ";") Then
                ' Addresses are split on ';' when present, otherwise on ','. With neither, the
                ' empty separator makes Split return the whole string as a single element, so one
                ' send is made.
                sSeparator = ";"
            ElseIf Contains(sEmailTo, ",") Then
                sSeparator = ","
            End If
            arrEmails = Split(Trim(sEmailTo), sSeparator)
            iLastEmail = UBound(arrEmails)
            For i = 0 To iLastEmail
                sEmailTo = Trim(arrEmails(i))
                sEmailTo = RemoveQuotes(sEmailTo)
                System.Diagnostics.Debug.Assert(True)
                ' Each address uses the account's SMTP settings. Successes are joined with ", ",
                ' while an error is remembered in sRowId and the loop carries on with the next
                ' address.
                sResult = SendEmail(sEmailTo, sEmailFrom, sEmailFrom, sSubject, sMessage, sAttachement, sSmtpServer, sSmtpServerLogin, sSmtpServerPassword, iSmtpPort, sSmtpServerSSL)
                If BeforeSubstr(sResult, "|") = "1" Then
                    sEmailSentTo = sEmailSentTo & IIf(sEmailSentTo > "", ", ", "") & sEmailTo
                ElseIf sResult Like "ОШИБКА*" Then
                    sRowId = sResult
                End If
            Next i
            ' The final result is the last remembered error if any address failed, else the result
            ' of the last send.
            If sRowId > "" Then sResult = sRowId
        End If

        ' The after-send SQL from ParseEmail runs whether or not any send succeeded. PrepareSql is
        ' applied first, then the <...> placeholders are filled from dtForReplace with "NULL"
        ' passed as the replacement default.
        If sUpdateAfterSendSql > "" Then
            sUpdateAfterSendSql = PrepareSql(sUpdateAfterSendSql)
            sUpdateAfterSendSql = ReplaceSomethingInAngles2(sUpdateAfterSendSql, dtForReplace, "NULL")
            ExecSqlQuery(sUpdateAfterSendSql, , , iAffected)
        End If

        ' sEmailSentTo_out lists only the addresses whose send reported success.
        sEmailSentTo_out = sEmailSentTo
        Return sResult ' При отправке success возвращаем 1

Embed929282:
        ' Early exits of the one-off path land here. The out parameter gets the intended recipient
        ' rather than a confirmed one, sRowId carries the prepared result, and the after-send SQL
        ' is skipped.
        sEmailSentTo_out = sEmailTo
        Return sRowId

ErrParseSend:
        sEmailSentTo_out = sEmailSentTo
        Return "ОШИБКА: " & Err.Description

    End Function ' Function ParseEmailInfoAndSend() As String

    ''
    '' Процедура парсит строку Информации о рассылке, состоящей в ОБЩЕМ случае из
    '' AccountID, TemplateID, Email, темы сообщения Subject, текста сообщения Message, приложения Attachment и Sql
    ''
    Sub ParseEmail(ByVal sInfo As String, Optional ByRef sEmailTo_out As String = "", Optional ByRef sSubject_out As String = "", _
                   Optional ByRef sMessage_out As String = "", Optional ByRef sAttachment_out As String = "", _
                   Optional ByRef sSql_out As String = "", Optional ByRef iAccountID_out As Integer = 0, _
                   Optional ByRef iTemplateID_out As Integer = 0, Optional ByRef dtForReplace As DataTable = Nothing)

        Dim iNextLabelPos As Integer, iTmplIndex As Integer, iAccountIndex As Integer
        Dim sMessageNoSql, sTableName, s2, sEmailToSql, sEmailToSqlReplaced, sEmailToError As String

        ' All outputs are cleared first, so an empty sInfo leaves every one empty or zero.
        sEmailTo_out = ""
        sSubject_out = ""
        sMessage_out = ""
        sAttachment_out = ""
        sSql_out = ""
        iAccountID_out = 0
        iTemplateID_out = 0

        If sInfo = "" Then Exit Sub

        sMessageNoSql = sInfo
        ' With a data table, [ and ] become angle brackets when both occur, so
        ' ReplaceSomethingInAngles2 can fill <Field> placeholders from it.
        If dtForReplace Is Nothing Then
        Else
            sTableName = ReadTag(dtForReplace, "SQL", , ":", "~")
            s2 = dtForReplace.TableName
            If ContainsAll(sMessageNoSql, {"[", "]"}) Then
                sMessageNoSql = Replace(sMessageNoSql, "[", "<")
                sMessageNoSql = Replace(sMessageNoSql, "]", ">")
            End If
        End If
        sMessageNoSql = ReplaceSomethingInAngles2(sMessageNoSql, dtForReplace, "")

        ' Форматы дат преобразуем до и после подстановки подзапросов
        sMessageNoSql = ChangeDateFormatsInText(sMessageNoSql, "dd.MM.yyyy")
        If Contains(sMessageNoSql, "(SELECT ") Then sMessageNoSql = ReplaceSubqueriesWithValues(sMessageNoSql)
        ' The second pass also catches dates that came in with the substituted subquery values.
        sMessageNoSql = ChangeDateFormatsInText(sMessageNoSql, "dd.MM.yyyy")

        If Contains(sMessageNoSql, "AccountID:", False, iAccountIndex) Then iAccountID_out = Val(Trim(AfterSubstr(sMessageNoSql, "AccountID:")))
        If Contains(sMessageNoSql, "TemplateID:", False, iTmplIndex) Then iTemplateID_out = Val(Trim(AfterSubstr(sMessageNoSql, "TemplateID:")))
        If iAccountIndex > 0 Then sMessageNoSql = MyTrim(Left(sMessageNoSql, iAccountIndex - 1))
        If iTmplIndex > 0 Then sMessageNoSql = MyTrim(Left(sMessageNoSql, iTmplIndex - 1))

        If Contains(sMessageNoSql, "EmailTo:") Then
            sEmailTo_out = Trim(AfterSubstr(sMessageNoSql, "EmailTo:"))
        ElseIf Contains(sMessageNoSql, "Email:") Then
            sEmailTo_out = Trim(AfterSubstr(sMessageNoSql, "Email:"))
        End If

        If sEmailTo_out > "" Then
            sEmailTo_out = RemoveStartSubstr(sEmailTo_out, "=")
            iNextLabelPos = GetNearestSubstrIn(sEmailTo_out, False, {"Subject:", "Message:"})
            If iNextLabelPos > 0 Then
                sEmailTo_out = MyTrim(Left(sEmailTo_out, iNextLabelPos - 1))
            Else
                sEmailTo_out = MyTrim(BeforeAnySubstr(sEmailTo_out, True, {vbCr, " "}))
            End If

            ' A recipient written as SELECT ... is run as a query, and its result is used as the
            ' address.
            If StartsWith(sEmailTo_out, "SELECT ") Then
                sEmailToSql = sEmailTo_out
                sEmailToSqlReplaced = ReplaceSomethingInAngles2(sEmailToSql, dtForReplace, "")
                sEmailTo_out = ExecSqlQuery(sEmailToSql)
                If sEmailTo_out = "" Then
                End If

                If Not IsEmail(sEmailTo_out) Then sEmailToError = "Выражение " & sEmailToSql & " не вернуло Email!"
            End If

            ' A leading = and a trailing comma are stripped, and all double quotes are removed.
            sEmailTo_out = RemoveStartAndEndSubstrs(sEmailTo_out, "=", ",")
            sEmailTo_out = RemoveQuotes(sEmailTo_out) ' На всякий случай - уберем все "
        End If

        ' The subject ends at the nearest line break or Message:, so it must fit on one line. A
        ' SELECT subject is replaced by its query result.
        If Contains(sMessageNoSql, "Subject:") Then
            sSubject_out = Trim(AfterSubstr(sMessageNoSql, "Subject:"))
            If sSubject_out > "" Then
                sSubject_out = BeforeNearestSubstr(sSubject_out, False, {vbCr, "Message:"})
            End If

            If StartsWith(sSubject_out, "SELECT ") Then
                sSubject_out = ExecSqlQuery(sSubject_out)
            End If

            sSubject_out = RemoveStartAndEndSubstrs(sSubject_out, "=", ",")
        End If

        If Contains(sMessageNoSql, "Message:") Then
            ' The message runs up to Attachment:, or else to the end of the text, so it may span
            ' several lines. A trailing SQL: part is cut off further below.
            sMessage_out = Trim(AfterSubstr(sMessageNoSql, "Message:"))

            If Contains(sMessage_out, "Attachment:") Then sMessage_out = BeforeSubstr(sMessage_out, "Attachment:")

            If StartsWith(sMessage_out, "SELECT ") Then sMessage_out = ExecSqlQuery(sMessage_out)

            sMessage_out = RemoveStartAndEndSubstrs(sMessage_out, "=", ",")
        End If

        If Contains(sMessageNoSql, "Attachment:") Then
            ' The attachment is cut before SQL: and at the first line break, with quotes removed.
            ' A SELECT value is replaced by its query result.
            sAttachment_out = Trim(AfterSubstr(sMessageNoSql, "Attachment:"))

            If sAttachment_out > "" Then
                sAttachment_out = BeforeNearestSubstr(sAttachment_out, False, {"SQL:"})
                sAttachment_out = MyTrim(sAttachment_out)
                sAttachment_out = RemoveStartAndEndSubstrs(sAttachment_out, "=", ",")
                sAttachment_out = BeforeSubstr(sAttachment_out, vbCr)
                sAttachment_out = RemoveQuotes(sAttachment_out) ' На всякий случай - уберем все "
            End If

            If StartsWith(sAttachment_out, "SELECT ") Then sAttachment_out = ExecSqlQuery(sAttachment_out)

        End If

        If Contains(sMessageNoSql, "SQL:") Then

            ' The SQL: part becomes the after-send statement, up to the first line break. It is
            ' also cut off the message, which would otherwise still contain it.
            sSql_out = Trim(AfterSubstr(sMessageNoSql, "SQL:"))
            If sSql_out > "" Then
                sSql_out = RemoveStartAndEndSubstrs(sSql_out, "=", ",")
                sSql_out = BeforeSubstr(sSql_out, vbCr)
            End If

            If Contains(sMessage_out, "SQL:") Then sMessage_out = BeforeSubstrRev(sMessage_out, "SQL:", False, True)

        End If

        ' Значения очищаем
        sEmailTo_out = MyTrim(sEmailTo_out)
        sSubject_out = MyTrim(sSubject_out)
        sMessage_out = MyTrim(sMessage_out)
        sAttachment_out = MyTrim(sAttachment_out)
        sSql_out = MyTrim(sSql_out)

        System.Diagnostics.Debug.Assert(Not Contains(sAttachment_out, "SQL:"))

    End Sub

    ''' <summary>
    ''' Fills each [Name] in a text. A global constant of that name wins; otherwise the column is
    ''' read from sDbTable on the row whose key field equals sKeyFieldValue. Replace swaps every
    ''' occurrence of the same bracketed name at once, and the scan resumes after the previous
    ''' opening bracket.
    ''' </summary>
    Private Function ReplaceFieldsWithValues(ByVal sString As String, ByVal sDbTable As String, ByVal sKeyField As String, ByVal sKeyFieldValue As String) As String

        Dim iPos1, iPos2 As Integer, sField, sValue, s2, sKeyValue As String
        ReplaceFieldsWithValues = sString
        If ContainsAll(ReplaceFieldsWithValues, {"[", "]"}) Then
            Do
                iPos1 = InStr(iPos1 + 1, ReplaceFieldsWithValues, "[")
                If iPos1 > 0 Then
                    iPos2 = InStr(iPos1 + 1, ReplaceFieldsWithValues, "]")
                    If iPos2 > 0 Then
                        ' [ ] brackets are used also for addressing of related tables (App_Codes.[CodeText]) - such expressions are skipped
                        If StartsWith(Mid(ReplaceFieldsWithValues, iPos2 + 1), ".[") Then
                            System.Diagnostics.Debug.Assert(True)
                        Else
                            sField = Mid(ReplaceFieldsWithValues, iPos1 + 1, iPos2 - iPos1 - 1)
                            sValue = CDb.GetGlobalConstant(sField)
                            ' If it's not a variable - take a value from the table-field
                            If sValue = "" And sKeyField > "" Then
                                sKeyValue = Surround3(sKeyFieldValue, sDbTable, sKeyField)
                                ' When Surround3 renders the key value as "0", no lookup is made
                                ' and the placeholder becomes an empty string. The same happens
                                ' when there is no constant and no key field.
                                If sKeyValue <> "0" Then
                                    ' For example, [Name] with table tblClients and key field
                                    ' Email builds SELECT [Name] FROM [tblClients] WHERE [Email]=
                                    ' followed by the address as formatted by Surround3.
                                    s2 = "SELECT " & Brackets(sField) & " FROM " & Brackets(sDbTable) & " WHERE " & Brackets(sKeyField) & "=" & Surround3(sKeyFieldValue, sDbTable, sKeyField)
                                    sValue = GetValid(ExecSqlQuery(s2), "", False)
                                Else
                                    System.Diagnostics.Debug.Assert(True)
                                End If
                            End If
                            ReplaceFieldsWithValues = Replace(ReplaceFieldsWithValues, Brackets(sField), sValue)
                        End If
                    End If
                Else
                    Exit Do
                End If
            Loop
        End If
    End Function


    Private Function ProcesssAttachment(ByVal sAttachment As String, ByRef dtA As DataTable, ByVal iRow As Integer) As String

        ' On Error Resume Next means a failing call moves on to the next statement instead of
        ' raising.
        On Error Resume Next
        ' Return full File-Path() of file attached OR the error text starting with "ОШИБКА:"

        Dim sAttachmentNow, sTemplateParams, sTableRowID, sTableName As String, bFileExists As Boolean, sTemplatesFolder, sDocumentsFolder As String
        sTemplatesFolder = Current.Session("TemplatesFolder")
        sDocumentsFolder = Current.Session("DocumentsFolder")
        sTableName = dtA.TableName

        sAttachmentNow = sAttachment
        ' A DocumentByTemplate(...) value is generated by CMenu.DocumentByTemplate for row iRow,
        ' using that row's ID field. Its result is returned directly, without the file checks
        ' below. Without parenthesised parameters the command text goes on to those checks
        ' unchanged.
        If StartsWith(sAttachmentNow, "DocumentByTemplate") Then
            sTemplateParams = GetContentInParenthesis(sAttachmentNow)
            If sTemplateParams > "" Then
                sTableRowID = GetFieldValue(dtA, "ID", , , , , , , , , , , , iRow)
                System.Diagnostics.Debug.Assert(DataTableIsOpen(dtA) AndAlso dtA.TableName > "" AndAlso dtA.Rows.Count >= 1 AndAlso dtA.Rows(0)("ID") > "")
                sAttachmentNow = CMenu.DocumentByTemplate(sTemplateParams, False, "SendEmail", sTableName, sTableRowID, dtA, iRow)
                Return sAttachmentNow
            End If
        Else
            ' На тот случай если нам просто задано значение поля с названием файла вложения!
            If ContainsBookmarksInBrackets(sAttachmentNow) Then
                sAttachmentNow = ReplaceSomethingInAngles(ReplaceBracketsForAngles(sAttachmentNow), dtA, iRow)
            End If
        End If

        If IsShortFileName(sAttachmentNow) Then
            ' Если имя краткое, то приписываем папку документов, а если там файла нет - папку шаблонов
            bFileExists = FileExists(BuildPath(sDocumentsFolder, sAttachmentNow))
            If bFileExists Then
                sAttachmentNow = BuildPath(sDocumentsFolder, sAttachmentNow)
                System.Diagnostics.Debug.Assert(True)
            Else
                System.Diagnostics.Debug.Assert(True)
                bFileExists = FileExists(BuildPath(sTemplatesFolder, sAttachmentNow))
                If bFileExists Then
                    sAttachmentNow = BuildPath(sTemplatesFolder, sAttachmentNow)
                Else
                    ' A short name found in neither folder returns an empty string, so the mail
                    ' goes out without an attachment and no error is reported.
                    sAttachmentNow = ""
                End If
            End If
        Else
            bFileExists = FileExists(sAttachmentNow)
            ' A path that does not exist returns an error, while an empty value returns empty.
            If bFileExists = False And sAttachmentNow > "" Then
                System.Diagnostics.Debug.Assert(Day(Now) = 25)
                Return "ОШИБКА: Указанный файл вложения не найден " & sAttachmentNow
            End If
        End If
        Return sAttachmentNow  ' путь к файлу
    End Function
End Module
