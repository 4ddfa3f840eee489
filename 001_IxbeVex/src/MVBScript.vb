' Provides the name lists and line-splitting routines behind a small command and script layer.
' GetVbaFunctions and GetProgramCommands each build one fixed "~"-separated list; in the command
' list each entry may add ";" and its comma-separated parameter names. DivideProcedureAndParams
' splits a code line into the procedure name and its raw argument text. FillParamsByLine takes
' such a call or a bare argument list, strips a leading name and enclosing parentheses, and hands
' out up to twelve values in order of appearance through ByRef outputs, from either name:=value
' pairs or comma-separated values. The routines share no state; each call works only on its own
' arguments.
Imports System.IO
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports IxbeVex.MControlUtils
Imports IxbeVex.MFiles
Imports IxbeVex.MWin
Imports IxbeVex.MFileName
Imports IxbeVex.MDateTime
Imports IxbeVex.MStrings
Imports IxbeVex.MConverting
Imports IxbeVex.MDialogs
Imports IxbeVex.MDebug
Imports IxbeVex.MSql
Imports IxbeVex.MDb
Imports IxbeVex.Translit
Imports IxbeVex.MMath

Partial Public Module MVBScript
    ''' <summary>
    ''' Returns the VBA built-in function names as one string. Each name is separated by "~" and
    ''' there is no separator at either end, so splitting on "~" yields exactly the names.
    ''' </summary>
    Public Function GetVbaFunctions() As String
        Dim sFuncs As String
        ' Only this first chunk lacks a leading "~"; every later chunk starts with one, so the
        ' pieces join with single separators ("...~ChrW~CInt~..."). A new chunk without the
        ' leading tilde would fuse two names into one.
        sFuncs = "Abs~Asc~AscB~AscW~Atn~Beep~CallByName~CBool~CByte~CCur~CDate~CDbl~CDec~ChDir~ChDrive~Choose~Chr~ChrB~ChrW"
        sFuncs = sFuncs + "~CInt~CLng~Command~Cos~CreateObject~CSng~CStr~CurDir~CVar~CVDate~CVErr"
        sFuncs = sFuncs + "~Date~DateAdd~DateDiff~DatePart~DateSerial~DateValue~Day~DDB~DeleteSetting~Dir"
        sFuncs = sFuncs + "~DoEvents~Environ~EOF~Err~Error~Exp"
        sFuncs = sFuncs + "~FileAttr~FileCopy~FileDateTime~FileLen~Filter~Fix"
        sFuncs = sFuncs + "~Format~FormatCurrency~FormatDateTime~FormatNumber~FormatPercent~FreeFile"
        sFuncs = sFuncs + "~FV~GetAllSettings~GetAttr~GetObject~GetSetting"
        sFuncs = sFuncs + "~Hex~Hour~IIf~IMEStatus"
        sFuncs = sFuncs + "~InputBox~InStr~InStrB~InStrRev~Int~IPmt~IRR"
        sFuncs = sFuncs + "~IsArray~IsDate~IsEmpty~IsError~IsMissing~IsNull~IsNumeric~IsObject~Kill"
        sFuncs = sFuncs + "~LCase~Left~LeftB~Len~LenB~Loc~LOF~Log"
        sFuncs = sFuncs + "~LTrim~Mid~MidB~Minute~Mirr~MkDir"
        sFuncs = sFuncs + "~Month~MonthName~MsgBox~Now~NPer~NPV~Oct~Partition~Pmt~PPmt~PV~QBColor"
        sFuncs = sFuncs + "~Randomize~Rate~Replace~Reset~RGB~Right~RightB~RmDir~Rnd~Round~RTrim~SaveSetting~Second~Seek~SendKeys~SetAttr~SGN~Shell~Sin~SLN~Space"
        sFuncs = sFuncs + "~Split~Sqr~Str~StrComp~StrConv~String~StrReverse~Switch~SYD~Tan"
        sFuncs = sFuncs + "~Time~Timer~TimeSerial~TimeValue~Trim~TypeName~UCase~Val~VarType"
        sFuncs = sFuncs + "~Weekday~WeekdayName~Year"
        ' Assigning to the function name sets the return value; the string is rebuilt on every
        ' call.
        GetVbaFunctions = sFuncs
    End Function

    ''' <summary>
    ''' Seven-output wrapper around FillParamsByLine. It passes literal empty strings for outputs
    ''' eight to twelve, so any values beyond the seventh are thrown away, and it passes
    ''' bRemoveQuotes = False so quoted positional values keep their quotes. Values written as
    ''' name:='x' still lose their quotes, because the named branch strips them unconditionally.
    ''' </summary>
    Public Sub FillParamsOfProc(sLineWithNamesParams As String, ByRef sParam1_out As String, Optional ByRef sParam2_out As String = "", _
                                Optional ByRef sParam3_out As String = "", Optional ByRef sParam4_out As String = "", Optional ByRef sParam5_out As String = "", _
                                Optional ByRef sParam6_out As String = "", Optional ByRef sParam7_out As String = "")
        Call FillParamsByLine(sLineWithNamesParams, sParam1_out, sParam2_out, sParam3_out, sParam4_out, sParam5_out, sParam6_out, sParam7_out, "", "", "", "", "", False)
    End Sub
    ''' <summary>
    ''' Parses one argument line into up to twelve ordered values. Any leading procedure name and
    ''' enclosing parentheses are removed first. If the text contains ":=", each value after a ":="
    ''' is taken in turn. Otherwise the text is cut at the top-level commas. The collected values
    ''' then go, by position, into the ByRef outputs, and quotes are stripped when bRemoveQuotes is
    ''' True.
    ''' </summary>
    Public Sub FillParamsByLine(sLineWithNamesParams As String, ByRef sParam1_out As String, Optional ByRef sParam2_out As String = "", _
                                Optional ByRef sParam3_out As String = "", Optional ByRef sParam4_out As String = "", Optional ByRef sParam5_out As String = "", _
                                Optional ByRef sParam6_out As String = "", Optional ByRef sParam7_out As String = "", Optional ByRef sParam8_out As String = "", _
                                Optional ByRef sParam9_out As String = "", Optional ByRef sParam10_out As String = "", Optional ByRef sParam11_out As String = "", _
                                Optional ByRef sParam12_out As String = "", Optional ByVal bRemoveQuotes As Boolean = True)
        '"Caption:='g', sCaption:='г'"
        Dim i As Integer
        Dim sPart As String
        Dim aParts() As String
        Dim aParams() As String
        Dim iParam As Integer
        Dim iParamEnd As Integer
        Dim iValue As Integer

        ' A failing helper call does not raise; execution resumes at the next statement. A
        ' malformed line can therefore return partly filled or empty outputs instead of an error.
        On Error Resume Next
        ' All outputs are cleared first, so blank input (exit below) and any output that no value
        ' reaches both come back as "".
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

        If Trim(sLineWithNamesParams) = "" Then Exit Sub
        ' aParams starts with one slot, so UBound is never below 0 in the copy-out section even
        ' when no branch adds a value.
        ReDim aParams(0)
        Dim sParams As String

        '*** Delete useless - name of procedure.  "SetValue 12, Pass, sPass" -> "12, Pass, sPass"
        '*** или "SetValue(1,2)"
        sParams = Trim(sLineWithNamesParams)
        ' Whole-line parentheses are dropped first, e.g. "(1,2)" becomes "1,2".
        If IsInParenthesis(sParams, "(", ")", False, False) Then sParams = RemoveParentheses(sParams, "(", ")") 'Или "SetValue(1,2)"
        'If "SetValue 12, Pass, sPass" и sParams="12, Pass, sPass" -> sParams is the same
        If GetNearestSubstr(sParams, " ", ",", "(") = "(" Then
            If EndsWith(sParams, ")", False) Then
                Dim iPosOpenningPa As Integer
                ' The text before "(" must consist only of characters in the A-z range, digits and
                ' underscore. "SetValue(1,2)" is unwrapped to "1,2", but "x.f(1)" keeps its
                ' parentheses because of the dot.
                If Not BeforeSubstr(sParams, "(", False, 1, True, True, False, iPosOpenningPa) Like "*[!A-z0-9_]*" Then
                    ' Takes the parenthesis matching the opening one, not simply the last
                    ' character. Nested calls such as "F(a(1),b)" therefore keep their inner
                    ' parentheses.
                    Dim iPosClosingPa As Integer = GetClosingParenthesisIn(sParams, iPosOpenningPa, "(", ")")
                    sParams = MyMid(sParams, iPosOpenningPa + 1, iPosClosingPa - 1, False)
                End If
            End If
        End If

        ' iValue is the index of the last filled slot in aParams; -1 means nothing has been stored
        ' yet.
        iValue = -1
        ' Example: "Caption:='g', sCaption:='г'" splits into "Caption", "'g', sCaption" and "'г'".
        ' Element i holds the name of pair i at its end, and element i+1 holds that pair's value
        ' at its start.
        aParts = Split(sParams, ":=")
        Dim sQuote As String = ""
        If UBound(aParts) > 0 Then
            ' Runs once per ":=". Values are stored in order of appearance; the name in front of
            ' ":=" is isolated into sPart but does not choose the output slot.
            For i = 0 To UBound(aParts) - 1
                sPart = aParts(i)
                ' The name of pair i is whatever follows the last comma in its part. In "'g',
                ' sCaption" that is "sCaption".
                If Contains(sPart, ",", False, 0) Then sPart = Trim(AfterSubstrRev(sPart, ",", False, False, False, -1, 0))
                Dim sNextPart As String = aParts(i + 1)
                ' For a quoted value, sQuote is then used as the closing delimiter. "'g',
                ' sCaption" therefore yields g, with a comma inside the quotes kept as part of the
                ' value.
                If StartsWithQuote(sNextPart, sQuote) Then
                    sNextPart = Mid(sNextPart, 2)
                    sNextPart = BeforeSubstr(sNextPart, sQuote, False, 1, True, True, False, 0) 'Значение может содержать любое число лишних кавычек: 'а'"б'
                Else
                    ' An unquoted value ends before the last comma, which drops the following
                    ' parameter's name. For example, "12, Name" gives "12".
                    sNextPart = BeforeSubstrRev(sNextPart, ",", False, False)
                End If
                ' The array grows by one for each pair, so aParams always holds exactly the values
                ' found so far.
                iValue = iValue + 1
                ReDim Preserve aParams(iValue)
                aParams(iValue) = sNextPart
            Next
        Else
            '--- Если это одна строка без всяких имён, напр. "12, Pass, sPass" или
            '*** Если это "12; Pass; sPass"
            Dim sWithoutContentsInParenthesis As String
            '------- If "12, Pass(1,3), sPass(4,5)"
            sWithoutContentsInParenthesis = ReplaceContentInQuotesWithChars(sParams, True, "'", " ", False)
            ' Quoted text (single quotes, then double quotes) and, on the next line, parenthesised
            ' text are masked, so their commas are not counted as separators. In "12, Pass(1,3),
            ' sPass(4,5)" only the two outer commas remain.
            sWithoutContentsInParenthesis = ReplaceContentInQuotesWithChars(sWithoutContentsInParenthesis, True, """", " ", False)
            sWithoutContentsInParenthesis = ReplaceContentInParenthesesWithChars(sWithoutContentsInParenthesis, True, "X")
            '------- Detect number of parameters
            Dim nCommasInParams As Integer, nParams As Integer
            Dim sSemicolonsInParams As String = ""
            ' The positions of the remaining commas come back as a "|"-separated list and are
            ' later applied to the unmasked sParams. This only works if the masking keeps every
            ' character at its original index.
            nCommasInParams = SubstringCount(sWithoutContentsInParenthesis, ",", True, sSemicolonsInParams)
            nParams = SubstringCount(sWithoutContentsInParenthesis, ";", False, Nothing)
            '------- Divide by delimiter
            If sSemicolonsInParams > "" Then
                ' Trace for "12, Pass, sPass": the commas sit at 3 and 9, so aParts is "3","9".
                ' The slices are 1..3 "12,", 3..9 ", Pass," and 9..end ", sPass", which trim to
                ' "12", "Pass" and "sPass".
                aParts = Split(sSemicolonsInParams, "|")
                ' The loop runs one index past the last comma position, so the text after the
                ' final comma becomes the last value.
                For i = 0 To UBound(aParts) + 1
                    sPart = ""
                    If i > UBound(aParts) Then
                        ' The final slice runs from the last comma to the end of the line.
                        iParam = Val(aParts(i - 1))
                        sPart = Mid(sParams, iParam) 'and all params
                    ElseIf i = 0 Then
                        iParam = 1
                        iParamEnd = Val(aParts(i))
                        sPart = MyMid(sParams, iParam, iParamEnd, False)
                    Else
                        iParam = CInt(aParts(i - 1))
                        iParamEnd = Val(aParts(i))
                        sPart = MyMid(sParams, iParam, iParamEnd, False)
                    End If
                    ' Stripping one leading and one trailing comma makes each slice's value
                    ' independent of whether the slice bounds include the delimiter commas.
                    sPart = Trim(RemoveStartSubstr(sPart, ",", False, False))
                    sPart = Trim(RemoveEndSubstr(sPart, ",", False, True))
                    ' Surrounding quotes are removed only when the whole value is quoted, so an
                    ' argument like "a" & b keeps its text.
                    If bRemoveQuotes Then If IsInQuotes(sPart, True, True) Then sPart = RemoveQuotation(sPart)
                    iValue = iValue + 1
                    ReDim Preserve aParams(iValue)
                    aParams(iValue) = sPart
                Next i
            ElseIf nCommasInParams = 0 Then
                'Если SetValue "Иванов" - сюда не попадает, а если SetValue("Иванов")
                sPart = sParams
                ' With no top-level comma the whole text is a single value. For example,
                ' "'Ivanov'" becomes Ivanov when bRemoveQuotes is True.
                If bRemoveQuotes Then If IsInQuotes(sPart, True, True) Then sPart = RemoveQuotation(sPart)
                iValue = iValue + 1
                ReDim Preserve aParams(iValue)
                aParams(iValue) = sPart
            End If
        End If

        For i = 0 To UBound(aParams)
            If BookmarksInAnglesExist(aParams(i), "<", ">", False) Then
                Debug.Assert(True)
            End If
        Next
        ' Values are copied by position. A thirteenth or later value is ignored, and slots with no
        ' value keep the "" set at the start.
        If UBound(aParams) >= 0 Then sParam1_out = aParams(0)
        If UBound(aParams) >= 1 Then sParam2_out = aParams(1)
        If UBound(aParams) >= 2 Then sParam3_out = aParams(2)
        If UBound(aParams) >= 3 Then sParam4_out = aParams(3)
        If UBound(aParams) >= 4 Then sParam5_out = aParams(4)
        If UBound(aParams) >= 5 Then sParam6_out = aParams(5)
        If UBound(aParams) >= 6 Then sParam7_out = aParams(6)
        If UBound(aParams) >= 7 Then sParam8_out = aParams(7)
        If UBound(aParams) >= 8 Then sParam9_out = aParams(8)
        If UBound(aParams) >= 9 Then sParam10_out = aParams(9)
        If UBound(aParams) >= 10 Then sParam11_out = aParams(10)
        If UBound(aParams) >= 11 Then sParam12_out = aParams(11)

        ' When quotes are to be kept, the outputs are returned as copied.
        If bRemoveQuotes = False Then Exit Sub

        ' A second pass removes quotes from every output, covering values from the named branch
        ' and already-unquoted ones alike.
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
    End Sub

    ''' <summary>
    ''' Splits a code line at the first space or "(". Example: "SetValue(1,2)" gives "SetValue" and
    ''' "1,2"; "SetValue 12, Pass" gives "SetValue" and "12, Pass"; "Refresh" gives "Refresh" and
    ''' "". The line is not trimmed before the split.
    ''' </summary>
    Public Sub DivideProcedureAndParams(sCodeLine As String, ByRef sProcedure_out As String, ByRef sParameters_out As String)
        'Возвращает название процедуры и её параметры по строке кода 
        Dim nOpenPa As Integer
        Dim sCh As String
        Dim s As String

        ' Any helper failure continues with the next statement, leaving the outputs at "" or
        ' partly set.
        On Error Resume Next
        sProcedure_out = ""
        sParameters_out = ""

        ' A blank line returns both outputs empty.
        If MyTrim(sCodeLine, "") = "" Then Exit Sub

        s = sCodeLine
        ' Gives the 1-based position of whichever of " " or "(" comes first, or 0 when the line
        ' contains neither.
        nOpenPa = GetNearestSubstrIn(s, True, " ", "(")


        ' With no delimiter the whole line is the procedure name and there are no parameters.
        If nOpenPa = 0 Then
            sProcedure_out = s
        Else
            sProcedure_out = Left(s, nOpenPa - 1)
            sCh = Mid(s, nOpenPa, 1)
            If sCh = " " Then
                ' For the space form, everything after the space is kept as is, including any
                ' further parentheses.
                sParameters_out = Mid(s, nOpenPa + 1)
            ElseIf sCh = "(" Then
                sParameters_out = Mid(s, nOpenPa + 1)
                ' For the call form, one trailing ")" is removed, so "F(a(1))" yields "a(1)".
                sParameters_out = RemoveEndSubstr(sParameters_out, ")", False, True)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the command catalogue as "~"-separated entries. Each entry is the command name,
    ''' optionally followed by ";" and its parameter names separated by commas. For example,
    ''' "OpenReport;Report,ShowForm" splits into the name OpenReport and the parameters Report and
    ''' ShowForm.
    ''' </summary>
    Public Function GetProgramCommands() As String
        Dim sCommands As String

        ' Only this first entry has no leading "~"; every appended entry must start with one so
        ' that names stay separated.
        sCommands = "OpenFile;File"
        sCommands = sCommands + "~OpenFolder;sFolder"
        sCommands = sCommands + "~OpenFileAndRefresh;File"

        sCommands = sCommands + "~OpenTable;Table"
        sCommands = sCommands + "~OpenReport;Report,ShowForm"
        ' Entries without ";" declare no parameter names.
        sCommands = sCommands + "~OpenDb"
        sCommands = sCommands + "~NewDb"
        sCommands = sCommands + "~BackupDb"
        sCommands = sCommands + "~RestoreDb"
        sCommands = sCommands + "~CompactDb"
        sCommands = sCommands + "~Import"

        sCommands = sCommands + "~ImportFromXml;File"
        ' Three parameter names in order: File, Tables and Charset.
        sCommands = sCommands + "~ExportToXml;File,Tables,Charset"
        sCommands = sCommands + "~ExportTableToExcel;Table,File"

        sCommands = sCommands + "~PrintFile;File"

        '--- Создать Реплику ---'
        sCommands = sCommands + "~CreateReplica"

        '--- Синхронизировать
        sCommands = sCommands + "~Synchronize;DBToSynch"


        ' These application-level commands take no parameters.
        sCommands = sCommands + "~NewProgramInstance"
        sCommands = sCommands + "~ChangeUser"
        sCommands = sCommands + "~AppFinish"

        sCommands = sCommands + "~AddNewRecord"
        sCommands = sCommands + "~AddNewRecordAndSave"
        sCommands = sCommands + "~SaveRecord"
        sCommands = sCommands + "~AddTable"
        sCommands = sCommands + "~DeleteTable"
        sCommands = sCommands + "~AddReport"
        sCommands = sCommands + "~DeleteReport"
        sCommands = sCommands + "~Mailing"

        ' Entry names are used as they stand, including "RemindRools".
        sCommands = sCommands + "~OpenScanPath"
        sCommands = sCommands + "~FindDuplicates"
        sCommands = sCommands + "~DeDuplicate"
        sCommands = sCommands + "~DuplicateAndEdit"
        sCommands = sCommands + "~BulkUpdate"

        sCommands = sCommands + "~RemindRools"
        sCommands = sCommands + "~OpenTemplatesFolder"
        sCommands = sCommands + "~OpenDocumentsFolder"
        sCommands = sCommands + "~ShowGlobalConstants"
        sCommands = sCommands + "~GetGlobalConstant;Name"
        ' The two-parameter form Name,Value lists the key before the value.
        sCommands = sCommands + "~SetGlobalConstant;Name,Value"

        '--- Настройки ---'
        sCommands = sCommands + "~Settings"
        sCommands = sCommands + "~SetMenu"

        sCommands = sCommands + "~OpenHelp"
        sCommands = sCommands + "~InputCode"

        ' Url is the only parameter of this entry.
        sCommands = sCommands + "~OpenSite;Url"
        sCommands = sCommands + "~About" '--- Show window about ---'
        sCommands = sCommands + "~CreateFolder;FolderName"
        sCommands = sCommands + "~ColumnsBestWidth;Table"

        '----- Control -----'
        sCommands = sCommands + "~DocumentByTemplate;Template,FileFormula,TableFieldHeaders,TableFieldFooters,AllRecords,NewPageBefore,EachRecord,AutoFit,InformInStatus,SaveFileNameInField,OpenAfter,PDF"
        ' Carries the same twelve parameter names in the same order as the DocumentByTemplate
        ' entry. Twelve is exactly the number of outputs FillParamsByLine fills, so a thirteenth
        ' argument would be dropped there.
        sCommands = sCommands + "~DocumentByTemplatePrint;Template,FileFormula,TableFieldHeaders,TableFieldFooters,AllRecords,NewPageBefore,EachRecord,AutoFit,InformInStatus,SaveFileNameInField,OpenAfter,PDF"
        sCommands = sCommands + "~PrintDocumentByTemplate;Template,FileFormula,TableFieldHeaders,TableFieldFooters,AllRecords,NewPageBefore,EachRecord,AutoFit,InformInStatus,SaveFileNameInField,OpenAfter,PDF"
        sCommands = sCommands + "~SaveFieldsInFile"
        sCommands = sCommands + "~LoadFieldsFromFile"
        sCommands = sCommands + "~LoadFilters"
        sCommands = sCommands + "~SaveFilters"
        sCommands = sCommands + "~CheckFilters"
        sCommands = sCommands + "~UncheckFilters"
        sCommands = sCommands + "~Filters"
        sCommands = sCommands + "~FiltersWhere"
        sCommands = sCommands + "~SQL"
        sCommands = sCommands + "~Where"
        sCommands = sCommands + "~TreeWhere"
        sCommands = sCommands + "~SaveRecord"
        sCommands = sCommands + "~SelectAllRecords"
        sCommands = sCommands + "~SetTreeNode;Text"
        sCommands = sCommands + "~OpenDetailsForm;TableOrId"
        sCommands = sCommands + "~RefreshDetailsForm" 'Обновить форму подробнее

        '----- Form ----- '
        sCommands = sCommands + "~ClearForm"
        ' Form commands follow; CloseForm writes its single parameter inside square brackets, as
        ' "[Name]".
        sCommands = sCommands + "~CloseActiveForm"
        sCommands = sCommands + "~CloseForm;[Name]"
        sCommands = sCommands + "~RefreshActiveForm"
        sCommands = sCommands + "~RefreshActiveTable;Filters"
        sCommands = sCommands + "~RefreshActiveSubTable"
        sCommands = sCommands + "~GetActiveTable"
        sCommands = sCommands + "~GetActiveSubTable"
        sCommands = sCommands + "~RefreshTable"
        sCommands = sCommands + "~ReOpenTable"
        sCommands = sCommands + "~GoToTable;Table"
        sCommands = sCommands + "~GoToRecord;Crit"
        ' Square brackets wrap only Table, while Crit stays bare.
        sCommands = sCommands + "~GoToRecordInSubTable;[Table],Crit"
        sCommands = sCommands + "~GoToTableAndRecord;Table,Crit"
        sCommands = sCommands + "~GoToUrl;Url"
        sCommands = sCommands + "~GoToUrlAndImportXml;Url,MappingFile,TargetTable"
        sCommands = sCommands + "~DoHttpGet;Url"
        ' Parameters Url, Params and HeaderAndValuePairs, in that order.
        sCommands = sCommands + "~DoHttpPost;Url,Params,HeaderAndValuePairs"
        sCommands = sCommands + "~DoWebRequest;RequestName,FillForm"

        sCommands = sCommands + "~CopyRecord;Table"
        sCommands = sCommands + "~CopyRecordAndSubTable;Table"
        sCommands = sCommands + "~PrintCheck;[TemplateFile]"
        sCommands = sCommands + "~PrintCheckSilent"
        sCommands = sCommands + "~PrintCheck2"

        '----- Control -----
        sCommands = sCommands + "~EnableFields;Fields"
        ' These field and toolbar commands each take one list-valued parameter (Fields,
        ' FieldsFullLine or Buttons), except the two alignment commands, which take Field,Number.
        sCommands = sCommands + "~DisableFields;Fields"
        sCommands = sCommands + "~SetVisibleFields;Fields"
        sCommands = sCommands + "~SetInvisibleFields;Fields"
        sCommands = sCommands + "~SetFieldsVisibility;FieldsFullLine"
        sCommands = sCommands + "~SetColumnsWidth;FieldsFullLine"
        sCommands = sCommands + "~SetColumnsDividerStyle;FieldsFullLine"
        sCommands = sCommands + "~SetFieldAlignment;Field,Number"
        sCommands = sCommands + "~SetFieldVerticalAlignment;Field,Number"
        sCommands = sCommands + "~EnableToolbarButtons;Buttons"
        sCommands = sCommands + "~DisableToolbarButtons;Buttons"

        '----- File -----
        sCommands = sCommands + "~CopyFile;Source,Destination"
        ' File operations name the source before the destination.
        sCommands = sCommands + "~MoveFile;Source,Destination"
        sCommands = sCommands + "~DeleteFile;File"
        sCommands = sCommands + "~RenameFile;File,NewName"
        sCommands = sCommands + "~FileExists;File"
        sCommands = sCommands + "~FirstFileInFolder;Folder"
        sCommands = sCommands + "~ZipFiles;FolderOrFileOrMask,TargetZipFile"
        sCommands = sCommands + "~SetSubTables;SubTablesFullLine"
        sCommands = sCommands + "~SetStatusText;StatusText"
        sCommands = sCommands + "~SetMousePointer;MousePointerValue"
        sCommands = sCommands + "~GetActiveControlText"
        sCommands = sCommands + "~FindNumber;Text"
        sCommands = sCommands + "~FindDate;Text"
        sCommands = sCommands + "~FindEmail;Text"

        ' Three parameters: Recordset, Field and Value.
        sCommands = sCommands + "~FindRecord;Recordset,Field,Value" 'Искать запись

        sCommands = sCommands + "~MinimizeToTray"
        sCommands = sCommands + "~InternetSearch"
        sCommands = sCommands + "~InternetSearchAuto;SearchWhat"
        sCommands = sCommands + "~Emailing"
        sCommands = sCommands + "~EmailByTemplate"
        sCommands = sCommands + "~Smsing"
        ' SendEmail takes five parameter names and SendSms three; both end with SQL.
        sCommands = sCommands + "~SendEmail;EmailTo,Subject,Message,Attachment,SQL"
        sCommands = sCommands + "~SendSms;SmsTo,Message,SQL"
        ' One bracket pair spans two names here, so splitting the parameter part on commas yields
        ' "[Width" and "Height]" as separate pieces.
        sCommands = sCommands + "~MakeSnapshot;[Width,Height],[FilePath]"
        sCommands = sCommands + "~RenumberOrdinal;Table,OrdinalField,ForeignKeyField,SortField"
        sCommands = sCommands + "~PressButton;ButtonCaption"
        sCommands = sCommands + "~PressKeyboardKey;KeyCode"
        sCommands = sCommands + "~CopyToClipboard;Text"
        sCommands = sCommands + "~PasteFromClipboard"
        sCommands = sCommands + "~ClearClipboard"
        sCommands = sCommands + "~FillFormByClipboardXML"
        sCommands = sCommands + "~ClickMenu;MenuCaption"
        sCommands = sCommands + "~GetControlValue;ControlCaption"
        sCommands = sCommands + "~SetControlValue;ControlCaption,Value"
        sCommands = sCommands + "~SetValueForCellRange;Value"
        ' SQL and procedure commands; OpenRecordset lists the recordset name before the SQL text.
        sCommands = sCommands + "~ExecuteSQL;SQL"
        sCommands = sCommands + "~ExecuteProcedure;Name"
        sCommands = sCommands + "~ExecuteProcedureForAll;Name"
        sCommands = sCommands + "~OpenRecordset;Recordset,SQL"
        sCommands = sCommands + "~GetRecordset;SQL"
        sCommands = sCommands + "~GetObject;IdentifierOrClass,ClassName"
        sCommands = sCommands + "~Delay;Seconds"

        '---- Actions with records ----
        sCommands = sCommands + "~ChangeNullsIntoZero;Table"
        ' Record and form actions; SetFormReadOnly brackets both of its parameters.
        sCommands = sCommands + "~SetFocus;Field"
        sCommands = sCommands + "~SetTab;IndexOrName"
        sCommands = sCommands + "~HideTab;IndexsOrNames"
        sCommands = sCommands + "~SetVisibleTabs;Captions"
        sCommands = sCommands + "~SetFormReadOnly;[FormName],[Value]"
        sCommands = sCommands + "~SetKeyboardLayout;Lang"

        ' AddLine has seven parameter names and AddShape ten, listed in the order shown.
        sCommands = sCommands + "~AddLine;X1,Y1,X2,Y2,Thickness,Color,Style"
        sCommands = sCommands + "~AddShape;ShapeType,FillStyle,FillColor,BorderColor,BorderWidth,BorderStyle,Left,Top,Width,Height"

        '---- Documents ----
        sCommands = sCommands + "~ViewFileField;[File]"
        ' All three parameter names of this entry are bracketed.
        sCommands = sCommands + "~SetFileField;[File],[FileField],[ID]"
        sCommands = sCommands + "~SaveFileField;[File]"
        sCommands = sCommands + "~ClearFileField"
        sCommands = sCommands + "~CreateTextFile;FileName,FileContent"

        ' Some parameter names end in "_out", matching the naming used for ByRef outputs elsewhere
        ' in this module.
        sCommands = sCommands + "~GetShortFileName;FullFileName,[PathToFile_out],[Extension_out],[WithExtension]"
        sCommands = sCommands + "~GetDetailsOfFile;FullFileName,[iColumn]"
        sCommands = sCommands + "~GetSettingValue;Key"
        sCommands = sCommands + "~SetSettingValue;sKey,Value"
        sCommands = sCommands + "~FillDefaultValue;[Field]"
        sCommands = sCommands + "~FillDefaultValues;[Table]"
        sCommands = sCommands + "~FillCalcFieldsFutureValues"
        sCommands = sCommands + "~FillOnStoreFields"
        sCommands = sCommands + "~UpdateOnStoreFields;[ProductID],[ProductsTable]"
        ' Six parameters; only the last, DateField, is bracketed.
        sCommands = sCommands + "~FillCalendarField;Table,Field,Value,DateFrom,DateTo,[DateField]"
        sCommands = sCommands + "~Cum"
        sCommands = sCommands + "~CheckAll;[Table],[Field]"
        sCommands = sCommands + "~UncheckAll;[Table],[Field]"
        sCommands = sCommands + "~Sum;FieldOrTableAndField"
        sCommands = sCommands + "~AddRecordsIntoSchedule;[Hours],[Year],[Table]"
        '----- Working with documents -----
        sCommands = sCommands + "~Translit;Text"
        ' The three spelling commands share the parameter list Amount,[Currency].
        sCommands = sCommands + "~SpellMoney;Amount,[Currency]"
        sCommands = sCommands + "~SpellNumber;Amount,[Currency]"
        sCommands = sCommands + "~SpellNumberInt;Amount,[Currency]"
        ' Three parameters: SQL, RowDelim and ColDelim.
        sCommands = sCommands + "~RecordsToString;SQL,RowDelim,ColDelim"

        '---- Other ----
        sCommands = sCommands + "~MsgBox;Prompt,Buttons,Title"
        ' MsgBox, InputDate and InputDateRange list Prompt before Title, whereas
        ' InputFromCheckboxes and InputFromRadioButtons list Title before Prompt.
        sCommands = sCommands + "~InputDate;Prompt,Title,Default"
        sCommands = sCommands + "~InputDateRange;Prompt,Title,Default"
        ' Seven parameter names, all bracketed.
        sCommands = sCommands + "~InputFromList;[Prompt],[Title],[Default],[ListOrSql],[ListType],[Width],[Height]"
        sCommands = sCommands + "~InputFromTable;Table"
        sCommands = sCommands + "~InputFromCheckboxes;[List],[Title],[Prompt]"
        sCommands = sCommands + "~InputFromRadioButtons;[List],[Title],[Prompt]"
        sCommands = sCommands + "~InputNumber;[Prompt],[Title]"
        ' InputFromSlider declares no parameters.
        sCommands = sCommands + "~InputFromSlider"

        '---- Form commands ----
        sCommands = sCommands + "~ShowForm;Name"
        sCommands = sCommands + "~ShowDialogOpen"
        ' Only SourceFile is bare; the other four names are bracketed.
        sCommands = sCommands + "~DoImport;SourceFile,[TargetTable],[MappingFileOrLine],[FieldHeaders],[Sheet]"
        sCommands = sCommands + "~GenerateBarcode"
        sCommands = sCommands + "~GenerateBarcodeEan13"
        ' Eleven bracketed parameter names, within the twelve outputs FillParamsByLine can fill.
        sCommands = sCommands + "~GetQRCodeString;[Name],[PersonalAcc],[BankName],[BIC],[CorrespAcc],[PayeeINN],[InvoiceDate],[InvoiceNumber],[LastName],[PayerAddress],[Sum]"
        sCommands = sCommands + "~GetClientIdByFio;Fio,[ClientsTable],[ClientField]"
        sCommands = sCommands + "~GetInvoiceIdByPaymentText;PaymentText"
        sCommands = sCommands + "~CreateView;ViewName,ViewCaption,ViewSql"

        ' VBScript takes the code text as its single parameter.
        sCommands = sCommands + "~VBScript;Code"

        ' The finished catalogue is built from scratch on each call; nothing is cached between
        ' calls.
        GetProgramCommands = sCommands
    End Function

End Module
