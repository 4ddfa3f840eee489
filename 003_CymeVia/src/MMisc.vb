#Region "Imports statements"
Imports System.Web

Imports IxbeVex.MStrings
Imports IxbeVex.MDatasets
Imports IxbeVex.MSql
Imports IxbeVex.MFiles
Imports IxbeVex.MRegistry
Imports IxbeVex.MAccounts
Imports IxbeVex.MProtect
Imports IxbeVex.MSystem
Imports IxbeVex.MNumbers
Imports IxbeVex.MWww
Imports IxbeVex.MDate
Imports IxbeVex.MEmails
Imports IxbeVex.MMisc
#End Region

#Region "History"
'2010/08/06

#End Region

''' <summary>
''' Helpers for error mail, license-code entry, SQL condition building, character conversion between
''' two Cyrillic tables, file names built from SQL formulas, and analysis of boolean expressions.
''' Settings are read and written through ReadDbSetting, WriteDbSetting and MySaveSetting. SQL is
''' built as plain strings and run through ExecSqlQuery or MyOpenDataTable. License entry changes
''' shared globals (g_sRegCode, g_sLicenseType, g_oConfig and the trial counters), which other code
''' is expected to read afterwards.
''' </summary>
Public Module MMisc

    Public Const SUM_OF_NUMBERS As Integer = 30

    ''' <summary>
    ''' Reads the SMTP host, port, login and password from database settings, then mails the error
    ''' number, description, SQL text and current time to fixed addresses, with sProcName passed
    ''' along as the subject argument.
    ''' </summary>
    Public Sub ErrorHandler(Optional sProcName As String = "", _
        Optional sSql As String = "", Optional sDbTable As String = "", _
            Optional iErrNumber As Integer = 0, Optional sErrDesc As String = "")

        Dim iPort As Integer
        Dim sEmailBody As String
        Dim sServerPort As String, sServerLogin As String, sServerPassword As String

        sServerPort = ReadDbSetting("SmtpServer", , Nothing, Nothing)
        ' Val gives 0 for an empty or non-numeric setting, so a missing port setting passes iPort
        ' = 0 to SendEmail.
        iPort = Val(ReadDbSetting("SmtpServerPort", , Nothing, Nothing))

        sServerLogin = ReadDbSetting("SmtpServerLogin", , Nothing, Nothing)
        sServerPassword = ReadDbSetting("SmtpServerPassword", , Nothing, Nothing)

        ' The parts of the body are separated by bare carriage returns (vbCr), not CR+LF.
        sEmailBody = "ErrNumber: " & iErrNumber & vbCr & "ErrDescription: " & sErrDesc & _
                vbCr & vbCr & "Just in case SQL: " & sSql & vbCr & vbCr & "Time: " & Now()

        SendEmail("support@vendor.example", "info@vendor.example", "", sProcName, _
            sEmailBody, "", sServerPort, sServerLogin, sServerPassword, iPort)

    End Sub

    ''' <summary>
    ''' Returns an empty string for empty or Nothing input. For a code accepted by CheckCode it
    ''' returns one fixed message, and for a rejected code a different fixed message. Any runtime
    ''' error jumps to L0 and returns the error text instead.
    ''' </summary>
    Public Function InputCode(ByVal sInputed As String) As String


        On Error GoTo L0
        Dim sLicense As String, sError As String

        InputCode = ""

        If sInputed > "" Then

            If CheckCode(sInputed) Then

                ' The globals are set before anything is persisted, so they stay updated even if a
                ' later write raises and control goes to L0.
                g_sRegCode = sInputed

                g_sLicenseType = GetLicenseType(sInputed)
                ' One upper-cased, encoded value is written both to the database setting and to
                ' the local "Settings" section under the same key "WebHash2". The config file
                ' receives the upper-cased plain code.
                sLicense = EncodeEx(UCase(sInputed))
                WriteDbSetting("WebHash2", sLicense)

                g_oConfig.AppLicense = UCase(sInputed)
                g_oConfig.WriteAllAttributesToXml()

                MySaveSetting("WebHash2", sLicense, "Settings")

                InputCode = Chr(203) & Chr(232) & Chr(246) & Chr(229) & Chr(237) & Chr(231) & Chr(232) & Chr(238) & Chr(237) & Chr(237) & Chr(251) & Chr(233) & " " & _
                            Chr(234) & Chr(238) & Chr(228) & " " & Chr(239) & Chr(240) & Chr(232) & Chr(237) & Chr(255) & Chr(242) & ". " & Chr(209) & Chr(239) & Chr(224) & Chr(241) & Chr(232) & Chr(225) & Chr(238) & " " & _
                            Chr(231) & Chr(224) & " " & Chr(239) & Chr(238) & Chr(234) & Chr(243) & Chr(239) & Chr(234) & Chr(243) & Chr(33)
                ' Accepting a code resets the trial globals: the days counter goes to 0 and the
                ' result flag to "1".
                g_lDaysPassed = 0
                g_sTrialResult = "1"

            Else

                InputCode = Chr(205) & Chr(229) & Chr(239) & Chr(240) & Chr(224) & Chr(226) & Chr(232) & Chr(235) & Chr(252) & Chr(237) & Chr(251) & Chr(233) & " " & Chr(234) & Chr(238) & Chr(228) & "!"

            End If

            If Int(6 * Rnd()) = 3 Then

                Debug.Assert(True)

            End If

        End If

        Exit Function

L0:

        ' Reached from any failing line after On Error GoTo L0. The result is a fixed prefix
        ' followed by the error number and description, e.g. "<prefix>5 Invalid procedure call".
        sError = CStr(Err.Number) & " " & Err.Description
        InputCode = "ОШИБКА: " & sError

    End Function

    ''' <summary>
    ''' Converts shell-style wildcards to SQL LIKE wildcards, e.g. "ab*c?" becomes "ab%c_". Any % or
    ''' _ already in the input is left unchanged.
    ''' </summary>
    Public Function PrepareForLike(ByVal sExp As String) As String
        PrepareForLike = Replace(Replace(sExp, "*", "%"), "?", "_")
    End Function

    ''' <summary>
    ''' Appends one condition only when sValue is non-blank, otherwise returns sWhereSqlExp
    ''' unchanged. The first condition starts with " WHERE " and later ones with " AND ".
    ''' sWhereSqlExp must not be Nothing because .Length is read. sOperator is concatenated with no
    ''' added spaces, so it should carry its own, e.g. " = ".
    ''' </summary>
    Public Function AddCondToWhereSqlExp(ByVal sWhereSqlExp As String, ByVal sField As String, ByVal sOperator As String, ByVal sValue As String) As String

        If Not sValue Is Nothing AndAlso sValue.Trim.Length > 0 Then

            If sOperator = "LIKE" Then
                ' For LIKE, the value is matched anywhere in the field: ("", "Name", "LIKE",
                ' "Ann") gives " WHERE Name  LIKE '%Ann%'".
                AddCondToWhereSqlExp = sWhereSqlExp & IIf(sWhereSqlExp.Length > 0, " AND ", " WHERE ").ToString & sField & "  LIKE '%" & ReplaceSingleQuotes(sValue) & "%'"

            Else
                AddCondToWhereSqlExp = sWhereSqlExp & IIf(sWhereSqlExp.Length > 0, " AND ", " WHERE ").ToString & sField & sOperator & Quotes(sValue, , , True) & " "
            End If

        Else
            AddCondToWhereSqlExp = sWhereSqlExp
        End If

    End Function

    ''' <summary>
    ''' Maps each character through two parallel tables: a character found at position k of sKoi is
    ''' replaced by the character at position k of sWin. Characters not found pass through
    ''' unchanged. Empty or Nothing input returns "".
    ''' </summary>
    Public Function FromKoiToWin(ByVal sIn) As String

        Dim i As Integer, k As Integer
        Dim ch As String, sWin As String, sKoi As String, sOut As String

        sOut = ""

        sWin = "йцукенгшщзхъфывапролджэячсмитьбюЙЦУКЕНГШЩЗХФЫВАПРОЛДЖЭЯЧСМИТЬБЮПЯ<>-е"
        sKoi = "КГХЛЕОЗЫЭЪИЯЖЩЧБРТПМДЦЬСЮУНЙФШВАкгхлеозыэъижщчбртпмдцьсюунйфшваеЕ``-_"

        If sIn > "" Then

            For i = 1 To Len(sIn)

                ch = Mid(sIn, i, 1)

                ' InStr with vbBinaryCompare is case-sensitive and returns the first match, so if
                ' a character appears twice in sKoi, its first position decides the output.
                k = InStr(sKoi, ch, vbBinaryCompare)

                If k > 0 Then
                    ch = Mid(sWin, k, 1)
                End If

                sOut = sOut & ch

            Next

            FromKoiToWin = sOut

        Else

            FromKoiToWin = ""

        End If

    End Function

    ''' <summary>
    ''' Reverse of FromKoiToWin using the same position pairing, sWin position k to sKoi position k.
    ''' </summary>
    Public Function FromWinToKoi(ByVal sIn) As String

        Dim i As Integer, k As Integer
        Dim ch As String, sWin As String, sKoi As String, sOut As String

        sOut = ""

        sWin = "йцукенгшщзхъфывапролджэячсмитьбюЙЦУКЕНГШЩЗХФЫВАПРОЛДЖЭЯЧСМИТЬБЮПЯ<>-"
        sKoi = "КГХЛЕОЗЫЭЪИЯЖЩЧБРТПМДЦЬСЮУНЙФШВАкгхлеозыэъижщчбртпмдцьсюунйфшваеЕ``-"

        If sIn > "" Then

            For i = 1 To Len(sIn)

                ch = Mid(sIn, i, 1)

                ' Only characters with code above 128 are looked up, so ASCII entries in the
                ' tables such as "<", ">" and "-" are never mapped and are copied as they are.
                If Asc(ch) > 128 Then

                    k = InStr(sWin, ch, vbBinaryCompare)

                    If k > 0 Then
                        ch = Mid(sKoi, k, 1)
                    End If
                End If

                sOut = sOut & ch
            Next

            FromWinToKoi = sOut

        Else

            FromWinToKoi = ""

        End If

    End Function

    ''' <summary>
    ''' Evaluates sFileFormula as a SQL column expression on one row of sDbTable and turns the
    ''' result into a file name with extension sExt inside sFolder. If no usable result is obtained,
    ''' the path is built from the folder (or the session's AppFolder) plus the caption (or the
    ''' table name) and sExt.
    ''' </summary>
    Public Function BuildFileNameByFormula(ByVal sFileFormula As String, ByVal sFolder As String, ByVal sDbTable As String, ByVal sTableCaption As String, ByVal sKeyFieldValue As String, ByVal sExt As String) As String

        Dim sSql As String
        Dim sProjectFolder As String
        Dim sRes As String = ""
        Dim sFileName As String = ""

        If sFileFormula = "" Then
            BuildFileNameByFormula = ""
            Exit Function
        End If

        If sFileFormula > "" Then

            ' For example, formula "Name + '.txt'", table Docs and key 5 give "SELECT TOP 1 Name +
            ' '.txt' FROM Docs WHERE ID = 5". With an empty key, the first row is used.
            sSql = "SELECT TOP 1 " & sFileFormula & " FROM " & sDbTable & IIf(sKeyFieldValue > "", " WHERE ID = " & sKeyFieldValue, "")

            sRes = ExecSqlQuery(sSql, , , , , , True)

            If sRes = "" Then
                ' The retry swaps "+" for "&", the string concatenation operator in Access SQL.
                ' Note that every "+" is replaced, including any inside literals.
                sSql = Replace(sSql, "+", "&")
                sRes = ExecSqlQuery(sSql, , , , , , False)
            End If

            If sRes = "" Then
                sSql = "SELECT " & sFileFormula & " FROM " & Brackets(sDbTable)
                ExecSqlQuery(sSql, , , , , , False)
            End If

            ' A result that is only an extension, such as ".txt", becomes "_.txt" so the file name
            ' part is not empty.
            If sRes Like ".???" Or sRes Like ".????" Then
                sRes = "_" & sRes
            End If

            If sRes > "" Then

                sRes = Replace(sRes, ":", "_")
                sRes = Replace(sRes, vbTab, "_")
                sRes = Replace(sRes, vbNullChar, "")

                If ContainsAny(sRes, False, vbCr, vbLf) Then
                    Debug.Assert(Not sRes Like "*.???")
                    ' A multi-line result keeps only the text before the first CR or LF.
                    sRes = BeforeNearestSubstr(sRes, True, vbCr, vbLf)
                End If

                ' Strips characters that Windows does not allow in file names, together with "[",
                ' "]" and "!". Colons and tabs were already turned into "_" above.
                sRes = RemoveSubstrs( _
                    sRes, True, "/", "*", "?", Chr(34), _
                        "<", ">", "|", vbTab, "[", "]", "!")

                ' sExt is appended only when the part after the last dot does not begin with sExt
                ' and the LikesAny pattern test on that part also fails.
                If Not AfterSubstrRev(sRes, ".", False, False, True) Like sExt & "*" Then

                    If Not LikesAny(AfterSubstrRev(sRes, "."), True, "*.???", "*.????") Then
                        sRes = sRes & sExt
                    End If

                End If

                sFileName = BuildPath(sFolder, sRes)

            End If

        End If

        If sRes = "" Then

            ' The fallback reads HttpContext.Current.Session, so it needs an active web request
            ' with a session. For example, folder "", caption "Orders" and ext ".xls" give
            ' AppFolder combined with "Orders.xls".
            sProjectFolder = HttpContext.Current.Session("AppFolder")

            sFileName = BuildPath( _
                   IIf(sFolder > "", sFolder, sProjectFolder), _
                       IIf(sTableCaption > "", sTableCaption, sDbTable) & sExt)

        End If

        BuildFileNameByFormula = sFileName

    End Function

    ''' <summary>
    ''' Decides whether an expression is a single comparison and reports the operator in
    ''' sOperator_out. Subqueries are replaced by a placeholder literal and bracketed content is
    ''' masked first, so operators inside them are not counted. With On Error Resume Next, a failing
    ''' step leaves sRes as it was.
    ''' </summary>
    Public Function IsSimpleBooleanExpression(ByVal sExpression As String, Optional ByVal bOnlyIfWithBrackets As Boolean = False, _
                                                                Optional ByRef sOperator_out As String = "") As Boolean

        On Error Resume Next

        Dim dt As DataTable, sSql As String, sRes As String
        Dim sExp As String
        Dim lDummy As Integer
        sRes = ""
        sExp = sExpression

        sOperator_out = ""

        sExp = ReplaceSubqueriesWithValues(sExp, "'<%nothing%>'")

        sExp = RemoveParentheses(sExp)
        sExp = ReplaceContentInParenthesesWithChars(sExp)

        ' ">=" and "<=" are tested before "=" because each contains "=". ">" and "<" must be
        ' surrounded by spaces so they do not match inside other operators.
        If InStr(sExp, ">=") > 0 Then
            sOperator_out = ">="
        ElseIf InStr(sExp, "<=") > 0 Then
            sOperator_out = "<="
        ElseIf InStr(sExp, "=") > 0 Then
            sOperator_out = "="
        ElseIf InStr(sExp, "<>") > 0 Then
            sOperator_out = "<>"
        ElseIf InStr(sExp, " > ") > 0 Then
            sOperator_out = ">"
        ElseIf InStr(sExp, " < ") > 0 Then
            sOperator_out = "<"
        End If

        If sOperator_out > "" Then

            ' The expression counts as simple only if the operator occurs exactly once: "A >= 5"
            ' gives True, while "A = 1 AND B = 2" finds "=" twice and gives False.
            If SubstringCount(sExp, sOperator_out) = 1 Then
                sRes = 1
            Else
                sRes = ""
            End If

        End If

        If sRes = "" Then

            If sExp Like "* LIKE *" Then

                ' The LIKE case is settled by the database. Access evaluates "SELECT (expr)"
                ' directly to a value. Other engines return the row of 1 only when the WHERE
                ' condition holds.
                If AccessCurrent Then
                    sSql = "SELECT " & Parentheses(sExp)
                Else
                    sSql = "SELECT 1 WHERE " & Parentheses(sExp)
                End If

                dt = MyOpenDataTable(sSql)

                Debug.Assert(MyRecordCount(dt) = 1)

                If DataTableIsOpen(dt) Then

                    sRes = GetFieldValue(dt, "")

                    Debug.Assert(EqualsAny(sRes, "0", "1"))

                    If sRes = "1" Then

                        sOperator_out = "LIKE"

                        Debug.Assert(SubstringCount(sExp, sOperator_out) = 1)

                    End If

                End If

            End If

        End If

        ' sRes is "1", "0" or "" at this point, and CBoolPS turns it into the result.
        IsSimpleBooleanExpression = CBoolPS(sRes)

    End Function

    ''' <summary>
    ''' Replaces bracketed field references with values from QueryTableValue for the row identified
    ''' by sKeyFieldValue. The form is chosen once: if any qualified [Table].[Field] reference
    ''' exists, only that form is processed and plain [Field] references stay. Each pass replaces
    ''' the first occurrence, for at most 100 passes. Blank input returns "".
    ''' </summary>
    Public Function ReplaceSomethingInBracketsWithValues(ByVal sExp As String, ByVal sDbTable As String, ByVal sKeyFieldValue As String) As String

        '         NB! Всё, что в экспрешне обозначено как поле таблицы должно письваться в косвенных скобках: [...]!
        '         NB! Плоский текст в экспрешне должен быть ограничен указателями одинарной кавычки, даже если это число.

        Dim sValue As String, sField As String, sFieldType As String
        Dim iCount As Integer

        ReplaceSomethingInBracketsWithValues = ""

        If Trim(sExp) = "" Then
            Exit Function
        End If

        ReplaceSomethingInBracketsWithValues = sExp

        If ReplaceSomethingInBracketsWithValues Like "*[[]*[]].[[]*[]]*" Then

            For iCount = 0 To 99

                sFieldType = ""
                sValue = ""

                If ReplaceSomethingInBracketsWithValues Like "*[[]*[]].[[]*[]]*" Then

                    ' In the qualified form, the sDbTable argument is overwritten by the table
                    ' name found in the text.
                    sDbTable = AfterAndBeforeSubstr(ReplaceSomethingInBracketsWithValues, "[", "].", , , , , 1)
                    sField = AfterAndBeforeSubstr(ReplaceSomethingInBracketsWithValues, ".[", "]", , , , , 1)

                    sValue = QueryTableValue(sDbTable, sField, sKeyFieldValue, sFieldType)

                    ReplaceSomethingInBracketsWithValues = Replace(ReplaceSomethingInBracketsWithValues, "[" & sDbTable & "].[" & sField & "]", _
                        Surround(sValue, sFieldType, "NULL", True, True, "'", "", False), 1, 1)

                Else

                    Exit For

                End If

            Next

        ElseIf ReplaceSomethingInBracketsWithValues Like "*[[]*?*[]]*" Then

            For iCount = 0 To 99

                sFieldType = ""
                sValue = ""

                If ReplaceSomethingInBracketsWithValues Like "*[[]*?*[]]*" Then

                    sField = AfterAndBeforeSubstr(ReplaceSomethingInBracketsWithValues, "[", "]", , , , , 1)
                    sValue = QueryTableValue(sDbTable, sField, sKeyFieldValue, sFieldType)
                    sValue = Surround(sValue, sFieldType, "NULL", True, True, "'", "", False)

                    ' A numeric value next to the "&" concatenation operator is wrapped in single
                    ' quotes so it is joined as text.
                    If IsNumeric(sValue) Then
                        If EndsWith(Trim(BeforeSubstr(ReplaceSomethingInBracketsWithValues, "[" & sField & "]", False, 1, True, True, False)), "&", False) Or _
                            StartsWith(Trim(AfterSubstr(ReplaceSomethingInBracketsWithValues, "[" & sField & "]", False, 1, False, False, 1)), "&", False) Then
                            sValue = Quotes(sValue, "'", False, True)
                        End If
                    End If

                    ReplaceSomethingInBracketsWithValues = Replace(ReplaceSomethingInBracketsWithValues, "[" & sField & "]", sValue, 1, 1)

                Else

                    Exit For

                End If

            Next

        End If

    End Function

    ''' <summary>
    ''' Returns sSql with leading and trailing spaces removed. Nothing else in this body reads
    ''' bAllowDbQuery.
    ''' </summary>
    Public Function ProcessBoolenExpressions(ByVal sSql As String, Optional ByVal bAllowDbQuery As Boolean = False) As String

        On Error Resume Next

        Dim sRes As String
        Dim sExp As String

        sRes = ""

        sExp = sSql

        ProcessBoolenExpressions = Trim(sExp)

    End Function

End Module
