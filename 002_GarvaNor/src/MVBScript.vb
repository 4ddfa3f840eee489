' Splits script call lines into a procedure name and its argument values, and supplies the lists
' of command names the script language recognises. FillParamsOfProc is a narrower entry point into
' FillParamsByLine, which fills up to twelve ByRef outputs from a call such as Foo(a, "b") or a
' named form such as A:=1, B:=2. DivideProcedureAndParams cuts the leading name off a code line so
' its remainder can go to the parameter parser. GetProgramCommands and GetVbaFunctions return
' fixed "~"-delimited name lists. None of these methods keeps state between calls.
Partial Public Module MVBScript

    ''' <summary>
    ''' Fills up to seven outputs from a parameter line and leaves every value's quotation marks in
    ''' place.
    ''' </summary>
    Public Sub FillParamsOfProc(sLineWithNamesParams As String,
                             ByRef sParam1_out As String,
                             Optional ByRef sParam2_out As String = "",
                             Optional ByRef sParam3_out As String = "",
                             Optional ByRef sParam4_out As String = "",
                             Optional ByRef sParam5_out As String = "",
                             Optional ByRef sParam6_out As String = "",
                             Optional ByRef sParam7_out As String = "")
        ' Receive the eighth to twelfth values from FillParamsByLine; they are discarded, so any
        ' arguments past the seventh are lost to the caller.
        Dim s2 As String = ""
        Dim s3 As String = ""
        Dim s4 As String = ""
        Dim s5 As String = ""
        Dim s6 As String = ""

        ' Passing False for bRemoveQuotes skips both quote-stripping steps in FillParamsByLine, so
        ' a quoted argument arrives with its quotes.
        FillParamsByLine(sLineWithNamesParams,
                         sParam1_out, sParam2_out, sParam3_out, sParam4_out, sParam5_out, sParam6_out, sParam7_out,
                         s2, s3, s4, s5, s6,
                         False)
    End Sub

    ''' <summary>
    ''' Parses a parameter line into at most twelve values, assigned to the outputs in the order
    ''' they appear in the line, whether the line is positional ("a, b") or named ("A:=a, B:=b"). In
    ''' the named form the names are never used to pick a slot: "B:=2, A:=1" gives sParam1_out = "2"
    ''' and sParam2_out = "1".
    ''' </summary>
    Public Sub FillParamsByLine(sLineWithNamesParams As String,
                             ByRef sParam1_out As String,
                             Optional ByRef sParam2_out As String = "",
                             Optional ByRef sParam3_out As String = "",
                             Optional ByRef sParam4_out As String = "",
                             Optional ByRef sParam5_out As String = "",
                             Optional ByRef sParam6_out As String = "",
                             Optional ByRef sParam7_out As String = "",
                             Optional ByRef sParam8_out As String = "",
                             Optional ByRef sParam9_out As String = "",
                             Optional ByRef sParam10_out As String = "",
                             Optional ByRef sParam11_out As String = "",
                             Optional ByRef sParam12_out As String = "",
                             Optional bRemoveQuotes As Boolean = True)
        ' With errors suppressed, a helper that throws skips only its own statement, so an output
        ' can stay empty or keep a half-processed value instead of the call failing.
        On Error Resume Next

        ' Every output is cleared first, so slots with no matching argument come back as "" rather
        ' than keeping the caller's old value.
        sParam1_out = ""
        sParam2_out = ""
        sParam3_out = ""
        sParam4_out = ""
        sParam5_out = ""
        sParam6_out = ""
        sParam7_out = ""
        sParam8_out = ""
        sParam9_out = ""
        sParam10_out = ""
        sParam11_out = ""
        sParam12_out = ""

        ' A blank or whitespace-only line leaves all twelve outputs empty.
        If Trim(sLineWithNamesParams) = "" Then
            Exit Sub
        End If

        Dim sAllParams_() As String
        Dim sParams_() As String
        Dim sParamsMoved_() As String
        Dim iParamPosition As Integer, iNumParams As Integer, i As Integer, iParamStartPos As Integer, iParamEndPos, iParamCount As Integer, iCountOut_ As Integer
        Dim sParamsPosition As String = ""

        Dim sLine As String, tParam As String, sValue As String, sQuote_ As String
        Dim sAllParam As String, sParams As String, sParamsLine As String = ""

        ' Starting with one empty element means the copy step below always finds index 0, even if
        ' no branch stores a value; the first stored value overwrites that element.
        ReDim sParamsMoved_(0)

        sLine = Trim(sLineWithNamesParams)

        ' A line wrapped whole in parentheses, e.g. "(a, b)", is unwrapped before any other test.
        If IsInParenthesis(sLine, "(", ")") Then
            sLine = RemoveParentheses(sLine, "(", ")")
        End If

        ' Treats the line as a call only when "(" comes before any space or comma and the line
        ' ends with ")". For "Foo(a, b)" the text inside the brackets, "a, b", replaces the line.
        ' For "x + f(1)" the space comes first, so the line is kept as is.
        If GetNearestSubstr(sLine, {" ", ",", "("}) = "(" Then
            If EndsWith(sLine, ")") Then
                ' The Like pattern rejects a prefix holding any character outside the A-z range,
                ' digits or underscore. The A-z range also spans the few symbols that lie between
                ' "Z" and "a".
                If Not BeforeSubstr(sLine, "(", , , True, , , iParamStartPos) Like "*[!A-z0-9_]*" Then
                    iParamEndPos = GetClosingParenthesisIn(sLine, iParamStartPos + 1)
                    sLine = MyMid(sLine, iParamStartPos + 1, iParamEndPos - 1)
                End If
            End If
        End If
        ' Starts below zero so the first increment stores at index 0.
        iParamCount = -1

        ' "A:=1, B:=""x, y""" splits into "A", "1, B" and """x, y""". Each block after the first
        ' holds one value followed by the next parameter's name.
        sAllParams_ = Split(sLine, ":=")                                   'Разделяем строку на блоки сначала по присваиванию ("ИмяПараметра:="),.

        'Если в строке есть ":=", то ...
        If UBound(sAllParams_) > 0 Then
            ' One pass per ":=", taking the value from block i + 1; the final block has no name
            ' after it.
            For i = 0 To UBound(sAllParams_) - 1

                'Имя текущего параметра отделяем от конца предыдущего блока строки слева по ",", если еще не отделилось (для первого блока ничего не отделится)...
                tParam = sAllParams_(i)
                If Contains(tParam, ",") Then tParam = Trim(AfterSubstrRev(tParam, ","))

                'Значение текущего пар-ра отделяем от начала следующего блока строки справа по ","...
                sValue = sAllParams_(i + 1)
                ' A value opening with a quote runs to its closing quote, so commas inside it are
                ' kept. In the example, block 2 yields x, y without its quotes, whatever
                ' bRemoveQuotes says.
                If StartsWithQuote(sValue, sQuote_) Then
                    sValue = Mid(sValue, 2)
                    sValue = BeforeSubstr(sValue, sQuote_,,, True, True, , iCountOut_)
                Else
                    ' An unquoted value ends at the last comma of its block, dropping the next
                    ' parameter's name. In the example, "1, B" gives "1".
                    sValue = BeforeSubstrRev(sValue, ",")
                End If

                'Забиваем значение в массив...
                iParamCount = iParamCount + 1
                ReDim Preserve sParamsMoved_(iParamCount)
                sParamsMoved_(iParamCount) = sValue

            Next
        Else

            'Если параметры вообще отделены только запятыми, то закончили (перешли на следующий шаг - парс параметров, то бишь без присвоения параметров)...
            'Если же строки не разделены запятыми, а в начале каждого параметра ':=' присутствует, то продолжаем...

            sParams = ReplaceContentInQuotesWithChars(sLine, True)
            sParams = ReplaceContentInQuotesWithChars(sParams, True, """", " ")
            sParams = ReplaceContentInParenthesesWithChars(sParams)

            ' sParamsPosition receives the top-level comma positions joined with "|", which are
            ' split apart and read with Val below.
            iCountOut_ = SubstringCount(sParams, ",", , sParamsPosition)
            iNumParams = SubstringCount(sParams, ";")
            If sParamsPosition > "" Then
                sParams_ = Split(sParamsPosition, "|")
                ' Running one step past the last comma position yields one segment per comma plus
                ' the trailing one. Two commas give three values.
                For i = 0 To UBound(sParams_) + 1
                    sValue = ""
                    ' The last segment starts at the last comma itself; the comma is removed a few
                    ' lines down.
                    If i > UBound(sParams_) Then
                        iParamPosition = Val(sParams_(i - 1))
                        sValue = Mid(sLine, iParamPosition)

                    Else
                        ' The first segment runs from the start of the line to the first comma.
                        If i = 0 Then
                            iParamStartPos = 1
                            iParamEndPos = Val(sParams_(i))
                            sValue = MyMid(sLine, iParamStartPos, iParamEndPos)
                        Else
                            ' Middle segments run from the previous comma to the current one; the
                            ' string position is converted to Integer implicitly here.
                            iParamStartPos = sParams_(i - 1)
                            iParamEndPos = Val(sParams_(i))
                            sValue = MyMid(sLine, iParamStartPos, iParamEndPos)
                        End If
                    End If
                    ' Strips the leading and trailing commas left on each segment, then the
                    ' spaces. For "1, ""a,b"", 3" this gives 1, "a,b" and 3, and the middle value
                    ' loses its quotes when bRemoveQuotes is True.
                    sValue = Trim(RemoveStartSubstr(sValue, ","))
                    sValue = Trim(RemoveEndSubstr(sValue, ","))
                    If bRemoveQuotes Then
                        If IsInQuotes(sValue) Then sValue = RemoveQuotation(sValue)
                    End If

                    iParamCount = iParamCount + 1
                    ReDim Preserve sParamsMoved_(iParamCount)
                    sParamsMoved_(iParamCount) = sValue
                Next
            Else
                ' With no commas at all, the whole line is a single unnamed value.
                If iCountOut_ = 0 Then
                    sValue = sLine        'если нет ни одной запятой, то это только 1 значение - имя параметра не указали (вызвали подстановку функции с неименованным параметром)
                    If bRemoveQuotes Then
                        If IsInQuotes(sValue) Then sValue = RemoveQuotation(sValue)
                    End If

                    iParamCount = iParamCount + 1
                    ReDim Preserve sParamsMoved_(iParamCount)
                    sParamsMoved_(iParamCount) = sValue
                End If
            End If
        End If

        For i = 0 To UBound(sParamsMoved_)
            If BookmarksInAnglesExist(sParamsMoved_(i)) Then Debug.Assert(True)
        Next

        ' Array index k goes to output k + 1; any values beyond the twelfth are dropped.
        If UBound(sParamsMoved_) >= 0 Then
            sParam1_out = sParamsMoved_(0)
        End If
        If UBound(sParamsMoved_) >= 1 Then
            sParam2_out = sParamsMoved_(1)
        End If
        If UBound(sParamsMoved_) >= 2 Then
            sParam3_out = sParamsMoved_(2)
        End If
        If UBound(sParamsMoved_) >= 3 Then
            sParam4_out = sParamsMoved_(3)
        End If
        If UBound(sParamsMoved_) >= 4 Then
            sParam5_out = sParamsMoved_(4)
        End If
        If UBound(sParamsMoved_) >= 5 Then
            sParam6_out = sParamsMoved_(5)
        End If
        If UBound(sParamsMoved_) >= 6 Then
            sParam7_out = sParamsMoved_(6)
        End If
        If UBound(sParamsMoved_) >= 7 Then
            sParam8_out = sParamsMoved_(7)
        End If
        If UBound(sParamsMoved_) >= 8 Then
            sParam9_out = sParamsMoved_(8)
        End If
        If UBound(sParamsMoved_) >= 9 Then
            sParam10_out = sParamsMoved_(9)
        End If
        If UBound(sParamsMoved_) >= 10 Then
            sParam11_out = sParamsMoved_(10)
        End If
        If UBound(sParamsMoved_) >= 11 Then
            sParam12_out = sParamsMoved_(11)
        End If

        ' This final pass runs on all twelve outputs, whichever branch filled them, including
        ' slots that are still "".
        If bRemoveQuotes Then
            sParam1_out = RemoveQuotation(sParam1_out)
            sParam2_out = RemoveQuotation(sParam2_out)
            sParam3_out = RemoveQuotation(sParam3_out)
            sParam4_out = RemoveQuotation(sParam4_out)
            sParam5_out = RemoveQuotation(sParam5_out)
            sParam6_out = RemoveQuotation(sParam6_out)
            sParam7_out = RemoveQuotation(sParam7_out)
            sParam8_out = RemoveQuotation(sParam8_out)
            sParam9_out = RemoveQuotation(sParam9_out)
            sParam10_out = RemoveQuotation(sParam10_out)
            sParam11_out = RemoveQuotation(sParam11_out)
            sParam12_out = RemoveQuotation(sParam12_out)
        End If
    End Sub


    ''' <summary>
    ''' Splits a code line at the first space or "(" into a procedure name and a parameter string.
    ''' "OpenFile C:\a.txt" gives "OpenFile" and "C:\a.txt"; "MsgBox(""Hi"")" gives "MsgBox" and
    ''' """Hi""".
    ''' </summary>
    Public Sub DivideProcedureAndParams(sCodeLine As String, ByRef sProcedure_out As String, ByRef sParameters_out As String)
        On Error Resume Next
        sProcedure_out = ""
        sParameters_out = ""

        ' MyTrim is used only for the blank test; the line itself is not trimmed. A line with a
        ' leading space therefore splits at position 1, returning an empty procedure name and the
        ' rest as parameters.
        If MyTrim(sCodeLine) = "" Then Exit Sub

        Dim i As Integer
        Dim PlusI As String

        Dim sTmpLine As String
        sTmpLine = sCodeLine

        ' i is the 1-based position of whichever of " " or "(" comes first, and 0 when neither
        ' occurs.
        i = MStrings.GetNearestSubstrIn(sTmpLine, True, {" ", "("})

        ' With no separator the whole line is the procedure, and the parameters stay empty.
        If i = 0 Then
            sProcedure_out = sTmpLine
        Else
            sProcedure_out = Left(sTmpLine, i - 1)
            PlusI = Mid(sTmpLine, i, 1)
            ' In the space form, everything after the space is returned unchanged, including any
            ' brackets.
            If PlusI = " " Then
                sParameters_out = Mid(sTmpLine, i + 1)
            ElseIf PlusI = "(" Then
                sParameters_out = Mid(sTmpLine, i + 1)
                sParameters_out = RemoveEndSubstr(sParameters_out, ")")
            Else
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the script command catalogue as one string of "~"-separated entries. Each entry is a
    ''' command name, optionally followed by ";" and a comma-separated list of parameter names. The
    ''' first entry has no leading "~" and the last has no trailing one, so splitting on "~" yields
    ''' no empty entries.
    ''' </summary>
    Function GetProgramCommands() As String
        Dim sProgramCommands As String
        sProgramCommands = "OpenFile;File"
        sProgramCommands = sProgramCommands & "~OpenFolder;sFolder"
        sProgramCommands = sProgramCommands & "~OpenFileAndRefresh;File"
        sProgramCommands = sProgramCommands & "~OpenTable;Table"
        sProgramCommands = sProgramCommands & "~OpenReport;Report,ShowForm"
        sProgramCommands = sProgramCommands & "~OpenDb"
        sProgramCommands = sProgramCommands & "~NewDb"
        sProgramCommands = sProgramCommands & "~BackupDb"
        sProgramCommands = sProgramCommands & "~RestoreDb"
        sProgramCommands = sProgramCommands & "~CompactDb"
        sProgramCommands = sProgramCommands & "~Import"
        sProgramCommands = sProgramCommands & "~ImportFromXml;File"
        sProgramCommands = sProgramCommands & "~ExportToXml;File,Tables,Charset"
        sProgramCommands = sProgramCommands & "~ExportTableToExcel;Table,File"
        sProgramCommands = sProgramCommands & "~PrintFile;File"
        sProgramCommands = sProgramCommands & "~CreateReplica"
        sProgramCommands = sProgramCommands & "~Synchronize;DBToSynch"
        sProgramCommands = sProgramCommands & "~NewProgramInstance"
        sProgramCommands = sProgramCommands & "~ChangeUser"
        sProgramCommands = sProgramCommands & "~AppFinish"


        sProgramCommands = sProgramCommands & "~AddNewRecord"
        sProgramCommands = sProgramCommands & "~AddNewRecordAndSave"
        sProgramCommands = sProgramCommands & "~SaveRecord"
        sProgramCommands = sProgramCommands & "~AddTable"
        sProgramCommands = sProgramCommands & "~DeleteTable"
        sProgramCommands = sProgramCommands & "~AddReport"
        sProgramCommands = sProgramCommands & "~DeleteReport"
        sProgramCommands = sProgramCommands & "~Mailing"
        sProgramCommands = sProgramCommands & "~OpenScanPath"
        sProgramCommands = sProgramCommands & "~FindDuplicates"
        sProgramCommands = sProgramCommands & "~DeDuplicate"
        sProgramCommands = sProgramCommands & "~DuplicateAndEdit"
        sProgramCommands = sProgramCommands & "~BulkUpdate"
        sProgramCommands = sProgramCommands & "~RemindRools"
        sProgramCommands = sProgramCommands & "~OpenTemplatesFolder"
        sProgramCommands = sProgramCommands & "~OpenDocumentsFolder"

        sProgramCommands = sProgramCommands & "~ShowGlobalConstants"
        sProgramCommands = sProgramCommands & "~GetGlobalConstant;Name"
        sProgramCommands = sProgramCommands & "~SetGlobalConstant;Name,Value"
        sProgramCommands = sProgramCommands & "~Settings"
        sProgramCommands = sProgramCommands & "~SetMenu"
        sProgramCommands = sProgramCommands & "~OpenHelp"
        sProgramCommands = sProgramCommands & "~InputCode"

        sProgramCommands = sProgramCommands & "~OpenSite;Url"

        sProgramCommands = sProgramCommands & "~About"

        sProgramCommands = sProgramCommands & "~CreateFolder;FolderName"
        sProgramCommands = sProgramCommands & "~ColumnsBestWidth;Table"
        ' These three template commands share one identical twelve-name parameter list, so a
        ' change to one list would have to be repeated in the other two to keep them aligned.
        sProgramCommands = sProgramCommands & "~DocumentByTemplate;Template,FileFormula,TableFieldHeaders,TableFieldFooters,AllRecords,NewPageBefore,EachRecord,AutoFit,InformInStatus,SaveFileNameInField,OpenAfter,PDF"
        sProgramCommands = sProgramCommands & "~DocumentByTemplatePrint;Template,FileFormula,TableFieldHeaders,TableFieldFooters,AllRecords,NewPageBefore,EachRecord,AutoFit,InformInStatus,SaveFileNameInField,OpenAfter,PDF"
        sProgramCommands = sProgramCommands & "~PrintDocumentByTemplate;Template,FileFormula,TableFieldHeaders,TableFieldFooters,AllRecords,NewPageBefore,EachRecord,AutoFit,InformInStatus,SaveFileNameInField,OpenAfter,PDF"
        sProgramCommands = sProgramCommands & "~SaveFieldsInFile"
        sProgramCommands = sProgramCommands & "~LoadFieldsFromFile"
        sProgramCommands = sProgramCommands & "~LoadFilters"
        sProgramCommands = sProgramCommands & "~SaveFilters"
        sProgramCommands = sProgramCommands & "~CheckFilters"
        sProgramCommands = sProgramCommands & "~UncheckFilters"
        sProgramCommands = sProgramCommands & "~Filters"
        sProgramCommands = sProgramCommands & "~FiltersWhere"
        sProgramCommands = sProgramCommands & "~SQL"
        sProgramCommands = sProgramCommands & "~Where"
        sProgramCommands = sProgramCommands & "~TreeWhere"
        ' SaveRecord is also added earlier in the list, so splitting the string gives two
        ' SaveRecord entries, and anything that counts or indexes entries sees both.
        sProgramCommands = sProgramCommands & "~SaveRecord"
        sProgramCommands = sProgramCommands & "~SelectAllRecords"
        sProgramCommands = sProgramCommands & "~SetTreeNode;Text"
        sProgramCommands = sProgramCommands & "~OpenDetailsForm;TableOrId"
        sProgramCommands = sProgramCommands & "~RefreshDetailsForm"
        sProgramCommands = sProgramCommands & "~ClearForm"
        sProgramCommands = sProgramCommands & "~CloseActiveForm"
        ' Some parameter names are written inside square brackets, and the brackets are part of
        ' the returned text.
        sProgramCommands = sProgramCommands & "~CloseForm;[Name]"
        sProgramCommands = sProgramCommands & "~RefreshActiveForm"
        sProgramCommands = sProgramCommands & "~RefreshActiveTable;Filters"
        sProgramCommands = sProgramCommands & "~RefreshActiveSubTable"
        sProgramCommands = sProgramCommands & "~GetActiveTable"
        sProgramCommands = sProgramCommands & "~GetActiveSubTable"
        sProgramCommands = sProgramCommands & "~RefreshTable"
        sProgramCommands = sProgramCommands & "~ReOpenTable"
        sProgramCommands = sProgramCommands & "~GoToTable;Table"
        sProgramCommands = sProgramCommands & "~GoToRecord;Crit"
        sProgramCommands = sProgramCommands & "~GoToRecordInSubTable;[Table],Crit"
        sProgramCommands = sProgramCommands & "~GoToTableAndRecord;Table,Crit"

        sProgramCommands = sProgramCommands & "~GoToUrl;Url"
        sProgramCommands = sProgramCommands & "~GoToUrlAndImportXml;Url,MappingFile,TargetTable"
        sProgramCommands = sProgramCommands & "~DoHttpGet;Url"
        sProgramCommands = sProgramCommands & "~DoHttpPost;Url,Params,HeaderAndValuePairs"
        sProgramCommands = sProgramCommands & "~DoWebRequest;RequestName,FillForm"

        sProgramCommands = sProgramCommands & "~CopyRecord;Table"
        sProgramCommands = sProgramCommands & "~CopyRecordAndSubTable;Table"


        sProgramCommands = sProgramCommands & "~PrintCheck;[TemplateFile]"
        sProgramCommands = sProgramCommands & "~PrintCheckSilent"
        sProgramCommands = sProgramCommands & "~PrintCheck2"
        sProgramCommands = sProgramCommands & "~EnableFields;Fields"
        sProgramCommands = sProgramCommands & "~DisableFields;Fields"
        sProgramCommands = sProgramCommands & "~SetVisibleFields;Fields"
        sProgramCommands = sProgramCommands & "~SetInvisibleFields;Fields"
        sProgramCommands = sProgramCommands & "~SetFieldsVisibility;FieldsFullLine"
        sProgramCommands = sProgramCommands & "~SetColumnsWidth;FieldsFullLine"
        sProgramCommands = sProgramCommands & "~SetColumnsDividerStyle;FieldsFullLine"
        sProgramCommands = sProgramCommands & "~SetFieldAlignment;Field,Number"
        sProgramCommands = sProgramCommands & "~SetFieldVerticalAlignment;Field,Number"
        sProgramCommands = sProgramCommands & "~EnableToolbarButtons;Buttons"
        sProgramCommands = sProgramCommands & "~DisableToolbarButtons;Buttons"
        sProgramCommands = sProgramCommands & "~CopyFile;Source,Destination"
        sProgramCommands = sProgramCommands & "~MoveFile;Source,Destination"
        sProgramCommands = sProgramCommands & "~DeleteFile;File"
        sProgramCommands = sProgramCommands & "~RenameFile;File,NewName"
        sProgramCommands = sProgramCommands & "~FileExists;File"
        sProgramCommands = sProgramCommands & "~FirstFileInFolder;Folder"
        sProgramCommands = sProgramCommands & "~ZipFiles;FolderOrFileOrMask,TargetZipFile"
        sProgramCommands = sProgramCommands & "~SetSubTables;SubTablesFullLine"
        sProgramCommands = sProgramCommands & "~SetStatusText;StatusText"
        sProgramCommands = sProgramCommands & "~SetMousePointer;MousePointerValue"
        sProgramCommands = sProgramCommands & "~GetActiveControlText"
        sProgramCommands = sProgramCommands & "~FindNumber;Text"
        sProgramCommands = sProgramCommands & "~FindDate;Text"
        sProgramCommands = sProgramCommands & "~FindEmail;Text"
        sProgramCommands = sProgramCommands & "~FindRecord;Recordset,Field,Value"

        sProgramCommands = sProgramCommands & "~MinimizeToTray"
        sProgramCommands = sProgramCommands & "~InternetSearch"
        sProgramCommands = sProgramCommands & "~InternetSearchAuto;SearchWhat"
        sProgramCommands = sProgramCommands & "~Emailing"
        sProgramCommands = sProgramCommands & "~EmailByTemplate"
        sProgramCommands = sProgramCommands & "~Smsing"
        sProgramCommands = sProgramCommands & "~SendEmail;EmailTo,Subject,Message,Attachment,SQL"
        sProgramCommands = sProgramCommands & "~SendSms;SmsTo,Message,SQL"
        ' Splitting this parameter part on "," gives "[Width", "Height]" and "[FilePath]", because
        ' the bracket group itself contains a comma.
        sProgramCommands = sProgramCommands & "~MakeSnapshot;[Width,Height],[FilePath]"
        sProgramCommands = sProgramCommands & "~RenumberOrdinal;Table,OrdinalField,ForeignKeyField,SortField"
        sProgramCommands = sProgramCommands & "~PressButton;ButtonCaption"
        sProgramCommands = sProgramCommands & "~PressKeyboardKey;KeyCode"
        sProgramCommands = sProgramCommands & "~CopyToClipboard;Text"
        sProgramCommands = sProgramCommands & "~PasteFromClipboard"
        sProgramCommands = sProgramCommands & "~ClearClipboard"
        sProgramCommands = sProgramCommands & "~FillFormByClipboardXML"

        sProgramCommands = sProgramCommands & "~ClickMenu;MenuCaption"
        sProgramCommands = sProgramCommands & "~GetControlValue;ControlCaption"
        sProgramCommands = sProgramCommands & "~SetControlValue;ControlCaption,Value"
        sProgramCommands = sProgramCommands & "~SetValueForCellRange;Value"
        sProgramCommands = sProgramCommands & "~ExecuteSQL;SQL"
        sProgramCommands = sProgramCommands & "~ExecuteProcedure;Name"
        sProgramCommands = sProgramCommands & "~ExecuteProcedureForAll;Name"
        sProgramCommands = sProgramCommands & "~OpenRecordset;Recordset,SQL"
        sProgramCommands = sProgramCommands & "~GetRecordset;SQL"
        sProgramCommands = sProgramCommands & "~GetObject;IdentifierOrClass,ClassName"
        sProgramCommands = sProgramCommands & "~Delay;Seconds"
        sProgramCommands = sProgramCommands & "~ChangeNullsIntoZero;Table"
        sProgramCommands = sProgramCommands & "~SetFocus;Field"
        sProgramCommands = sProgramCommands & "~SetTab;IndexOrName"
        sProgramCommands = sProgramCommands & "~HideTab;IndexsOrNames"
        sProgramCommands = sProgramCommands & "~SetVisibleTabs;Captions"
        sProgramCommands = sProgramCommands & "~SetFormReadOnly;[FormName],[Value]"

        sProgramCommands = sProgramCommands & "~SetKeyboardLayout;Lang"

        sProgramCommands = sProgramCommands & "~AddLine;X1,Y1,X2,Y2,Thickness,Color,Style"
        sProgramCommands = sProgramCommands & "~AddShape;ShapeType,FillStyle,FillColor,BorderColor,BorderWidth,BorderStyle,Left,Top,Width,Height"
        sProgramCommands = sProgramCommands & "~ViewFileField;[File]"
        sProgramCommands = sProgramCommands & "~SetFileField;[File],[FileField],[ID]"
        sProgramCommands = sProgramCommands & "~SaveFileField;[File]"
        sProgramCommands = sProgramCommands & "~ClearFileField"
        sProgramCommands = sProgramCommands & "~CreateTextFile;FileName,FileContent"
        sProgramCommands = sProgramCommands & "~GetShortFileName;FullFileName,[PathToFile_out],[Extension_out],[WithExtension]"
        sProgramCommands = sProgramCommands & "~GetDetailsOfFile;FullFileName,[iColumn]"
        sProgramCommands = sProgramCommands & "~GetSettingValue;Key"
        sProgramCommands = sProgramCommands & "~SetSettingValue;sKey,Value"
        sProgramCommands = sProgramCommands & "~FillDefaultValue;[Field]"
        sProgramCommands = sProgramCommands & "~FillDefaultValues;[Table]"
        sProgramCommands = sProgramCommands & "~FillCalcFieldsFutureValues"
        sProgramCommands = sProgramCommands & "~FillOnStoreFields"
        sProgramCommands = sProgramCommands & "~UpdateOnStoreFields;[ProductID],[ProductsTable]"
        sProgramCommands = sProgramCommands & "~FillCalendarField;Table,Field,Value,DateFrom,DateTo,[DateField]"
        sProgramCommands = sProgramCommands & "~Cum"
        sProgramCommands = sProgramCommands & "~CheckAll;[Table],[Field]"
        sProgramCommands = sProgramCommands & "~UncheckAll;[Table],[Field]"
        sProgramCommands = sProgramCommands & "~Sum;FieldOrTableAndField"
        sProgramCommands = sProgramCommands & "~AddRecordsIntoSchedule;[Hours],[Year],[Table]"
        sProgramCommands = sProgramCommands & "~Translit;Text"
        sProgramCommands = sProgramCommands & "~SpellMoney;Amount,[Currency]"
        sProgramCommands = sProgramCommands & "~SpellNumber;Amount,[Currency]"
        sProgramCommands = sProgramCommands & "~SpellNumberInt;Amount,[Currency]"
        sProgramCommands = sProgramCommands & "~RecordsToString;SQL,RowDelim,ColDelim"
        sProgramCommands = sProgramCommands & "~MsgBox;Prompt,Buttons,Title"
        sProgramCommands = sProgramCommands & "~InputDate;Prompt,Title,Default"
        sProgramCommands = sProgramCommands & "~InputDateRange;Prompt,Title,Default"

        sProgramCommands = sProgramCommands & "~InputFromList;[Prompt],[Title],[Default],[ListOrSql],[ListType],[Width],[Height]"
        sProgramCommands = sProgramCommands & "~InputFromTable;Table"
        sProgramCommands = sProgramCommands & "~InputFromCheckboxes;[List],[Title],[Prompt]"
        sProgramCommands = sProgramCommands & "~InputFromRadioButtons;[List],[Title],[Prompt]"
        sProgramCommands = sProgramCommands & "~InputNumber;[Prompt],[Title]"
        sProgramCommands = sProgramCommands & "~InputFromSlider"
        sProgramCommands = sProgramCommands & "~ShowForm;Name"
        sProgramCommands = sProgramCommands & "~ShowDialogOpen"
        sProgramCommands = sProgramCommands & "~DoImport;SourceFile,[TargetTable],[MappingFileOrLine],[FieldHeaders],[Sheet]"
        sProgramCommands = sProgramCommands & "~GenerateBarcode"
        sProgramCommands = sProgramCommands & "~GenerateBarcodeEan13"
        sProgramCommands = sProgramCommands & "~GetQRCodeString;[Name],[PersonalAcc],[BankName],[BIC],[CorrespAcc],[PayeeINN],[InvoiceDate],[InvoiceNumber],[LastName],[PayerAddress],[Sum]"
        sProgramCommands = sProgramCommands & "~GetClientIdByFio;Fio,[ClientsTable],[ClientField]"
        sProgramCommands = sProgramCommands & "~GetInvoiceIdByPaymentText;PaymentText"

        sProgramCommands = sProgramCommands & "~CreateView;ViewName,ViewCaption,ViewSql"

        sProgramCommands = sProgramCommands & "~VBScript;Code"

        ' The string is rebuilt on every call.
        GetProgramCommands = sProgramCommands
    End Function

    ''' <summary>
    ''' Returns the names of built-in VBA functions and statements as one "~"-separated string, each
    ''' entry a bare name with no parameter part.
    ''' </summary>
    Function GetVbaFunctions() As String
        Dim sCommands As String

        ' The list starts without a "~" and each later chunk begins with one, so the pieces join
        ' with exactly one separator between names.
        sCommands = "Abs~Asc~AscB~AscW~Atn~Beep~CallByName~CBool~CByte~CCur~CDate~CDbl~CDec~ChDir~ChDrive~Choose~Chr~ChrB~ChrW"
        sCommands = sCommands + "~CInt~CLng~Command~Cos~CreateObject~CSng~CStr~CurDir~CVar~CVDate~CVErr"
        sCommands = sCommands + "~Date~DateAdd~DateDiff~DatePart~DateSerial~DateValue~Day~DDB~DeleteSetting~Dir"
        sCommands = sCommands + "~DoEvents~Environ~EOF~Err~Error~Exp"
        sCommands = sCommands + "~FileAttr~FileCopy~FileDateTime~FileLen~Filter~Fix"
        sCommands = sCommands + "~Format~FormatCurrency~FormatDateTime~FormatNumber~FormatPercent~FreeFile"
        sCommands = sCommands + "~FV~GetAllSettings~GetAttr~GetObject~GetSetting"
        sCommands = sCommands + "~Hex~Hour~IIf~IMEStatus"
        sCommands = sCommands + "~InputBox~InStr~InStrB~InStrRev~Int~IPmt~IRR"
        sCommands = sCommands + "~IsArray~IsDate~IsEmpty~IsError~IsMissing~IsNull~IsNumeric~IsObject~Kill"
        sCommands = sCommands + "~LCase~Left~LeftB~Len~LenB~Loc~LOF~Log"
        sCommands = sCommands + "~LTrim~Mid~MidB~Minute~Mirr~MkDir"
        sCommands = sCommands + "~Month~MonthName~MsgBox~Now~NPer~NPV~Oct~Partition~Pmt~PPmt~PV~QBColor"
        ' Names keep their written capitalisation (for example "SGN"), so any comparison against
        ' this list that is case-sensitive must match it exactly.
        sCommands = sCommands + "~Randomize~Rate~Replace~Reset~RGB~Right~RightB~RmDir~Rnd~Round~RTrim~SaveSetting~Second~Seek~SendKeys~SetAttr~SGN~Shell~Sin~SLN~Space"
        sCommands = sCommands + "~Split~Sqr~Str~StrComp~StrConv~String~StrReverse~Switch~SYD~Tan"
        sCommands = sCommands + "~Time~Timer~TimeSerial~TimeValue~Trim~TypeName~UCase~Val~VarType"
        sCommands = sCommands + "~Weekday~WeekdayName~Year"

        ' The string is built afresh on each call.
        GetVbaFunctions = sCommands
    End Function

End Module
