Imports System.Runtime.InteropServices.Marshal
Imports System.Web.Mail
Imports System.Data.OleDb
Imports IxbeVex.MStrings
Imports IxbeVex.MMisc
Imports IxbeVex.MDatasets
Imports CymeVia.MConfig
Imports CymeVia.MLog
Imports CymeVia.MDb
Imports CymeVia.CDb
Imports CymeVia.MReqInterpreter
Imports CymeVia.MSendMail
Imports IxbeVex.MNumbers
Imports IxbeVex.MArraysAndCollections
Imports System.Data.SqlClient
Imports System.Web
Imports System.Reflection
Imports System.ComponentModel

Partial Public Module MDatasets

    ''' <summary>
    ''' Saves the first row of the first table of dsMain to the database as one INSERT or UPDATE.
    ''' The key field, its value and its type come from the dataset's extended properties. The
    ''' statement runs on Con and Trn. After that come the triggers, the deferred binary fields and
    ''' the optional registration-code mail. dsMain is returned with a "Message" property added, and
    ''' on success with KeyFieldValue set to the record's key. A Nothing dataset returns Nothing at
    ''' once.
    ''' </summary>
    Function UpdateByDataset(ByRef dsMain As DataSet,
                             Optional ByVal bSendMailOnChanges As Boolean = False,
                             Optional ByRef Con As OleDbConnection = Nothing,
                             Optional ByRef Trn As OleDbTransaction = Nothing,
                             Optional ByVal bFillAddTime As Boolean = False
                             ) As DataSet

        ' Every later step reads dsMain.Tables(0), so a null dataset has to be rejected before any
        ' of it.
        If dsMain Is Nothing Then Return Nothing

        '----------------------------------------------------------------------------------------
        Dim arrFields() As String
        ' Holds the non-null Byte[] column values, keyed by column name, because they are not put
        ' into the SQL text. They are written only after the statement succeeds, with the key in
        ' retCode, since an INSERT has no key until it has run. Column names in a DataTable are
        ' unique, so Add meets each key once.
        Dim BytesDic As New Dictionary(Of String, Byte())
        Dim bOK As Boolean
        Dim bSendRegCode As Boolean

        Dim i, iCntChar, nRecordsAffected, iGotKeyFieldValue, iClientID As Integer
        Dim ImportedTable, KeyFieldType As String
        Dim KeyField, KeyFieldValue As String
        Dim DbTable As String = ""
        Dim Text As String = ""
        Dim Where As String = ""

        Dim sAns As String
        Dim PropValue As Object
        Dim sFullField As String
        Dim FieldType As String
        Dim sFormat As String
        Dim sFields As String
        Dim sValidationRool As String
        Dim sSend As String
        Dim retCode As String
        Dim strVersion As String

        ' qtIns_Names and qtIns_Values are comma-joined lists of column names and SQL literals
        ' kept in step, and qtUpd_Values holds "Field=value" pairs. Each append adds ", " only
        ' when the list already has text, so there is never a leading comma.
        Dim qtIns_Names As String = ""
        Dim qtIns_Values As String = ""
        Dim qtUpd_Values As String = ""
        Dim qtError As String = ""
        Dim sMsg As String = ""
        Dim DefaultValue As String
        Dim sDefaultValueDef As String = ""
        Dim sDefaultValue As String = ""
        Dim RegCode As String = ""
        Dim sNewFieldValue As String
        Dim EmailAddress As String = ""
        Dim TriggerStr As String = ""
        Dim MailAddrTo As String = ""
        Dim session1 As System.Web.SessionState.HttpSessionState = Nothing
        ' HttpContext.Current is Nothing outside a web request, so session1 stays Nothing there;
        ' the mail-address fallbacks below check it before use.
        Dim context1 As HttpContext = HttpContext.Current
        Dim strProductID As String
        Dim strLicenseType As String
        Dim strProductTitle As String = ""
        Dim emailAccountID As Integer

        If Not context1 Is Nothing Then
            session1 = context1.Session
        End If

        '----------------------------------------------------------------------------------------
        Dim xTbl = dsMain.Tables(0)
        ' ImportedTable, the dataset's table name, keys the session settings, the default values
        ' and the field list. DbTable, from GetBaseDbTable, is the name written into the SQL text.
        ImportedTable = xTbl.TableName
        DbTable = GetBaseDbTable(ImportedTable)

        KeyField = ReadExtendedProperty(dsMain, "KeyField")
        Debug.Assert(KeyField > "")
        KeyFieldValue = ReadExtendedProperty(dsMain, "KeyFieldValue")
        KeyFieldType = ReadExtendedProperty(dsMain, "KeyFieldType")
        Debug.Assert(KeyFieldType > "")

        ' An empty or "0" key value means a new record and takes the INSERT path. Any other value
        ' means an edit. For example, "0" gives an INSERT, while "15" gives an UPDATE whose WHERE
        ' compares the key with 15, wrapped by Surround for KeyFieldType.
        Dim bIDField As Boolean = (KeyFieldValue = "" Or KeyFieldValue = "0")

        '----------------------------------------------------------------------------------------
        'логика: в цикле по полям пробегаюсь, проверяю и добавляю в sqlInsert и sqlUpdate
        If bIDField Then
            ' Only row 0 is read. Each column is skipped, deferred as binary, or turned into a
            ' literal in DefaultValue, and bOK says whether it joins the insert lists.
            For i = 0 To xTbl.Columns.Count - 1
                '-------------------------------------------------
                sFullField = "" : FieldType = "" : DefaultValue = "" : sFormat = ""
                bOK = True : sDefaultValueDef = ""
                sFullField = xTbl.Columns(i).ColumnName
                FieldType = xTbl.Columns(i).DataType.Name

                'Skip ID for Add
                If sFullField = "ID" Then
                    ' ID is left out so the database assigns it; GetIdentity reads it back after
                    ' the INSERT.
                    bOK = False

                    'Skip KeyField for Add
                ElseIf i = 0 And sFullField = KeyField And xTbl.Columns.Count > 1 Then
                    ' The key field is dropped only when it is the first column and other columns
                    ' follow; in a one-column table it stays, so the INSERT still has a field.
                    bOK = False

                    'Skip Calculated fields for Add
                ElseIf IsCalcField(sFullField) Then
                    bOK = False

                ElseIf ProcessLastModifiedFields(sFullField, FieldType, DefaultValue) Then
                    '-------------------------------------------------
                    bOK = True : xTbl.Rows(0)(i) = DefaultValue

                    '-------------------------------------------------
                ElseIf FieldType = "Byte[]" Then
                    ' Binary columns never take the common path. A null one becomes a NULL literal
                    ' in the INSERT, and a filled one is saved in BytesDic for
                    ' WriteBinaryIntoField.
                    bOK = False

                    If IsDBNull(xTbl.Rows(0)(i)) = True Then
                        qtIns_Names = qtIns_Names + IIf(qtIns_Names > "", ", ", "") + sFullField
                        qtIns_Values = qtIns_Values + IIf(qtIns_Values > "", ", ", "") + "NULL"
                    Else
                        BytesDic.Add(sFullField, xTbl.Rows(0)(i))
                    End If

                    '--------------------------------------------------
                Else
                    bOK = True

                    If StringFieldType(FieldType) = True Then
                        DefaultValue = GetValid(xTbl.Rows(0)(i))

                    ElseIf DateTimeFieldType(FieldType) = True Then
                        ' A null date becomes the literal NULL rather than a formatted value.
                        If IsDBNull(xTbl.Rows(0)(i)) = True Then
                            Debug.Assert(True)
                            DefaultValue = "NULL"
                        Else
                            ' The display format is read from the session under
                            ' "<table>.<field>.Format". If it is empty, the INSERT path guesses
                            ' one from the field name, and the edit path below does not.
                            sFormat = CStr(System.Web.HttpContext.Current.Session(ImportedTable & "." & sFullField & ".Format"))

                            If DateTimeFieldType(FieldType) = True Then
                                If sFormat = "" Then sFormat = GuessFieldFormatByFieldName(sFullField, FieldType)
                            End If

                            If sFormat > "" Then
                                DefaultValue = MyFormat(xTbl.Rows(0)(i), sFormat)
                            Else
                                DefaultValue = xTbl.Rows(0)(i)
                            End If
                        End If
                        '--------------------------------------------------
                    ElseIf FieldType = "Boolean" Then
                        DefaultValue = MyAbs(CBoolPS(xTbl.Rows(0)(i)))

                    ElseIf NumericFieldType(FieldType) = True Then
                        DefaultValue = GetValid(xTbl.Rows(0)(i))
                        ' Decimal commas become dots so the literal reads as a number in SQL, for
                        ' example "12,5" becomes "12.5".
                        DefaultValue = Replace(DefaultValue, ",", ".")
                    Else
                        Debug.Assert(False)
                        ' Columns of any other type are left out of the statement.
                        bOK = False 'skip unknown data types
                    End If

                    '--------------------------------------------------------
                    If sFullField = "Amount" Then Debug.Assert(True)

                    If bOK Then
                        ' An empty value is filled from MDefaultValues. A value that IsZero
                        ' accepts is cut to "0" before Surround quotes it by FieldType.
                        If DefaultValue = "" Then
                            DefaultValue = MDefaultValues.GetDefaultValue(ImportedTable, sFullField, FieldType, xTbl, 0, sDefaultValueDef)
                            If DefaultValue > "" Then
                                If IsZero(DefaultValue) Then DefaultValue = "0"
                                DefaultValue = Surround(DefaultValue, FieldType)
                            End If
                        Else
                            ' A value the user typed is kept unless the field's default definition
                            ' starts with FORMULA and the computed result is non-empty and
                            ' different, in which case the computed result replaces it.
                            sNewFieldValue = MDefaultValues.GetDefaultValue(ImportedTable, sFullField, FieldType, xTbl, 0, sDefaultValueDef)

                            If StartsWith(sDefaultValueDef, "FORMULA") = True Then
                                If sNewFieldValue > "" And sNewFieldValue <> DefaultValue Then

                                    DefaultValue = sNewFieldValue
                                    If IsZero(DefaultValue) Then DefaultValue = "0"
                                    DefaultValue = Surround(DefaultValue, FieldType)
                                End If
                            End If
                        End If
                    End If

                    ' A true SendRegCode value arms the registration-code step that runs after a
                    ' successful save.
                    If sFullField = "SendRegCode" Then
                        If CBoolPS(DefaultValue) = True Then
                            bSendRegCode = True
                        End If
                    End If
                    '--------------------------------------------------------
                End If

                '--------------------------------------------------------
                If bOK And DefaultValue > "" Then
                    ' Only columns with a non-empty literal enter the INSERT, so a field left
                    ' empty with no default is left out of the statement.
                    If IsZero(DefaultValue) Then DefaultValue = "0"
                    DefaultValue = Surround(DefaultValue, FieldType)

                    qtIns_Names = qtIns_Names + IIf(qtIns_Names > "", ", ", "") + sFullField
                    qtIns_Values = qtIns_Values + IIf(qtIns_Values > "", ", ", "") + DefaultValue
                End If

            Next
            If qtIns_Names > "" And qtIns_Values > "" Then
                ' AddTime is added only when the caller asks for it and the column is not already
                ' listed as a whole word. Its value is GETDATE() when MsSqlCurrent is set and
                ' NOW() otherwise, so the database server supplies the time.
                If bFillAddTime Then
                    If Not ContainsWholeWord(qtIns_Names, "AddTime") Then
                        qtIns_Names = qtIns_Names + IIf(qtIns_Names > "", ", ", "") + "AddTime"
                        qtIns_Values = qtIns_Values + IIf(qtIns_Values > "", ", ", "") + IIf(MsSqlCurrent, "GETDATE()", "NOW()")
                    End If
                End If
            End If
            '--------------------------------------------------------
        Else
            '--------------------------------------------------------------
            qtIns_Names = ""
            ' On the edit path the UPDATE is built from qtUpd_Values; qtIns_Names is also filled
            ' here, but only the INSERT text reads the insert lists.
            qtUpd_Values = ""

            For i = 0 To xTbl.Columns.Count - 1

                '-------------------------------------------------
                sFullField = "" : FieldType = "" : DefaultValue = "" : sFormat = ""
                bOK = True : sDefaultValueDef = ""

                sFullField = xTbl.Columns(i).ColumnName
                If sFullField = "AddTime" Then
                    Debug.Assert(True)
                End If
                FieldType = xTbl.Columns(i).DataType.Name

                'Skip ID and calculated fields
                If sFullField = "ID" Or IsCalcField(sFullField) Then
                    ' ID and calculated fields are never written on edit.
                    bOK = False

                ElseIf ProcessLastModifiedFields(sFullField, FieldType, DefaultValue) Then
                    '-------------------------------------------------
                    bOK = True : xTbl.Rows(0)(i) = DefaultValue

                    '-------------------------------------------------
                ElseIf FieldType = "Byte[]" Then
                    bOK = False

                    ' A null binary field clears the stored value only when its column has the
                    ' extended property Action = "DoClear". Otherwise the field is left out, and
                    ' what the database holds stays as it is.
                    If IsDBNull(xTbl.Rows(0)(i)) = True Then
                        sAns = ReadExtendedProperty(xTbl.Columns(sFullField), "Action")

                        If sAns = "DoClear" Then
                            qtUpd_Values = qtUpd_Values + IIf(qtUpd_Values > "", ", ", "") + sFullField + "=NULL"
                            qtIns_Names = qtIns_Names + IIf(qtIns_Names > "", ", ", "") + sFullField
                        End If

                    Else
                        BytesDic.Add(sFullField, xTbl.Rows(0)(i))

                    End If

                    '--------------------------------------------------
                Else
                    bOK = True

                    If StringFieldType(FieldType) = True Then
                        DefaultValue = GetValid(xTbl.Rows(0)(i))

                    ElseIf DateTimeFieldType(FieldType) = True Then
                        If IsDBNull(xTbl.Rows(0)(i)) = True Then
                            Debug.Assert(True)
                            DefaultValue = "NULL"
                        Else
                            ' Unlike the INSERT path, no format is guessed here; with no session
                            ' format the raw cell value is used.
                            sFormat = CStr(System.Web.HttpContext.Current.Session(ImportedTable & "." & sFullField & ".Format"))

                            If sFormat > "" Then
                                DefaultValue = MyFormat(xTbl.Rows(0)(i), sFormat)
                            Else
                                DefaultValue = xTbl.Rows(0)(i)
                            End If
                        End If

                        '-----------------------------------------------------
                    ElseIf FieldType = "Boolean" Then
                        DefaultValue = MyAbs(CBoolPS(xTbl.Rows(0)(i)))

                    ElseIf NumericFieldType(FieldType) = True Then
                        DefaultValue = GetValid(xTbl.Rows(0)(i))

                        ' The session's "<table>.<field>.ValidationRool" may equal either of two
                        ' markers. In that case the value is always replaced by the default
                        ' computed from the session's DefaultValueDef, and it is written back into
                        ' the row so the returned dataset shows the stored number.
                        sValidationRool = CStr(System.Web.HttpContext.Current.Session(ImportedTable & "." & sFullField & ".ValidationRool"))
                        If EqualsAny(sValidationRool, "= <DefaulyValue>", "= <ЗначениеПоУмолчанию>") Then

                            sDefaultValueDef = CStr(System.Web.HttpContext.Current.Session(ImportedTable & "." & sFullField & ".DefaultValueDef"))

                            sNewFieldValue = MDefaultValues.GetDefaultValue(ImportedTable, sFullField, FieldType, xTbl, 0, sDefaultValueDef, , sDefaultValue)
                            DefaultValue = sNewFieldValue
                            xTbl.Rows(0)(i) = DefaultValue
                            '--------------------------------------------------
                        Else
                            ' Outside that rule a FORMULA default overrides a different non-empty
                            ' value, as on insert, and is also copied back into the row.
                            sNewFieldValue = MDefaultValues.GetDefaultValue(ImportedTable, sFullField, FieldType, xTbl, 0, sDefaultValueDef)
                            '--------------------------------------------------
                            If StartsWith(sDefaultValueDef, "FORMULA") = True Then
                                If sNewFieldValue > "" And sNewFieldValue <> DefaultValue Then

                                    DefaultValue = sNewFieldValue
                                    If IsZero(DefaultValue) Then DefaultValue = "0"
                                    DefaultValue = Surround(DefaultValue, FieldType)
                                    xTbl.Rows(0)(i) = DefaultValue
                                End If
                            End If
                        End If
                        ' The comma-to-dot step runs after any replacement, so computed values are
                        ' normalised too.
                        DefaultValue = Replace(DefaultValue, ",", ".")

                    Else
                        Debug.Assert(False)
                        bOK = False 'skip unknown data types
                    End If
                End If


                '----------------------------------------------------------------
                If sFullField = KeyField And KeyField Like "*ID" And KeyFieldType = "Integer" Then
                    ' An integer key whose name ends in "ID", for example OrderID, is not put in
                    ' the SET list, because it already identifies the row in the WHERE clause.
                    Debug.Assert(True)

                ElseIf FieldType = "Byte[]" Then
                    Debug.Assert(True)
                ElseIf bOK = True Then
                    If sFullField = "SendRegCode" Then
                        If CBool(DefaultValue) Then
                            bSendRegCode = True
                        End If
                    End If

                    ' Every kept column, empty ones included, goes into SET as "Field=literal", so
                    ' on edit each non-skipped column of the dataset is overwritten.
                    DefaultValue = Surround(DefaultValue, FieldType)

                    qtUpd_Values = qtUpd_Values + IIf(qtUpd_Values > "", ", ", "") +
                                                    sFullField + "=" + DefaultValue
                    qtIns_Names = qtIns_Names + IIf(qtIns_Names > "", ", ", "") + sFullField

                End If

            Next
        End If

        '---------------------------------------------------------------
        'Get the list of fields
        '--------------------------------------------------------------
        sFields = GetDbTableFields(ImportedTable, ";")

        ' GetDbTableFields returns the database table's fields joined by ";". Those the dataset
        ' lacks get their defaults added to the insert lists, so an INSERT can fill columns the
        ' client never sent.
        If sFields > "" Then

            arrFields = Split(sFields, ";")

            For i = 0 To UBound(arrFields)
                sFullField = "" : FieldType = "" : DefaultValue = "" : sDefaultValueDef = ""
                sFullField = arrFields(i)

                ' Contains returns the position of "|" in iCntChar. For "Description|String" that
                ' is 12, so FieldType becomes "String" and the name becomes "Description".
                If Contains(sFullField, "|", False, iCntChar) = True Then
                    'преобразует в "Description|String" и разделяет
                    FieldType = Mid(sFullField, iCntChar + 1)
                    sFullField = Left(sFullField, iCntChar - 1)
                End If

                'If it already exists in the dataset, skip it
                If xTbl.Columns.Contains(sFullField) Then
                    Debug.Assert(True)
                Else

                    ' No row is passed here, since the field is not in the dataset; only its name
                    ' and table drive the default.
                    DefaultValue = MDefaultValues.GetDefaultValue(ImportedTable, sFullField, "", Nothing, 0, sDefaultValueDef)
                    If DefaultValue > "" Then
                        If IsZero(DefaultValue) Then DefaultValue = "0"
                        DefaultValue = Surround(DefaultValue, FieldType)
                        qtIns_Names = qtIns_Names + IIf(qtIns_Names > "", ", ", "") + sFullField
                        qtIns_Values = qtIns_Values + IIf(qtIns_Values > "", ", ", "") + DefaultValue
                    End If
                End If
            Next
        End If

        '--------------------------------------------------------
        If bIDField Then
            If qtIns_Names > "" And qtIns_Values > "" Then

                ' No INSERT is built unless both the names list and the values list have text.
                Text = "INSERT INTO " & DbTable & " (" & qtIns_Names & ") VALUES (" & qtIns_Values & ")"
            End If

        ElseIf qtUpd_Values > "" Then
            ' When no SET pairs were collected, Text stays empty and no statement runs; the
            ' success path still follows.
            Where = KeyField & "=" & Surround(KeyFieldValue, KeyFieldType)

            '--------------------------------------------------------
            Text = "UPDATE " & DbTable & " SET " & qtUpd_Values & " WHERE " & Where
        End If

        ' Any database error text comes back in qtError, which decides the branch below.
        If Text > "" Then ExecSqlQuery(Text, Con, Trn, nRecordsAffected, , , False, qtError)


        ' On failure the code returns at once, so triggers, binary writes and the registration
        ' code never run for a failed statement, and KeyFieldValue is left unchanged.
        If qtError > "" Then

            '------------------------------------------------------------
            'Check for an unique index error
            '------------------------------------------------------------
            If LikesAny(qtError, False, "*duplicate*", "*повторяющихся значений в индексе*") = True Then
                ' A unique-index violation is recognised by an English or a Russian pattern in the
                ' error text and is replaced by the table's duplicate-value message.
                sMsg = DuplicateValueError(DbTable)
            Else
                sMsg = qtError
            End If

            '------------------------------------------------------------
            dsMain.ExtendedProperties.Add("Message", AddPrefix(sMsg, "ОШИБКА: "))

            ' ExtendedProperties.Add requires that the dataset does not already carry a "Message"
            ' property.
            Return dsMain

        Else
            '--------------------------------------------------------------------------------------
            If bIDField Then

                '--------------------------------------------------------------------------------------
                retCode = CDb.GetIdentity(DbTable)
                '------------------------------------------------------------------------------
                sSend = ProcessTriggers("add", xTbl, 0, "", EmailAddress)

                ' ProcessTriggers reports mail through EmailAddress. A value starting with "1"
                ' means a mail went out, and the address is the text from the third character on.
                ' When that text is empty, the session's LastEmailSentTo is used. An sSend of
                ' exactly "1" adds nothing to the message.
                sMsg = "Информация добавлена."
                If EmailAddress Like "1*" Then
                    MailAddrTo = Mid(EmailAddress, 3)
                    If MailAddrTo = "" Then If Not session1 Is Nothing Then MailAddrTo = session1("LastEmailSentTo")
                    sMsg = sMsg & " E-mail отправлен в " & MailAddrTo
                End If
                sMsg = sMsg & IIf(sSend = "1", "", " " & sSend)
            Else
                ' On edit the key is the one the client sent, so binaries and the registration
                ' code target the same record.
                retCode = KeyFieldValue
                '------------------------------------------------------------------------------
                sSend = ProcessTriggers("edit", xTbl, 0, "", EmailAddress, TriggerStr)

                '------------------------------------------------------------------------------
                sMsg = "Информация изменена."

                If EmailAddress Like "1*" Then
                    MailAddrTo = Mid(EmailAddress, 3)
                    If MailAddrTo = "" Then If Not session1 Is Nothing Then MailAddrTo = session1("LastEmailSentTo")
                    sMsg = sMsg & " E-mail отправлен " & MailAddrTo
                End If
                If TriggerStr > "" Then sMsg = sMsg & " " & TriggerStr

                '---------------------------------------------------------------
                'If an email was not sent off, the only way we can weed out
                'these messages is to check for a postive status message in
                'the about the result of the trigger condition, if the condition
                'was sent, we should get a message stating its been sent,
                'so this should work
                '---------------------------------------------------------------
                If sSend Like "1*" Then
                    ' A trigger result starting with "1" counts as success, and only other results
                    ' are added to the message.
                    Debug.Assert(True)
                Else
                    sMsg = sMsg & " " & sSend

                End If

            End If

            '------------------------------------------------------------------------------
            If sSend Like "ОШИБКА*" Then
                '------------------------------------------------------------------------------
                sMsg = sSend
            End If
            '------------------------------------------------------------------------------
            'Write files to db
            If BytesDic.Keys.Count > 0 Then
                ' Each deferred binary is written by field name into the record found by KeyField
                ' = retCode, which is the new identity after an INSERT.
                Dim i2 As Integer
                For i2 = 0 To BytesDic.Keys.Count - 1
                    sFullField = BytesDic.Keys(i2)
                    WriteBinaryIntoField(ImportedTable, sFullField, BytesDic(sFullField), KeyField, retCode)
                Next
            End If

            ' The registration-code step needs retCode to convert to an integer and the row to
            ' have RegCode, Product, ProductTitle, Version, LicenseType and ClientID columns.
            If bSendRegCode Then
                iGotKeyFieldValue = CInt(retCode)
                RegCode = xTbl.Rows(0)("RegCode").ToString
                If RegCode = "" Then
                    strProductID = xTbl.Rows(0)("Product").ToString
                    strProductTitle = xTbl.Rows(0)("ProductTitle").ToString
                    strVersion = xTbl.Rows(0)("Version").ToString
                    strLicenseType = xTbl.Rows(0)("LicenseType").ToString
                    If strProductID = "" AndAlso strLicenseType = "" Then strProductTitle = xTbl.Rows(0)("ProductTitle").ToString

                    RegCode = GenerateRegCode(strProductID, strVersion, strLicenseType, , strProductTitle)

                    ' The generated code is stored with a WHERE on ID, whatever KeyField is, and
                    ' copied into the row so the client sees it.
                    ExecSqlQuery("UPDATE " & DbTable & " SET RegCode = " & Quotes(RegCode) & " WHERE ID = " & iGotKeyFieldValue, Con, Trn, 0, False)

                    xTbl.Rows(0)("RegCode") = RegCode
                End If

                iClientID = xTbl.Rows(0)("ClientID").ToString
                emailAccountID = MApp.g_oConfig.EmailAccountID
                ' MailAddrTo is the address found in the trigger step. The result is "1" when the
                ' mail went out and otherwise a message, which is appended as it is.
                EmailAddress = SendEmailWithRegCodeToClient(iClientID, iGotKeyFieldValue, MailAddrTo, emailAccountID)
                ' SendRegCode is reset in the database and in the row, so a later save of the same
                ' record does not send the code again.
                ExecSqlQuery("UPDATE " & DbTable & " SET SendRegCode = 0 WHERE ID = " & iGotKeyFieldValue, Con, Trn, nRecordsAffected)
                xTbl.Rows(0)("SendRegCode") = False
                If EmailAddress = "1" Then
                    sMsg = sMsg & " Email с кодом отправлен на " & MailAddrTo
                Else
                    sMsg = sMsg & " " & EmailAddress
                End If
            End If

            '------------------------------------------------------------------------------
            dsMain.ExtendedProperties("KeyFieldValue") = retCode
            'Add a message to the dataset for the return client
            '------------------------------------------------------------------------------
            dsMain.ExtendedProperties.Add("Message", Trim(sMsg))
            '------------------------------------------------------------------------------
            Return dsMain
            '------------------------------------------------------------------------------
        End If

    End Function

End Module
