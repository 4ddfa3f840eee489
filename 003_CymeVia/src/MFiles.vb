' Runs custom commands by name and splits a command line into a file part and its translated
' arguments. ExecuteCustomCommand reads the table name and first key value from dtA, then branches
' on the upper-cased command name. SQL text, or a variable looked up in dicVarsTable, is arranged
' and run through CMenu, and template documents are produced. Single-line script calls for opening
' files, message boxes, e-mail and SMS are also handled there. The OPENFILE script path passes its
' text to TranslateCommandLineParams, which returns the file part and hands the rebuilt arguments
' back through its ByRef parameter. Both functions run under On Error Resume Next, so a failing
' statement is skipped rather than raised.
Imports IxbeVex.MFiles
Imports IxbeVex.MStrings
Imports IxbeVex.MSql
Imports IxbeVex.MNumbers
Imports IxbeVex.MVBScript

Public Module MFiles

    ''' <summary>
    ''' Returns a value only for DOCUMENTBYTEMPLATE (the string from CMenu.DocumentByTemplate) and
    ''' ExecuteSQL (the result of CMenu.ExecuteSQL); the other branches return Nothing. dtA is ByRef
    ''' so CMenu.ExecuteSQL can work on the caller's table.
    ''' </summary>
    Public Function ExecuteCustomCommand(ByVal sCommand As String, ByVal sParameter As String, _
                                         Optional ByVal sButtonKey As String = "", Optional ByVal bShiftKeyPressed As Boolean = False, _
                                         Optional ByVal sCalledFrom As String = "", Optional ByRef dtA As DataTable = Nothing, _
                                         Optional ByVal dicVarsTable As Object = Nothing, Optional ByVal dicParams As Object = Nothing) As Object

        On Error Resume Next
        Dim iErrorNumber As Integer, iMsgButtons As Integer
        Dim bOpenFile As Boolean, sExtension As String
        Dim sProcedureName As String = "", sParams As String = "", sProcedureParams As String = ""
        Dim sExecFileName As String, sCommandParams As String = "", sMsgBoxText As String = "", sMsgBoxTitle As String = ""
        Dim sEmailParams As String = "", iExitCode As Integer, sSQL As String
        Dim sCustomCommandUCase As String, sNotFoundMessage As String, sDbTableNames As String
        Dim sErr_Description As String, oResult As Object = Nothing
        Dim sContainsMathOperator As String, sMathOperator As String = ""
        Dim iParamsCount As Integer
        Dim sNewCommand As String = ""

        If sParameter = "?" Then Return Nothing     'Для подгрузки параметров не надо
        sCustomCommandUCase = UCase(sCommand)
        Dim sTableName As String, sDataField As String
        Dim sKeyValue As String

        ' The table name, the first column's name and that column's value in the first row
        ' identify the current record for the template and SQL branches. Under On Error Resume
        ' Next, a missing table or row skips these assignments and leaves the values empty.
        sTableName = dtA.TableName
        sDataField = dtA.Columns.Item(0).ColumnName
        sKeyValue = CType(dtA.Rows(0).Item(sDataField), String)
        If Not dicParams Is Nothing Then iParamsCount = dicParams.Count

        ' Matching is case-insensitive because the command is upper-cased first and each Case
        ' label is upper case.
        Select Case sCustomCommandUCase

            Case "OPENFILE", "EXECUTEFILE", "RUNFILE", "OPENFILEANDREFRESH"
                sExtension = GetFileExtention(sParameter, False)
                If EqualsAnyEx(sExtension, False, "vbs", "exe") Then
                End If
                If bOpenFile Then
                End If

            Case "SHOWTOOTH"
                ' oResult is still Nothing here, so this command returns Nothing without doing
                ' anything else.
                Return oResult

            Case "DOCUMENTBYTEMPLATE"
                sEmailParams = CMenu.DocumentByTemplate(sParameter, False, "", sTableName, sKeyValue, dtA, 0, sCalledFrom)
                oResult = sEmailParams

            Case UCase("ExecuteSQL")
                If IsInQuotes(sParameter, True, False) Then
                    sContainsMathOperator = ReplaceContentInDblQuotesWithChars(sParameter, True, "X", False)
                    If ContainsMathOperator(sContainsMathOperator, sMathOperator, 0, False) Then
                    End If
                    ' Only a parameter wrapped in quotes is unquoted, so unquoted SQL text reaches
                    ' the checks below unchanged.
                    sParameter = RemoveQuotes(sParameter, False, False)
                End If
                sSQL = sParameter
                Debug.Assert(Len(sParameter) < 4000)

                ' Проверяем - если параметр - команда SQL, то исполняем её. Если это имя переменной класса, то получаем её значение	
                If IsSqlCommand(sSQL, True, "") Then
                    Debug.Assert(True)
                ElseIf dicVarsTable.ContainsKey(sSQL) Then
                    sSQL = dicVarsTable(sSQL)
                End If

                sSQL = ArrangeSql(sSQL, False, True, True, "", sCalledFrom, "")
                Debug.Assert(Len(sSQL) < 4000)
                ' iErrorNumber is handed to CMenu.ExecuteSQL along with dtA and the caller name.
                oResult = CMenu.ExecuteSQL(sSQL, dtA, iErrorNumber, sCalledFrom)
                ' For action queries started from a toolbar button, every table the SQL names is
                ' gathered into one string separated by ";".
                If IsActionQuery(sSQL, "") Then
                    If sCalledFrom = "ToolbarButtonClick" Then sDbTableNames = GetAllDbTablesInSql(sSQL, ";", True)
                End If

            Case "VBSCRIPT"
                Dim VBS As New CVBScript, dtAngles As Object = Nothing, sBracketBefore As String = ""
                Dim sFunction_Name As String = "", bContainsQuotes As Boolean, bSpaceAdded As Boolean
                sNewCommand = sParameter

                ' The known-function shortcuts apply only to single-line text; a command
                ' containing CR or LF skips them, so sFunction_Name and sBracketBefore stay empty.
                If Not ContainsAny(sNewCommand, True, vbCr, vbLf) Then
                    If StartsWithKnownFunction(sNewCommand, sParams, sFunction_Name, sBracketBefore) Then
                        If UCase(sFunction_Name) = "OPENFILE" Then
                            ' The text after the function name is split by
                            ' TranslateCommandLineParams into the file and its arguments.
                            ' Bracketed bookmarks in the arguments are then turned into angle form
                            ' so the angle-bookmark replacement can fill them.
                            sExecFileName = Trim(AfterSubstr(sNewCommand, sFunction_Name, False, 1, False, False, 1, 0))
                            sExecFileName = TranslateCommandLineParams(sExecFileName, sCommandParams, "")
                            sCommandParams = ReplaceBracketsForAngles(sCommandParams)
                            If ContainsBookmarksInAngles(sCommandParams, "<", ">", False, True) Then
                                sCommandParams = ReplaceSomethingInAngles(sCommandParams, Nothing, 0, "", "no", True, True, True)
                            End If
                            If iExitCode <= 32 Then
                                sNotFoundMessage = "Файл " & sExecFileName & " не найден!"
                            End If
                            Return Nothing
                        End If
                        If UCase(sFunction_Name) = "MSGBOX" Then
                            ' ParseMsgBoxParameters fills text, button flags and title from the
                            ' script call, and these feed MsgBox directly.
                            VBS.ParseMsgBoxParameters(sNewCommand, sMsgBoxText, iMsgButtons, sMsgBoxTitle, dtAngles, dicVarsTable)
                            MsgBox(sMsgBoxText, iMsgButtons, sMsgBoxTitle)
                            Return Nothing
                        End If
                        If UCase(sFunction_Name) = "SENDEMAIL" Then
                            ' E-mail and SMS share one pattern: split the procedure name from its
                            ' argument list, fill any angle bookmarks through
                            ' ReplaceSomethingInAngles, then hand the arguments to the sender.
                            DivideProcedureAndParams(sNewCommand, sProcedureName, sProcedureParams)
                            If ContainsBookmarksInAngles(sProcedureParams, "<", ">", False, True) Then
                                sProcedureParams = ReplaceSomethingInAngles(sProcedureParams, dtAngles, 0, "", "?", True, True, True)
                            End If
                            ParseEmailInfoAndSend(sProcedureParams, Nothing, "", "", Nothing, "", 0, 0)
                            Return Nothing
                        End If
                        If UCase(sFunction_Name) = "SENDSMS" Then
                            DivideProcedureAndParams(sNewCommand, sProcedureName, sProcedureParams)
                            If ContainsBookmarksInAngles(sProcedureParams, "<", ">", False, True) Then
                                sProcedureParams = ReplaceSomethingInAngles(sProcedureParams, dtAngles, 0, "", "?", True, True, True)
                            End If
                            ParseSmsInfoAndSend(sProcedureParams, Nothing, "", Nothing)
                            Return Nothing
                        End If
                    End If
                End If
                ' sBracketBefore reports what followed the function name. For "Foo a, b" with a
                ' space, Mid from position 4 and Trim leave "a, b". For "Foo(a, b)" ending in ")",
                ' the result is "(a, b)".
                If sBracketBefore = " " Then
                    sNewCommand = Trim(Mid(sNewCommand, Len(sFunction_Name) + 1))
                ElseIf sBracketBefore = "(" And EndsWith(sNewCommand, ")", False) Then
                    sNewCommand = Trim(Mid(sNewCommand, Len(sFunction_Name) + 1))
                    bContainsQuotes = True
                End If
                If bSpaceAdded Then
                End If

            Case Else
                ' For any other non-empty command name, Err is read after the existence check.
                ' Because Err is not cleared anywhere in this function, it reports the last error
                ' raised since entry, formatted as "number: description".
                If sCommand > "" Then
                    If ProgramCommandExists(sCommand, "") Then
                        If sParameter > "" Then
                        End If
                    End If
                    iErrorNumber = Err.Number
                    If iErrorNumber Then
                        sErr_Description = iErrorNumber & ": " & Err.Description
                        Debug.Assert(Day(Now) = 15)
                        Debug.Assert(sCalledFrom = "Trigger" Or Day(Now) = 22)
                    Else
                        Debug.Assert(True)
                    End If
                End If

        End Select

        Return oResult

    End Function

    Public Function TranslateCommandLineParams(ByVal sCommandLine As String, ByRef sParamsTranslated_out As String, _
                                               Optional ByVal sCurDbTable As String = "") As String

        ' Errors are suppressed, so a failing helper call leaves the variables it would have set
        ' unchanged.
        On Error Resume Next
        Dim sSeparators() As String, sParamArray() As String, bEnclosedInApostrophe As Boolean
        Dim i As Integer, sParam As String, sSeparator As String = ""
        Dim sText As String, sFirstChar As String, iCountOfQuotes As Integer
        Dim sParams As String = "", sTranslated As String, oBind As Object, sResult As String

        ' The out parameter is cleared first, so every early return leaves it empty unless a
        ' branch below has already filled it.
        sParamsTranslated_out = ""
        If Trim(sCommandLine) = "" Then Return ""

        ' Only single-line text with a dot, three or four characters and then a space, such as
        ' "a.exe /x" or "b.xlsx /x", is split. Anything else, such as "notepad", is returned
        ' unchanged with empty arguments.
        If LikesAny(sCommandLine, True, "*.??? *", "*.???? *") And Not Contains(sCommandLine, vbCr, False, 0) Then
            Debug.Assert(True)
        Else
            Return sCommandLine
        End If

        Dim iPos As Integer
        Dim sLine As String

        sLine = sCommandLine
        sFirstChar = Left(sLine, 1)
        iCountOfQuotes = SubstringCount(sLine, Chr(34), False, Nothing)
        Debug.Assert(iCountOfQuotes Mod 2 = 0)

        If sFirstChar <> Chr(34) Then
            ' The cut is made at iPos: Left to iPos + 3 keeps the dot and a three-character
            ' extension, and Mid from iPos + 4 takes the rest. For "app.exe /a", a dot at 4 gives
            ' "app.exe" and "/a". The file part is returned at once unless it still holds angle
            ' bookmarks.
            If sLine Like "*.??? *" Then
                If IsEvenNumber(iCountOfQuotes) Then
                    iPos = GetPatternIn(sLine, ".??? ", False, 1)
                    If iPos > 0 Then
                        sParamsTranslated_out = Trim(Mid(sLine, iPos + 4))
                        sLine = Trim(Left(sLine, iPos + 3))
                        If ContainsBookmarksInAngles(sLine, "<", ">", False, True) Then
                        Else
                            Debug.Assert(sParamsTranslated_out = sParamsTranslated_out)
                            Return sLine
                        End If
                        Debug.Assert(Not ContainsAny(sParamsTranslated_out, True, "<", ">"))
                    End If
                End If
            End If
        End If

        ' A line quoted end to end with exactly two quotes, such as "C:\My App\run.exe", just
        ' loses the quotes. Otherwise the closing quote ends the file part: for "a.exe" /x the
        ' closing quote is at 7, so the file becomes a.exe and the arguments "/x".
        If sFirstChar = Chr(34) Then
            If Right(sLine, 1) = Chr(34) Then
                If iCountOfQuotes = 2 Then
                    sLine = Mid(sLine, 2)
                    sLine = RemoveRight(sLine, 1)
                    bEnclosedInApostrophe = True
                End If
            End If

            If bEnclosedInApostrophe = False Then
                iPos = InStr(2, sLine, Chr(34))
                If iPos > 0 Then
                    sLine = Left(sLine, iPos)
                    sLine = RemoveQuotation(sLine)
                    sParamsTranslated_out = Trim(Mid(sCommandLine, iPos + 1))
                    ' Quoted-file arguments go on to the splitting below only if they hold angle
                    ' or bracket bookmarks; otherwise the unquoted file is returned with the
                    ' arguments as found.
                    If ContainsBookmarksInAngles(sParamsTranslated_out, "<", ">", False, True) Or ContainsBookmarksInBrackets(sParamsTranslated_out, False) Then
                        Debug.Assert(True)
                    Else
                        Return sLine
                    End If
                End If
            End If
        End If

        ' The separator is chosen by priority: " /" first, then " '", then a space before a double
        ' quote, then " <". Only the first kind found is used to split.
        iPos = InStr(1, sLine, " /")
        If iPos > 0 Then sSeparator = " /"
        If iPos = 0 Then
            If InStr(1, sLine, " '") > 0 Then
                iPos = InStr(1, sLine, " '")
                sSeparator = " '"
            Else
                If InStr(1, sLine, " """) > 0 Then
                    iPos = InStr(1, sLine, " """)
                    sSeparator = " """
                Else
                    If InStr(1, sLine, " <") > 0 Then
                        iPos = InStr(1, sLine, " <")
                        sSeparator = " <"
                    End If
                End If
            End If
        End If

        Debug.Assert(Not ContainsBrackets(sLine, "[", "]") Or Day(Now) = 1)

        If ContainsBookmarksInAngles(sLine, "<", ">", False, True) Then
            ' Angle bookmarks in the line are filled before splitting, and an outer pair of quotes
            ' left by the fill is removed.
            sLine = ReplaceSomethingInAngles(sLine, Nothing, 0, "", "?", True, True, True)
            If IsInQuotes(sLine, True, True) Then sLine = RemoveQuotes(sLine, False, False)
        End If

        'Удаляем конкатенацию строк (вида ' & ', " & ", ' + ' и " + "), иначе неправильно сработает Split
        sLine = Replace(sLine, "' & '", "")
        sLine = Replace(sLine, "' + '", "")
        sLine = Replace(sLine, """ & """, "")
        sLine = Replace(sLine, """ + """, "")
        ' Removing the concatenation operators shifts text, so the separator position is found
        ' again in the shortened line.
        If iPos > 0 And InStr(1, sLine, sSeparator) > 0 Then iPos = InStr(1, sLine, sSeparator)

        If iPos > 0 Then
            ' sParams starts at the separator itself, so element 0 of the Split is empty and is
            ' skipped. When no separator was found, the arguments already cut off above are used,
            ' split by an empty separator.
            sParams = Mid(sLine, iPos)
        ElseIf sParamsTranslated_out > "" Then
            sParams = sParamsTranslated_out
        End If

        If sParams > "" Then
            ' For "book.xlsx /r /t x y", the pieces are "", "r" and "t x y". The piece with spaces
            ' is wrapped in double quotes, the join gives "/r /""t x y""", and the file part
            ' becomes "book.xlsx".
            sSeparators = Split(sParams, sSeparator)
            Debug.Assert(UBound(sSeparators) >= 0)
            ReDim sParamArray(UBound(sSeparators))

            For i = 0 To UBound(sSeparators)
                sText = "" : sParam = "" : sTranslated = "" : sResult = "" : oBind = Nothing : bEnclosedInApostrophe = False
                sText = Trim(sSeparators(i))

                If sText > "" Then
                    ' An argument written as <Name> or <A>.<B> is rewritten as [Name] or [A].[B]
                    ' so it takes the bracket branch below.
                    If Left(sText, 1) = "<" And Right(sText, 1) = ">" Then
                        sText = ReplaceStartSubstr(sText, "<", "[", True)
                        sText = ReplaceEndSubstr(sText, True, ">", "]")
                        sText = Replace(sText, ">.<", "].[")
                    End If
                    If ContainsAll(sText, "[", "]") Then
                        If bEnclosedInApostrophe = False Then   'Only if a string hasn't been enclosed in quotes yet
                            If sTranslated = "" Then
                                ' Bracketed arguments are replaced by the value
                                ' CDb.GetGlobalConstant returns for them.
                                sTranslated = CDb.GetGlobalConstant(sText, "", bEnclosedInApostrophe, "", "", Nothing, Nothing)
                            End If
                            If bEnclosedInApostrophe = False Then
                            End If
                        End If
                    ElseIf EndsWith(sText, "'", False) And Not StartsWith(sText, "'", False) And SubstringCount(sText, "'", False, Nothing) = 1 And Trim(sSeparator) = "'" Then
                        ' With the " '" separator, "run.xlsx 'a b' 'c'" splits into "a b'" and
                        ' "c'". The single trailing apostrophe is dropped, giving "a b" and "c".
                        sTranslated = RemoveEndSubstr(sText, "'", False, True)
                    Else
                        sTranslated = sText
                    End If
                    sParamArray(i) = sTranslated

                    ' Arguments containing spaces are wrapped again so they stay one argument:
                    ' apostrophes for the apostrophe separator, otherwise double quotes with inner
                    ' double quotes doubled, unless already quoted.
                    If Contains(sParamArray(i), " ", False, 0) Then
                        If Trim(sSeparator) = "'" Then
                            sParamArray(i) = "'" & sParamArray(i) & "'"
                        ElseIf IsInQuotes(sParamArray(i), False, False) = False Then
                            If InStr(1, sParamArray(i), Chr(34)) > 0 Then
                                sParamArray(i) = Replace(sParamArray(i), Chr(34), Chr(34) & Chr(34))
                                sParamArray(i) = Chr(34) & sParamArray(i) & Chr(34)
                            Else
                                sParamArray(i) = Chr(34) & sParamArray(i) & Chr(34)
                            End If
                        End If
                    End If

                End If
            Next

            If sSeparator = " '" Then
                ' Apostrophe-separated arguments are joined with plain spaces, because each one
                ' has already been re-wrapped in apostrophes where needed.
                sParamsTranslated_out = Trim(Join(sParamArray, " "))
            Else
                sParamsTranslated_out = Trim(Join(sParamArray, sSeparator))
            End If

            If sParamsTranslated_out > "" Then
                If sSeparator = " /" And Not StartsWith(Trim(sParamsTranslated_out), "/", False) Then
                    ' The leading "/" is lost with the empty first element, so it is added back
                    ' when missing.
                    sParamsTranslated_out = AddPrefix(sParamsTranslated_out, "/")
                End If
                ' A single argument that is an apostrophe-quoted web address is passed back
                ' without the apostrophes.
                If StartsWith(sParamsTranslated_out, "'http", False) And IsInApostrophe(sParamsTranslated_out, True) Then
                    sParamsTranslated_out = RemoveQuotes(sParamsTranslated_out, False, False)
                End If
            End If

            If iPos > 0 Then
                ' The file part is everything before the separator, trimmed and unquoted.
                sLine = Trim(Left(sLine, iPos - 1))
            End If
            If IsInQuotes(sLine, True, False) Then sLine = RemoveQuotes(sLine, False, False)
        End If
        Debug.Assert(Not ContainsBrackets(sLine, "[", "]") Or Day(Now) = 18)

        Return sLine

    End Function

End Module
