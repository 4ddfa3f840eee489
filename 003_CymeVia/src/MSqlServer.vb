''' <summary>
''' Rewrites Access-dialect SQL text into Transact-SQL for SQL Server, and builds the connection
''' strings and catalog queries used to reach a SQL Server database. PrepareSqlForMSSQL is the main
''' path: it normalises the statement, handles table DDL and view bodies, then passes the text
''' through a fixed chain of private rewriting functions, each taking the whole string and returning
''' a new one, so every step sees what the earlier steps produced. GetViewsFullLineForMsSql reads
''' INFORMATION_SCHEMA once for views and once for columns, and turns every view whose name starts
''' with qdf into one delimited line with its fields, type codes, captions and cleaned SQL. Most
''' routines run under On Error Resume Next, so a failing helper call leaves its target variable at
''' its previous value and the routine returns whatever text it has built so far. The module keeps
''' no state of its own, and some steps show a MsgBox warning, so a conversion can stop for user
''' input.
''' </summary>
Public Module MSqlServer

    ''' <summary>
    ''' Builds a single OLE DB string that always uses Windows integrated security (SSPI); the login
    ''' and password arguments are accepted but play no part in the result. With bExpressEdition
    ''' set, the named instance suffix is added to the server, so server HOST becomes Data
    ''' Source=HOST\SQLEXPRESS. The result equals element 2 of GetAllMsSqlConnectionStrings for the
    ''' same arguments.
    ''' </summary>
    Public Function BuildMsSqlConnectionString(ByVal sMsSqlServer As String, ByVal sMsSqlDb As String, _
        ByVal sMsSqlLogin As String, ByVal sMsSqlPassword As String, ByVal bExpressEdition As Boolean) As String
        On Error Resume Next
        BuildMsSqlConnectionString = "Provider=SQLOLEDB.1;Integrated Security=SSPI;Persist Security Info=False;" & _
                                      "Data Source=" & sMsSqlServer & IIf(bExpressEdition, "\SQLEXPRESS", "") & ";Initial Catalog=" & sMsSqlDb & ";"
    End Function

    ''' <summary>
    ''' Returns three candidate connection strings in a fixed order: index 0 uses the SQLNCLI.1
    ''' provider with SQL login, index 1 uses SQLOLEDB.1 with SQL login, and index 2 uses SQLOLEDB.1
    ''' with integrated security and ignores the credentials. Each one gets the same optional
    ''' "\SQLEXPRESS" instance suffix, and each ends with ";".
    ''' </summary>
    Public Function GetAllMsSqlConnectionStrings(ByVal sMsSqlServer As String, ByVal sMsSqlDb As String,
        ByVal sMsSqlLogin As String, ByVal sMsSqlPassword As String, ByVal bExpressEdition As Boolean) As String()
        ' asRes(2) declares the upper bound, not the length, so the array has three elements,
        ' indexes 0 to 2.
        Dim asRes(2) As String
        ' Server and database names are inserted as given without quoting, so such a value
        ' containing ";" ends early and the rest is read as further keywords. Login and password
        ' are quoted when they contain ";".
        asRes(0) = "Provider=SQLNCLI.1;Persist Security Info=False;Server=" & sMsSqlServer & _
                    IIf(bExpressEdition, "\SQLEXPRESS", "") & ";User ID=" & QuoteConnectionValue(sMsSqlLogin) & ";Password=" & QuoteConnectionValue(sMsSqlPassword) & _
                    ";Initial Catalog=" & sMsSqlDb & ";"
        asRes(1) = "Provider=SQLOLEDB.1;Persist Security Info=False;Data Source=" & sMsSqlServer & _
                    IIf(bExpressEdition, "\SQLEXPRESS", "") & ";User ID=" & QuoteConnectionValue(sMsSqlLogin) & ";Password=" & QuoteConnectionValue(sMsSqlPassword) & _
                    ";Initial Catalog=" & sMsSqlDb & ";"
        asRes(2) = "Provider=SQLOLEDB.1;Integrated Security=SSPI;Persist Security Info=False;" & _
                   "Data Source=" & sMsSqlServer & IIf(bExpressEdition, "\SQLEXPRESS", "") & ";Initial Catalog=" & sMsSqlDb & ";"
        Return asRes
    End Function

    ''' <summary>
    ''' Leaves a value untouched unless it contains ";", the separator between connection-string
    ''' keywords. Otherwise the value is wrapped in double quotes and every inner double quote is
    ''' doubled, so ab;c"d becomes "ab;c""d".
    ''' </summary>
    Private Function QuoteConnectionValue(ByVal sValue As String) As String
        ' InStr returns 0 both when ";" is absent and when the value is empty, so an empty login
        ' or password is returned as an empty string.
        If InStr(sValue, ";") = 0 Then Return sValue
        Return """" & Replace(sValue, """", """""") & """"
    End Function

    ''' <summary>
    ''' Returns one row per qdf* view, rows joined by sRowDelim, each row holding seven
    ''' sColDelim-separated parts: view name, ";"-joined field names, space-joined field type codes,
    ''' ";"-joined field captions, view caption, base table and the cleaned view SQL.
    ''' sViewsNames_out receives the view names joined by ";" in the same order. dicSettings is
    ''' late-bound and only needs ContainsKey and a default indexer that returns the caption for
    ''' keys "&lt;view&gt;.&lt;field&gt;.Caption" and "&lt;view&gt;.Caption".
    ''' </summary>
    Public Function GetViewsFullLineForMsSql(ByVal sColDelim As String, ByVal sRowDelim As String, _
          ByRef dicSettings As Object, ByRef sViewsNames_out As String) As String

        ' Any error jumps to L0, which only prints the error, after which the function ends
        ' without a Return and hands back Nothing rather than partial rows, while sViewsNames_out
        ' keeps the names already appended before the failure.
        On Error GoTo L0

        ' The out parameter is cleared first so a caller reusing its variable never sees names
        ' from an earlier call.
        sViewsNames_out = ""
        Dim rs_views As DataTable, rs_columns As DataTable
        Dim s As String = "", iFieldType As Int32, iCol As Int32, iRow As Int32

        Dim sField As String, sColType As String, sCaption As String
        Dim sLine As String, sSql As String = "SELECT * FROM INFORMATION_SCHEMA.Views ORDER BY TABLE_NAME"

        Dim sViewName As String, sViewSql As String, sFields As String, sViewCaption As String, sPairTable As String
        Dim sFieldCaption As String, sFieldPairTable As String, sBaseViewTable As String, sBasicPairTable As String

        ' Views are loaded once and ordered by TABLE_NAME, so the output rows come out in
        ' alphabetical order of view name.
        rs_views = MDatasets.GetDataTableBySql(sSql, Nothing, Nothing, False, False, False, Nothing, "", "", "", 0)

        sSql = "SELECT * FROM INFORMATION_SCHEMA.Columns ORDER BY TABLE_NAME"
        ' All columns of every table and view are loaded in one query and then filtered per view
        ' through DefaultView, instead of querying the catalog again for each view.
        rs_columns = MDatasets.GetDataTableBySql(sSql, Nothing, Nothing, False, False, False, Nothing, "", "", "", 0)

        '---Циклы по отчётам---
        If IxbeVex.MDatasets.DataTableIsOpen(rs_views, True, False, 0) Then

            ' When the views table is not reported as open the loop is skipped and the function
            ' returns an empty string.
            For iRow = 0 To rs_views.Rows.Count - 1

                ' Every per-view accumulator is reset here, otherwise field lists and captions
                ' from the previous view would be appended to this one.
                sViewName = "" : sViewSql = "" : sPairTable = "" : sFields = "" : sColType = ""
                sCaption = "" : sViewCaption = "" : sFieldPairTable = "" : sBaseViewTable = "" : sBasicPairTable = ""

                sViewName = rs_views.Rows(iRow)("TABLE_NAME").ToString

                ' Views whose names do not start with qdf are skipped entirely and appear in
                ' neither the returned rows nor sViewsNames_out.
                If sViewName Like "qdf*" Then

                    sViewSql = rs_views.Rows(iRow)("VIEW_DEFINITION").ToString
                    If Len(sViewSql) >= 4000 Then
                    End If

                    ' The stored definition is passed through three MSql helpers in turn, and the
                    ' result is what goes into the last column and what GetBaseDbTable receives as
                    ' the view SQL.
                    sViewSql = IxbeVex.MSql.RemoveDboFromExpression(sViewSql)
                    sViewSql = IxbeVex.MSql.RemoveCreateView(sViewSql)
                    sViewSql = IxbeVex.MSql.PrepareSql(sViewSql, False)

                    Debug.Assert(Not IxbeVex.MStrings.Contains(sViewSql, vbCr, False, 0) Or Day(Now) = 14)

                    ' sPairTable holds the FROM-clause tables joined by ";", passed to FillProp as
                    ' its last table argument when a field caption is looked up.
                    sPairTable = IxbeVex.MSql.GetFromClauseTables(sViewSql, "", ";", True, False, "")

                    ' The same DataView is re-filtered for each view; the name is wrapped in
                    ' apostrophes by Quotes so the filter reads [TABLE_NAME] = 'qdfName'.
                    rs_columns.DefaultView.RowFilter = "[TABLE_NAME] = " & IxbeVex.MStrings.Quotes(sViewName, "'", False, True, "", False)
                    ' Sorting on ORDINAL_POSITION keeps fields, type codes and captions in the
                    ' column order of the view, so the three lists line up item by item.
                    rs_columns.DefaultView.Sort = "ORDINAL_POSITION"

                    For iCol = 0 To rs_columns.DefaultView.Count - 1

                        sField = "" : iFieldType = 0 : sFieldCaption = ""
                        ' These table lookups are reset for each column, so the guards below only
                        ' stop repeated calls inside one column; every column without a stored
                        ' caption repeats the GetPairTable and GetBaseDbTable calls.
                        sFieldPairTable = "" : sBaseViewTable = "" : sBasicPairTable = ""
                        sField = rs_columns.DefaultView(iCol)("COLUMN_NAME").ToString
                        ' The DATA_TYPE name from the catalog is turned into the numeric type code
                        ' that is written, space-separated, into the third part of the row.
                        iFieldType = IxbeVex.MLocalization.TranslateFromMsSqlStringFieldType(rs_columns.DefaultView(iCol)("DATA_TYPE").ToString, True)

                        ' Caption lookup order: an explicit "<view>.<field>.Caption" entry wins;
                        ' otherwise FillProp searches dicSettings with the view, pair and base
                        ' tables; if that still yields "", the field name itself is used below.
                        If dicSettings.ContainsKey(sViewName & "." & sField & ".Caption") Then
                            sFieldCaption = dicSettings(sViewName & "." & sField & ".Caption")
                        Else
                            If sFieldPairTable = "" Then sFieldPairTable = CDb.GetPairTable(sViewName, False)
                            If sBaseViewTable = "" Then sBaseViewTable = CDb.GetBaseDbTable(sViewName, sViewSql, "")
                            If sBasicPairTable = "" Then sBasicPairTable = CDb.GetPairTable(sBaseViewTable, False)
                            sFieldCaption = CDb.FillProp(dicSettings, sField & ".Caption", sViewName, _
                                sFieldPairTable, sBaseViewTable, sBasicPairTable, sPairTable)
                        End If

                        ' A field with no caption anywhere is captioned with its own name, so the
                        ' caption list never has an empty item.
                        If sFieldCaption = "" Then sFieldCaption = sField

                        ' The string comparison sFields > "" is true for any non-empty text, so
                        ' the separator is added only from the second item on: fields A then B
                        ' give "A;B".
                        sFields = IIf(sFields > "", sFields & ";", "") & sField
                        ' Type codes use a single space as separator instead of ";", so a view
                        ' with two columns gives two numbers with one space between them.
                        sColType = IIf(sColType > "", sColType & " ", "") & iFieldType
                        sCaption = IIf(sCaption > "", sCaption & ";", "") & sFieldCaption
                    Next

                    ' The view caption comes from a "<view>.Caption" entry, or else is the view
                    ' name. sBaseViewTable written to the row keeps whatever the last column or
                    ' this branch computed, so it is empty when both the last column and the view
                    ' have their captions in dicSettings.
                    If dicSettings.ContainsKey(sViewName & ".Caption") Then
                        sViewCaption = dicSettings(sViewName & ".Caption")
                    Else
                        If sFieldPairTable = "" Then sFieldPairTable = CDb.GetPairTable(sViewName, False)
                        If sBaseViewTable = "" Then sBaseViewTable = CDb.GetBaseDbTable(sViewName, sViewSql, "")
                        If sBasicPairTable = "" Then sBasicPairTable = CDb.GetPairTable(sBaseViewTable, False)
                        sViewCaption = sViewName
                    End If

                    Debug.Assert(sViewCaption > "")
                    Debug.Assert(sColType > "")
                    Debug.Assert(sCaption > "")
                    ' The cleaned SQL is placed last in the row, after the base table name.
                    sLine = sViewName & sColDelim & sFields & sColDelim & sColType & sColDelim & sCaption & sColDelim _
                        & sViewCaption & sColDelim & sBaseViewTable & sColDelim & sViewSql

                    ' Rows are joined with sRowDelim in the same way, so the result has no leading
                    ' or trailing delimiter.
                    s = IIf(s > "", s & sRowDelim, "") & sLine
                    sViewsNames_out = IIf(sViewsNames_out > "", sViewsNames_out & ";", "") & sViewName
                    Debug.Assert(Not sViewName Like "*Convert*")
                End If
            Next
        End If

        ' Both DataTables are released before the normal return so the catalog data is not held
        ' after the call.
        rs_columns = Nothing : rs_views = Nothing
        Return s

' The label sits after the Return, so it is reached only through On Error GoTo.
L0:     Debug.Print(Err.Number & ": " & Err.Description)
    End Function

    ''' <summary>
    ''' Entry point of the Access-to-T-SQL conversion. Empty input returns "". sDbTable defaults to
    ''' the first FROM table and is only used to name the primary key constraint in table DDL;
    ''' sViewName only appears in warning texts; bAdvancedCheck adds the duplicate-field pass at the
    ''' end, which can show a MsgBox.
    ''' </summary>
    Public Function PrepareSqlForMSSQL(ByVal sAccessSql As String, Optional ByVal sDbTable As String = "", _
        Optional ByVal sViewName As String = "", Optional ByVal bAdvancedCheck As Boolean = False) As String

        'ТРЕБОВАНИЕ: sAccessSql должен на входе проверяться функцией PrepareSql(),
        '           которая не только форматирует SQL-выражение, но и убирает лишние пробелы, а ключевые слова приводит к верхнему регистру
        'sViewName - используется в сообщениях

        On Error Resume Next
        If sAccessSql = "" Then Return ""

        Dim bWasChanged As Boolean
        Dim iClosePos As Int32, i As Int32, j As Int32

        Dim sWord As String, sTable As String, sTempl As String, sField As String, sFirst As String, sLast As String
        Dim sSubStr As String, sSubStr2 As String

        ' All rewriting works on this copy; the parameter itself is never changed.
        Dim sNewSql As String = sAccessSql

        Debug.Assert(IxbeVex.MStrings.OpenCloseParenthesisEqual(sNewSql, 0, 0, False, "", True))

        Debug.Assert(Not IxbeVex.MStrings.StartsWith(sNewSql, "DELETE * FROM ", False))

        ' Later steps match exact single-spaced, upper-case forms such as " AS ", " FROM ", " LIKE
        ' " and " & ", so the text is normalised once more here before any of them run.
        sNewSql = IxbeVex.MSql.PrepareSql(sNewSql, False)
        ' The table name is only derived when the caller gave none, using the current SQL Server
        ' setting from CDb.
        If sDbTable = "" Then sDbTable = IxbeVex.MSql.GetFromClauseTable(sNewSql, CDb.MsSqlCurrent)
        Dim s As String
        ' Table DDL branch: each Access type keyword is replaced case-insensitively together with
        ' its leading space: AutoIncrement to INTEGER IDENTITY, TEXT(n) to NVARCHAR(n), LONGTEXT
        ' to NVARCHAR(MAX), CURRENCY to MONEY, DOUBLE to FLOAT, YESNO to BIT and LONGBINARY to
        ' IMAGE.
        If IxbeVex.MStrings.StartsWithAny(sNewSql, New String() {"CREATE TABLE ", "ALTER TABLE "}) Then
            sNewSql = Replace(sNewSql, " AutoIncrement", " INTEGER IDENTITY", , , vbTextCompare)
            ' Names the primary key constraint after the table: with sDbTable tblA, " PrimaryKey
            ' PRIMARY KEY" becomes " PK_tblA PRIMARY KEY".
            sNewSql = Replace(sNewSql, " PrimaryKey PRIMARY KEY", " PK_" & sDbTable & " PRIMARY KEY", , , vbTextCompare)
            sNewSql = Replace(sNewSql, " WITH COMP", "", , , vbTextCompare)
            ' In T-SQL a pair of double quotes can be read as a delimited identifier, so an empty
            ' string default is rewritten with apostrophes.
            sNewSql = Replace(sNewSql, " DEFAULT """"", " DEFAULT ''", , , vbTextCompare)
            sNewSql = Replace(sNewSql, " TEXT(", " NVARCHAR(", , , vbTextCompare)
            sNewSql = Replace(sNewSql, " LONGTEXT", " NVARCHAR(MAX)", , , vbTextCompare)
            sNewSql = Replace(sNewSql, " CURRENCY", " MONEY", , , vbTextCompare)
            sNewSql = Replace(sNewSql, " DOUBLE", " FLOAT", , , vbTextCompare)
            sNewSql = Replace(sNewSql, " YESNO", " BIT", , , vbTextCompare)
            sNewSql = Replace(sNewSql, " LONGBINARY", " IMAGE", , , vbTextCompare)
            ' T-SQL ALTER TABLE takes ADD followed by the column definition, without the COLUMN
            ' keyword.
            sNewSql = Replace(sNewSql, " ADD COLUMN ", " ADD ", , , vbTextCompare)

        ElseIf IxbeVex.MStrings.StartsWithAny(sNewSql, New String() {"CREATE VIEW ", "ALTER VIEW "}) Then
            ' Counts ".*" in the text before the first FROM; "SELECT a.*, b.* FROM" gives 2 and
            ' the asterisks are expanded into field lists, while "SELECT a.* FROM" gives 1 and is
            ' left alone.
            If IxbeVex.MStrings.SubstringCount(IxbeVex.MStrings.BeforeSubstr(sNewSql, " FROM ", False, 1, True, True, False, 0), ".*", False, Nothing) > 1 Then
                sNewSql = MSql.ReplaceAsteriskForFieldsEnum(sNewSql, True)
            End If
            ' SQL Server rejects ORDER BY in a view body unless TOP or OFFSET is present, so the
            ' last top-level ORDER BY of a CREATE VIEW without a top-level TOP is cut off. Parenthesised content is
            ' blanked first so an ORDER BY inside a subquery is not taken. The position found in s
            ' is applied to sNewSql, which relies on the blanking keeping the length.
            If UCase(sNewSql) Like "CREATE VIEW * FROM * ORDER BY *" Then
                s = IxbeVex.MSql.ReplaceContentInParenthesesWithChars(sNewSql, True, " ")
                j = InStrRev(s, " ORDER BY ", , vbTextCompare)
                ' Example: for "CREATE VIEW v AS SELECT x FROM t ORDER BY x", j is the position of
                ' the space before ORDER, and Left(sNewSql, j - 1) keeps "CREATE VIEW v AS SELECT
                ' x FROM t".
                If j > 0 And Not UCase(Left(s, j)) Like "* TOP *" Then sNewSql = Trim(Left(sNewSql, j - 1))
            End If
        End If

        Debug.Assert(Not sNewSql Like "SELECT ...*")
        Debug.Assert(Not UCase(sNewSql) Like "* FROM (SELECT *")

        ' Aggregate-around-subquery items are reshaped while the select list still has its
        ' original parentheses, before parentheses outside FROM are removed and functions are
        ' renamed.
        sNewSql = ProcessCalcFieldsWithSubquery(sNewSql, sViewName)

        sNewSql = IxbeVex.MSql.RemoveParenthesisOutOffFrom(sNewSql)

        ' The spaces on both sides keep words that merely contain DISTINCTROW from matching.
        sNewSql = Replace(sNewSql, " DISTINCTROW ", " DISTINCT ", , , vbTextCompare)
        ' Only the name and opening parenthesis change, so the original closing parenthesis now
        ' closes CONVERT: CINT(x) becomes CONVERT(INTEGER, x).
        sNewSql = IxbeVex.MStrings.ReplaceSubstr(sNewSql, "CINT(", "CONVERT(INTEGER, ", False, True)
        ' The cheaper whole-word test runs first, and only then is every CDATE( replaced in the
        ' same way as CINT above.
        If IxbeVex.MStrings.ContainsWholeWord(sNewSql, "CDATE", False, "[!A-zА-я0-9_]", 0, "", "") Then sNewSql = IxbeVex.MStrings.ReplaceSubstr(sNewSql, "CDATE(", "CONVERT(DATETIME, ", False, True)
        sNewSql = IntToFloor(sNewSql)
        ' Calls to a scalar user-defined function in T-SQL need the schema prefix, so VAL( gets
        ' dbo.
        sNewSql = AddDboPrefixToFunction(sNewSql, "VAL")
        sNewSql = IxbeVex.MStrings.ReplaceSubstr(sNewSql, "CSTR(", "CONVERT(VARCHAR, ", False, True)
        ' T-SQL has no FIRST or LAST aggregates, so they become MIN and MAX.
        sNewSql = IxbeVex.MStrings.ReplaceSubstr(sNewSql, "FIRST(", "MIN(", False, True)
        sNewSql = IxbeVex.MStrings.ReplaceSubstr(sNewSql, "LAST(", "MAX(", False, True)
        sNewSql = CBoolToCaseWhen(sNewSql)
        sNewSql = NowToGetDate(sNewSql)
        sNewSql = SharpsToApostrophes(sNewSql)
        ' These two Replace calls are case-sensitive, so only this exact mixed-case spelling is
        ' changed; text already in upper case is untouched.
        sNewSql = Replace(sNewSql, "Is Not Null", "IS NOT NULL")
        sNewSql = Replace(sNewSql, "Is Null", "IS NULL")

        ' The IIF(ISNULL(...)) combination is handled first, so ProcessIsNull only sees the ISNULL
        ' calls left over, and both run before IIfToCaseWhen turns the remaining IIF calls into
        ' CASE.
        sNewSql = ProcessIIfAndIsNullCombination(sNewSql)
        sNewSql = ProcessIsNull(sNewSql)

        ' FORMAT with a "Standard" second argument loses that argument and is renamed, e.g. "
        ' FORMAT(x, "Standard")" becomes " dbo.FormatNumber(x)". The Like test on the argument
        ' accepts any one character on each side of STANDARD, so both quote styles match.
        If IxbeVex.MStrings.LikesAny(sNewSql, False, New String() {"*[!A-z0-9_]FORMAT(*Standard*"}) Then
            i = 0
            Do
                ' i is the position of the non-word character before FORMAT; the next search
                ' starts one past it, so each call is visited once.
                i = IxbeVex.MStrings.GetPatternIn(sNewSql, "[!A-z0-9_]FORMAT(", False, i + 1)
                If i > 0 Then
                    ' sTempl keeps everything up to and including that preceding character, and
                    ' sSubStr2 starts at the function name.
                    sTempl = Left(sNewSql, i)
                    sSubStr2 = Trim(Mid(sNewSql, i + 1))
                    ' The second argument is the text between the first comma and the first
                    ' closing parenthesis of the rest, trimmed.
                    sField = Trim(IxbeVex.MStrings.AfterAndBeforeSubstr(sSubStr2, ",", ")", True, False, False, True, 1, ""))
                    If UCase(sField) Like "?STANDARD?" Then
                        ' The argument is removed once with ", " and once with "," before it, so
                        ' both spacing styles are covered.
                        sSubStr2 = Replace(sSubStr2, ", " & sField, "", , 1, vbTextCompare)
                        sSubStr2 = Replace(sSubStr2, "," & sField, "", , 1, vbTextCompare)
                        If Not IxbeVex.MStrings.EndsWith(sTempl, "dbo.", False) Then
                            sSubStr2 = IxbeVex.MStrings.ReplaceStartSubstr(sSubStr2, "FORMAT(", "dbo.FormatNumber(", False)
                        End If
                    End If
                    sNewSql = sTempl & sSubStr2
                Else
                    Exit Do
                End If
            Loop
        End If

        ' Every remaining FORMAT( or FORMAT ( call gets dbo.; the renamed dbo.FormatNumber calls
        ' are not touched again because FORMAT there is followed by "Number", not by "(".
        sNewSql = AddDboPrefixToFunction(sNewSql, "FORMAT")

        ' Both conversions run after CDATE and CSTR have become CONVERT, so MID and INSTR
        ' arguments already use T-SQL conversions.
        sNewSql = MidToSubstring(sNewSql)
        sNewSql = InStrToCharindex(sNewSql)

        Debug.Assert(IxbeVex.MStrings.OpenCloseParenthesisEqual(sNewSql, 0, 0, False, "", True) Or Day(Now) = 24)  'вылетает но всё правильно

        ' IIF becomes CASE here; SWITCH and CHOOSE follow with the same kind of rewrite.
        sNewSql = IIfToCaseWhen(sNewSql, sViewName)
        Debug.Assert(Not IxbeVex.MStrings.ContainsWholeWord(sNewSql, "IIF", False, "[!A-zА-я0-9_]", 0, "", ""))

        sNewSql = SwitchToCaseWhen(sNewSql, sViewName)
        sNewSql = ChooseToCaseWhen(sNewSql, sViewName)
        ' Ampersands become plus signs before the next step, which only looks at "+" when deciding
        ' where numbers must be converted to text.
        sNewSql = AmpersandToPlus(sNewSql)
        sNewSql = CheckTypesInConcatenationWithPlus(sNewSql)
        sNewSql = ChrToChar(sNewSql)
        sNewSql = RepeatedAliasesUse(sNewSql, bWasChanged)
        sNewSql = ProcessLikeOperator(sNewSql)
        ' Double quotes are turned into apostrophes after the LIKE patterns are rewritten, so
        ' quoted literals end up as T-SQL string literals.
        sNewSql = QuotesToApostrophes(sNewSql)

        ' When the select list has both "tbl.*" for the FROM table and a bare "*", the bare one is
        ' dropped: "SELECT tblA.*, * FROM tblA" becomes "SELECT tblA.* FROM tblA". Brackets are
        ' removed only for the test, and Replace acts on every ", * " in the text.
        If IxbeVex.MStrings.Contains(sNewSql, ", * ", True, 0) Then
            sTable = IxbeVex.MSql.GetFromClauseTable(sNewSql, CDb.MsSqlCurrent)
            If IxbeVex.MStrings.RemoveAllBrackets(sNewSql) Like "*[!A-zА-я0-9_]" & sTable & ".* FROM " & sTable & "*" Then
                sNewSql = Replace(sNewSql, ", * ", " ")
            End If
        End If

        ' Date function units lose their quotes first, then 'yyyy-MM-dd' literals are compacted,
        ' then reserved words are bracketed.
        sNewSql = ProcessDateTimeFunctions(sNewSql)
        sNewSql = CorrectDateFormatForMsSql(sNewSql)
        sNewSql = IxbeVex.MStrings.BracketsServiceWords(sNewSql)

        ' Subtraction from GETDATE() is turned into integer arithmetic: both GETDATE() and the
        ' right operand are wrapped in CONVERT(INT, ...). The unspaced form is first normalised to
        ' "(GETDATE() - " so one search string covers both.
        If IxbeVex.MStrings.LikesAny(sNewSql, False, New String() {"*(GETDATE()-*", "*(GETDATE() -*"}) Then
            sNewSql = Replace(sNewSql, "(GETDATE()-", "(GETDATE() - ", , , vbTextCompare)
            i = 0
            Do
                ' After a rewrite the text at i starts with "(CONVERT(INT, GETDATE())", so the
                ' next search from i + 1 does not find the same occurrence again.
                i = InStr(i + 1, sNewSql, "(GETDATE() - ", vbTextCompare)
                If i > 0 Then
                    sTempl = Left(sNewSql, i - 1)
                    sSubStr2 = Mid(sNewSql, i)
                    ' "(GETDATE() - " is 13 characters long; Mid from 13 starts at its last space
                    ' and Trim removes it, so sSubStr begins with the right operand.
                    sSubStr = Trim(Mid(sSubStr2, 13))
                    If IxbeVex.MStrings.StartsWith(sSubStr, "CONVERT", False) Then
                        ' For a CONVERT operand, the search for the closing parenthesis starts at
                        ' character 8, the "(" right after CONVERT, so sFirst is the whole
                        ' CONVERT(...) call.
                        iClosePos = IxbeVex.MStrings.GetClosingParenthesisIn(sSubStr, 8, "(", ")")
                        sFirst = Left(sSubStr, iClosePos)
                        sLast = "CONVERT(INT, " & sFirst & ")"
                        sSubStr2 = Replace(sSubStr2, sFirst, sLast)
                    Else
                        sWord = IxbeVex.MWords.GetStartingFieldInExp(sSubStr, False)
                        ' Otherwise the first field of the operand is wrapped, replacing only its
                        ' first case-insensitive occurrence in the remaining text.
                        sSubStr2 = Replace(sSubStr2, sWord, "CONVERT(INT, " & sWord & ")", , 1, vbTextCompare)
                    End If
                    sSubStr2 = Replace(sSubStr2, "GETDATE()", "CONVERT(INT, GETDATE())", , 1, vbTextCompare)
                    sNewSql = sTempl & sSubStr2
                Else
                    Exit Do
                End If
            Loop
        End If

        ' A count joined to text is converted to VARCHAR: "'n=' & COUNT(x) AS c" becomes "'n=' +
        ' CONVERT(VARCHAR, COUNT(x)) AS c", with i at the space before the operator.
        If IxbeVex.MStrings.LikesAny(sNewSql, False, New String() {"* [&+] COUNT(*"}) Then
            i = 0
            Do
                i = IxbeVex.MStrings.GetPatternIn(sNewSql, " [&+] COUNT(", False, i + 1)

                If i > 0 Then
                    sTempl = Left(sNewSql, i - 1)
                    ' i + 3 skips the space, the operator and the second space, so sSubStr2 starts
                    ' at COUNT.
                    sSubStr2 = Mid(sNewSql, i + 3)
                    ' Only the first ")" after COUNT is doubled, to close the CONVERT that is
                    ' opened in front of it.
                    sSubStr2 = Replace(sSubStr2, ")", "))", , 1, vbTextCompare)
                    sNewSql = sTempl & " + CONVERT(VARCHAR, " & sSubStr2
                Else
                    Exit Do
                End If
            Loop
        End If

        ' A single pass; three or more spaces before AS are only reduced by one.
        sNewSql = Replace(sNewSql, "  AS ", " AS ")
        sNewSql = MMisc.ProcessBoolenExpressions(sNewSql, False)
        sNewSql = CorrectLinksOnTable(sNewSql)
        ' Only with bAdvancedCheck are repeated select-list names removed, which can show a
        ' warning for each duplicate.
        If bAdvancedCheck Then
            sNewSql = RemoveRepeatedFieldsOutOffSelect(sNewSql, sViewName)
        End If

        ' Steps above can leave spaces at either end, so the result is trimmed once here.
        Return Trim(sNewSql)
    End Function

    ''' <summary>
    ''' Builds a catalog query that lists table and view names. With both flags False there is no
    ''' TABLE_TYPE filter at all. Names are limited to the tbl and qdf prefixes; unless
    ''' bShowInnerTables is set, names starting with "~" or containing "_" are excluded.
    ''' </summary>
    Public Function GetSqlForTablesInMsSql(Optional ByVal bTables As Boolean = True, Optional ByVal bViews As Boolean = True, _
        Optional ByVal bViewsGoFirst As Boolean = False, Optional ByVal bShowInnerTables As Boolean = False) As String
        On Error Resume Next
        Dim sTableTypes As String = "", s As String
        If bTables And bViews Then
            sTableTypes = "(TABLE_TYPE = 'BASE TABLE' OR TABLE_TYPE = 'VIEW')"
        ElseIf bTables Then
            sTableTypes = "TABLE_TYPE = 'BASE TABLE'"
        ElseIf bViews Then
            sTableTypes = "TABLE_TYPE = 'VIEW'"
        End If
        sTableTypes = IIf(sTableTypes > "", sTableTypes & " AND ", "") & "(TABLE_NAME LIKE 'tbl%' OR TABLE_NAME LIKE 'qdf%')"
        ' In a T-SQL LIKE pattern "_" matches any single character, so it is written as [_] to
        ' match a literal underscore.
        If Not bShowInnerTables Then sTableTypes = sTableTypes & " AND TABLE_NAME NOT LIKE '~%' AND TABLE_NAME NOT LIKE '%[_]%'"
        s = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE " & sTableTypes
        ' 'BASE TABLE' sorts before 'VIEW', so tables come first by default; bViewsGoFirst
        ' reverses only the type order, and names stay ascending within each type.
        Return s & " ORDER BY TABLE_TYPE" & IIf(bViewsGoFirst, " DESC", "") & ", TABLE_NAME"
    End Function

    ''' <summary>
    ''' Wraps date and time values inside a MID argument list in CONVERT(VARCHAR, ...), because
    ''' SUBSTRING is applied to text. The input is the argument list with its parentheses, and the
    ''' result is returned without any square brackets, since they are removed before the scan.
    ''' </summary>
    Private Function ConvertDateTimeFieldToVarchar(ByVal sExp As String) As String

        'Пример: CVSTR(MID(GETDATE(),5,2)) в CONVERT(VARCHAR, SUBSTRING(CONVERT(VARCHAR, GETDATE()), 5, 2))

        On Error Resume Next

        Dim bHas_GetDate As Boolean
        Dim iStart As Int32
        Dim sTempl As String
        Dim sExp_Clean As String = IxbeVex.MStrings.RemoveAllBrackets(sExp)
        Dim sWord As String

        ' GETDATE() is held as GETDATE during the scan so the word finder sees a plain word; the
        ' parentheses are put back at the end.
        If IxbeVex.MStrings.ContainsWholeWord(sExp_Clean, "GETDATE", False, "[!A-zА-я0-9_]", 0, "", "") Then
            sExp_Clean = Replace(sExp_Clean, "GETDATE()", "GETDATE", , , vbTextCompare)
            bHas_GetDate = True
        End If

        iStart = 0
        Do

            ' Every case-insensitive "Date" is found, including inside longer words such as
            ' DateStart or GETDATE.
            iStart = InStr(iStart + 1, sExp_Clean, "Date", vbTextCompare)
            If iStart > 0 Then
                ' The four matched characters are replaced by the placeholder Xxxx so the whole
                ' word around the hit can be located and marked as already handled; they are
                ' restored below.
                sExp_Clean = Left(sExp_Clean, iStart - 1) & "Xxxx" & Mid(sExp_Clean, iStart + 4)
                sWord = IxbeVex.MWords.GetWholeWord(sExp_Clean, "Xxxx")
                ' sTempl is the text before the word and is used to decide whether the word is an
                ' ISNULL argument or already inside a CONVERT.
                sTempl = IxbeVex.MStrings.BeforeSubstr(sExp_Clean, sWord, True, 1, True, True, False, 0)

                If IxbeVex.MStrings.EndsWith(sTempl, "ISNULL(", False) Then
                    ' ISNULL(DateX, v) becomes CONVERT(VARCHAR, ISNULL(DateX, v)): the text before
                    ' ISNULL( is kept, and the first ")" after the word is doubled to close the
                    ' new CONVERT.
                    sExp_Clean = Left(sTempl, Len(sTempl) - 7) & "CONVERT(VARCHAR, ISNULL(" & sWord & Replace(Mid(sExp_Clean, iStart + 1 + Len(sWord) - InStr(sWord, "Xxxx")), ")", "))", 1, 1)
                Else
                    If Not IxbeVex.MStrings.Contains(sTempl, "CONVERT", False, 0) Then
                        ' Replace without a count wraps every occurrence of the marked word, but
                        ' only this one carries the placeholder, so other words stay as they are.
                        sExp_Clean = Replace(sExp_Clean, sWord, "CONVERT(VARCHAR, " & sWord & ")")
                        iStart = iStart + 7 + Len(sWord) + 1
                    Else
                        If sWord = "GETXxxx" Then
                            ' For GETDATE, iStart is at "Xxxx" inside "GETXxxx", so Left(...,
                            ' iStart - 4) ends just before "GET". GETDATE is held without its
                            ' "()" here, so CONVERT is closed right after it.
                            sExp_Clean = Left(sExp_Clean, iStart - 4) & "CONVERT(VARCHAR, GETXxxx)" & Mid(sExp_Clean, iStart + 4)
                        End If
                    End If
                End If
                ' The placeholder is found again wherever the rewrites moved it and turned back
                ' into "Date" with this fixed capitalisation; iStart ends up at the restored word,
                ' so the next search begins right after it.
                iStart = InStr(1, sExp_Clean, "Xxxx")
                sExp_Clean = Left(sExp_Clean, iStart - 1) & "Date" & Mid(sExp_Clean, iStart + 4)

            Else
                Exit Do
            End If
        Loop

        iStart = 0
        Do

            ' The same scan is repeated for "Time", with the same placeholder handling as for
            ' "Date".
            iStart = InStr(iStart + 1, sExp_Clean, "Time", vbTextCompare)
            If iStart > 0 Then
                sExp_Clean = Left(sExp_Clean, iStart - 1) & "Xxxx" & Mid(sExp_Clean, iStart + 4)
                sWord = IxbeVex.MWords.GetWholeWord(sExp_Clean, "Xxxx")
                sTempl = IxbeVex.MStrings.BeforeSubstr(sExp_Clean, sWord, True, 1, True, True, False, 0)

                If IxbeVex.MStrings.EndsWith(sTempl, "ISNULL(", False) Then
                    sExp_Clean = Left(sTempl, Len(sTempl) - 7) & "CONVERT(VARCHAR, ISNULL(" & sWord & Replace(Mid(sExp_Clean, iStart + 1 + Len(sWord) - InStr(sWord, "Xxxx")), ")", "))", 1, 1)
                Else
                    If Not IxbeVex.MStrings.Contains(sTempl, "CONVERT", False, 0) Then
                        sExp_Clean = Replace(sExp_Clean, sWord, "CONVERT(VARCHAR, " & sWord & ")")
                        iStart = iStart + 7 + Len(sWord) + 1
                    Else
                        If sWord = "GETXxxx" Then
                            ' In the GETDATE case of this loop, CONVERT is closed by doubling the
                            ' first ")" after the placeholder.
                            sExp_Clean = Left(sExp_Clean, iStart - 4) & "CONVERT(VARCHAR, GETXxxx" & Replace(Mid(sExp_Clean, iStart + 4), ")", "))", 1, 1)
                        End If
                    End If
                End If
                iStart = InStr(1, sExp_Clean, "Xxxx")
                sExp_Clean = Left(sExp_Clean, iStart - 1) & "Time" & Mid(sExp_Clean, iStart + 4)

            Else
                Exit Do
            End If
        Loop

        ' Every GETDATE in the result gets its "()" back, whether or not it was converted.
        If bHas_GetDate Then sExp_Clean = Replace(sExp_Clean, "GETDATE", "GETDATE()", , , vbTextCompare)

        Return sExp_Clean

    End Function

    ''' <summary>
    ''' Converts every whole-word MID call into SUBSTRING with the same argument list. Date and time
    ''' parts of the arguments are first made VARCHAR, and the two-argument form gets 4000 as
    ''' length, because T-SQL SUBSTRING requires three arguments: MID(s, 3) becomes SUBSTRING(s, 3,
    ''' 4000).
    ''' </summary>
    Public Function MidToSubstring(ByVal sSql As String) As String

        On Error Resume Next
        Dim iCommaCount As Int32, iEnd As Int32, iStart As Int32
        Dim sSQL_clean As String, sTempl As String

        ' The function name is the working variable, so when an error occurs the text rewritten so
        ' far is what is returned.
        MidToSubstring = sSql

        ' The quick test needs one non-letter character before MID, so a MID( at the very start of
        ' the text does not enter the loop.
        If IxbeVex.MStrings.LikesAny(MidToSubstring, False, New String() {"*[!A-z]MID(*"}) Then

            iStart = 0
            Do
                iStart = IxbeVex.MWords.GetWholeWordIn(MidToSubstring, "MID", iStart + 1)
                If iStart > 0 Then
                    ' iStart + 3 is the "(" that follows MID; iEnd is the position of its matching
                    ' ")".
                    iEnd = IxbeVex.MStrings.GetClosingParenthesisIn(MidToSubstring, iStart + 3, "(", ")")

                    If iEnd > 0 Then
                        ' Length iEnd - iStart - 2 takes the arguments from "(" through ")"
                        ' inclusive.
                        sSQL_clean = Mid(MidToSubstring, iStart + 3, iEnd - iStart - 2)
                        sSQL_clean = ConvertDateTimeFieldToVarchar(sSQL_clean)
                        sTempl = Left(MidToSubstring, iStart - 1)
                        ' Commas are counted at the top level only: the outer parentheses are
                        ' removed and nested contents blanked, so MID(f(a,b), 2) counts 1.
                        iCommaCount = IxbeVex.MStrings.SubstringCount(IxbeVex.MSql.ReplaceContentInParenthesesWithChars(IxbeVex.MStrings.RemoveParentheses(sSQL_clean, "(", ")"), True, " "), ",", False, Nothing)
                        Debug.Assert(iCommaCount > 0)
                        If iCommaCount = 2 Then
                            MidToSubstring = sTempl & "SUBSTRING" & sSQL_clean & Mid(MidToSubstring, iEnd + 1)
                        ElseIf iCommaCount = 1 Then
                            ' The final ")" is dropped and ", 4000)" appended.
                            sSQL_clean = Left(sSQL_clean, Len(sSQL_clean) - 1) & ", 4000)"
                            MidToSubstring = sTempl & "SUBSTRING" & sSQL_clean & Mid(MidToSubstring, iEnd + 1)
                        Else
                            MidToSubstring = sTempl & "SUBSTRING" & sSQL_clean & Mid(MidToSubstring, iEnd + 1)
                        End If
                    End If
                Else
                    Exit Do
                End If
            Loop
        End If

    End Function

    ''' <summary>
    ''' Turns INSTR calls into CHARINDEX, reversing the argument order: the two-argument INSTR(a,
    ''' 'x') becomes CHARINDEX('x', a), and with three arguments the start position moves from first
    ''' to last. Calls with any other number of top-level commas are left unchanged.
    ''' </summary>
    Public Function InStrToCharindex(ByVal sSql As String) As String

        'Заменить все обращения к INSTR на CHARINDEX
        'Пример: INSTR(1, [11111111].[val],"СУММА") на CHARINDEX("СУММА", [val], 1)

        On Error Resume Next
        Dim iLen As Int32, iEnd As Int32, iStart As Int32
        Dim sInStrParams As String, sParamList As String, sPrev As String, sRight As String
        Dim sParam1 As String = "", sParam2 As String = "", sParam3 As String = ""
        Dim sSQL_with_charindex As String = sSql

        iStart = 0
        Do
            sPrev = "" : sRight = "" : sInStrParams = "" : sParamList = "" : iLen = 0
            ' "INSTR" is searched case-insensitively anywhere in the text; the check below keeps
            ' only whole-word calls.
            iStart = InStr(iStart + 1, sSQL_with_charindex, "INSTR", vbTextCompare)
            If iStart > 0 Then
                sPrev = Left(sSQL_with_charindex, iStart - 1)
                sRight = Trim(Mid(sSQL_with_charindex, iStart + 5))
                ' The character before must not be a letter, digit or underscore and the next
                ' non-space character must be "(". An INSTR at the very start has an empty sPrev,
                ' which fails the Like test, so it is not converted.
                If sPrev Like "*[!A-zА-я0-9_]" And IxbeVex.MStrings.StartsWith(sRight, "(", False) Then
                    iEnd = IxbeVex.MStrings.GetClosingParenthesisIn(sRight, 1, "(", ")")
                    sInStrParams = Left(sRight, iEnd)
                    ' Mid starts at iEnd, not iEnd + 1, so sRight still begins with the call's
                    ' closing parenthesis, which then closes the new CHARINDEX.
                    sRight = Mid(sRight, iEnd)
                    IxbeVex.MVBScript.FillParamsOfProc(sInStrParams, sParam1, sParam2, sParam3, "", "", "", "")
                    sParamList = IxbeVex.MSql.ReplaceContentInParenthesesWithChars(sInStrParams, True, "X")
                    ' Commas are counted after nested parentheses are masked and apostrophe-quoted
                    ' text is removed, so commas inside literals or inner calls are not counted.
                    iLen = IxbeVex.MStrings.SubstringCount(IxbeVex.MStrings.RemoveContentInQuotes(sParamList, "'"), ",", False, Nothing)
                    If iLen = 2 Then
                        sSQL_with_charindex = sPrev & "CHARINDEX(" & Trim(sParam3) & ", " & Trim(sParam2) & ", " & Trim(sParam1) & sRight
                    ElseIf iLen = 1 Then
                        sSQL_with_charindex = sPrev & "CHARINDEX(" & Trim(sParam2) & ", " & Trim(sParam1) & sRight
                    End If
                End If
            Else
                Exit Do
            End If
        Loop

        Return sSQL_with_charindex

    End Function

    ''' <summary>
    ''' Substitutes select-list aliases that are used again later in the same statement, since a
    ''' T-SQL select list cannot refer to its own aliases. The first pass parenthesises aliased
    ''' expressions; the second replaces later uses of each alias with that expression. Each pass
    ''' handles at most 334 " AS " occurrences.
    ''' </summary>
    Private Function RepeatedAliasesUse(ByVal sSqlExp As String, Optional ByRef bWasChanged_out As Boolean = False) As String
        'Если алиас поля используется в других выражениях того же SELECT, то в MsSql его нужно заменить на само выражение
        'Пример: SELECT x AS a, a+1 AS b FROM table_1

        On Error Resume Next

        ' Only SELECT statements are processed; anything else is returned as given.
        If Not IxbeVex.MStrings.StartsWith(sSqlExp, "SELECT ", False) Then Return sSqlExp

        bWasChanged_out = False
        Dim bAsterisk As Boolean
        Dim iPar As Int32, iPos As Int32, iPrLen As Int32
        Dim sExp As String, sTable As String, sName As String, sAlias As String
        Dim sSql As String = sSqlExp

        sSql = IxbeVex.MSql.PrepareSql(sSql, False)

        'Обработка expression AS alias
        iPos = 0 : sName = "" : sAlias = ""
        ' Pass 1 wraps each aliased expression in parentheses unless it follows a JOIN, ends in a
        ' table name, already ends with ")" or is already parenthesised.
        iPrLen = 0 : sExp = ""

        For iPar = 0 To 333
            iPos = InStr(iPos + 1, sSql, " AS ", vbTextCompare)
            If iPos > 0 Then
                sName = Trim(Left(sSql, iPos - 1))
                ' sAlias begins with " AS ", so rebuilding the text as head, expression and sAlias
                ' keeps everything from the keyword on.
                sAlias = Trim(Mid(sSql, iPos))
                If Not UCase(sName) Like "* JOIN *" Then
                    If Not IxbeVex.MSql.IsDbTable(IxbeVex.MWords.GetEndingWord(Trim(sName), "", "", "")) Then
                        If Not sName Like "*)" Then
                            sExp = IxbeVex.MSql.GetEndingExp(sName, True)
                            If sExp > "" Then
                                If IxbeVex.MSql.IsExpression(sExp, False, "", "", "") Then
                                    If Not IxbeVex.MStrings.IsInParenthesis(sExp, "(", ")", False, False) Then
                                        iPrLen = Len(sName) - Len(sExp)
                                        sExp = IxbeVex.MSql.ArrangeExpression(sExp)
                                        sExp = "(" & sExp & ")"
                                        ' After the rewrite the same " AS " has moved right, so
                                        ' the next InStr finds it again; its expression now ends
                                        ' with ")", so the Like test skips it.
                                        sSql = Trim(Left(sSql, iPrLen)) & " " & sExp & " " & sAlias
                                        bWasChanged_out = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Else
                Exit For
            End If
        Next

        'Обработка выражений, в которых используется алиас
        iPos = 0 : sName = "" : sAlias = ""
        ' Pass 2 looks, for each alias, at the text after it and at the text before the AS, and
        ' substitutes the alias with its expression.
        iPrLen = 0 : sExp = ""
        For iPar = 0 To 333
            iPos = InStr(iPos + 1, sSql, " AS ", vbTextCompare)
            If iPos > 0 Then
                ' An AS followed directly by SELECT, as in CREATE VIEW v AS SELECT, introduces a
                ' query rather than an alias and is skipped.
                If Not IxbeVex.MStrings.StartsWith(Trim(Mid(sSql, iPos + 3)), "SELECT ", False) Then '...для подзапроса источника данных
                    sName = "" : sAlias = "" : sTable = "" : sExp = ""
                    sName = Left(sSql, iPos - 1) : sAlias = Trim(Mid(sSql, iPos + 4))
                    ' When the alias is bracketed, the flag later adds 2 characters to skip "["
                    ' and "]", and the brackets are restored when the text is rebuilt.
                    If IxbeVex.MStrings.StartsWith(sAlias, "[", False) Then
                        bAsterisk = True
                        sTable = IxbeVex.MWords.GetStartingFieldInExp(sAlias, False)
                    Else
                        bAsterisk = False
                        sTable = IxbeVex.MWords.GetStartingFieldInExp(sAlias, False)
                    End If
                    ' Aliases of one or two characters are never substituted, because the name
                    ' must be longer than two characters.
                    If Len(sTable) > 2 Then
                        sAlias = Mid(sSql, iPos + 4 + Len(sTable) + IIf(bAsterisk, 2, 0))
                        Debug.Assert(sName & " AS " & sTable & sAlias = sSql Or sName & " AS " & IxbeVex.MStrings.Brackets(sTable, "[", "]") & sAlias = sSql)
                        Debug.Assert(Not sAlias Like "?[]]*") ' не должно оставаться закрывающей скобки если открывающей нет
                        ' The alias must occur again in the rest of the text as a separate token:
                        ' a neighbour that is a letter, digit, underscore, apostrophe or dot does
                        ' not count, so t.alias or 'alias' are not matched.
                        If IxbeVex.MStrings.LikesAny(sAlias, False, New String() {"*[!A-z0-9_'.]" & sTable & "[!A-z0-9_'.]*"}) Then
                            sExp = IxbeVex.MSql.GetEndingExp(sName, True)
                            If sExp > "" Then
                                If IxbeVex.MSql.IsExpression(sExp, False, "", "", "") Then
                                    If Not IxbeVex.MStrings.IsInParenthesis(sExp, "(", ")", False, False) Then
                                        ' A single aggregate call such as SUM(x) with one pair of
                                        ' parentheses is substituted as it is; other expressions
                                        ' are parenthesised so operator precedence survives the
                                        ' substitution.
                                        If IxbeVex.MSql.StrartsWithAgregateFunction(sExp) And IxbeVex.MSql.OnePairOfParenthesis(sExp) Then
                                            'ничего не делаем
                                        Else
                                            sExp = IxbeVex.MStrings.Parentheses(sExp, "(", ")", True)
                                        End If
                                    End If
                                Else
                                    Debug.Assert(sExp Like "[tq][bd][lf]*.*" And IxbeVex.MStrings.SubstringCount(sExp, ".", False, Nothing) = 1)
                                End If
                                Debug.Assert(InStr(1, sAlias, sTable, vbTextCompare) > 0)

                                ' The bracketed form is replaced first, then the bare form, each
                                ' only at its first whole-word occurrence.
                                sAlias = IxbeVex.MWords.ReplaceWholeWord(sAlias, IxbeVex.MStrings.Brackets(sTable, "[", "]"), sExp, False, False, 1, "[!A-zА-я0-9_]")
                                sAlias = IxbeVex.MWords.ReplaceWholeWord(sAlias, sTable, sExp, False, False, 1, "[!A-zА-я0-9_']")

                                bWasChanged_out = True
                            End If
                            ' The statement is rebuilt from the head, the alias (bracketed again
                            ' when it was bracketed) and the rewritten rest.
                            sSql = sName & " AS " & IIf(bAsterisk, IxbeVex.MStrings.Brackets(sTable, "[", "]"), sTable) & sAlias
                        End If
                        ' Uses of the alias before the AS are replaced too, after wrapping the
                        ' expression in parentheses when it contains an operator or a space.
                        If IxbeVex.MStrings.LikesAny(sName, False, New String() {"*[!A-z0-9_'.]" & sTable & "[!A-z0-9_'.]*"}) Then
                            Debug.Assert(Day(Now) = 28)
                            sExp = IxbeVex.MSql.GetEndingExp(sName, True)
                            If sExp > "" Then
                                If IxbeVex.MStrings.ContainsAny(sExp, True, New String() {"+", "-", "*", "/", "^", " "}) Then
                                    If Not IxbeVex.MStrings.IsInParenthesis(sExp, "(", ")", False, False) Then
                                        Debug.Assert(Day(Now) = 28)
                                        sExp = IxbeVex.MStrings.Parentheses(sExp, "(", ")", True)
                                    End If
                                End If
                                sName = IxbeVex.MWords.ReplaceWholeWord(sName, IxbeVex.MStrings.Brackets(sTable, "[", "]"), sExp, False, False, 1, "[!A-zА-я0-9_]")
                                sName = IxbeVex.MWords.ReplaceWholeWord(sName, sTable, sExp, False, False, 1, "[!A-zА-я0-9_']")
                                bWasChanged_out = True
                            End If
                            sSql = sName & " AS " & sTable & sAlias
                        End If
                    End If
                End If
            Else
                Exit For
            End If
        Next
        Return sSql
    End Function

    ''' <summary>
    ''' Turns each IIF(c, a, b) into CASE WHEN c THEN a ELSE b END. Arguments containing IIF are
    ''' converted first by a recursive call, so nested IIFs are handled from the inside out. A call
    ''' with other than exactly two top-level commas is left as it is.
    ''' </summary>
    Private Function IIfToCaseWhen(ByVal sSqlOrExp As String, Optional ByVal sViewName As String = "") As String

        'Преобразует IIF(expression, value1, value2) в CASE WHEN expression THEN value1 ELSE value2 END

        On Error Resume Next

        Dim iComaCount As Int32, iLen As Int32, iItem As Int32, iStart As Int32, iNextComa As Int32
        Dim sParams As String, sMsgBoxExpression As String, sParam1 As String, sParam2 As String
        Dim sWrongParam As String, sTempl As String, sSqlExpressionWithoutParam1 As String, sOptionalParam As String
        Dim sSqlExpression As String = sSqlOrExp

        If IxbeVex.MStrings.LikesAny(sSqlExpression, False, New String() {"*[!A-z0-9_]IIF(*"}) Then

            iStart = 0
            Do

                ' iStart is the position of the non-word character before IIF, so
                ' Left(sSqlExpression, iStart) keeps that character and "(" is at iStart + 4.
                iStart = IxbeVex.MStrings.GetPatternIn(sSqlExpression, "[!A-z0-9_]IIF(", False, iStart + 1)

                If iStart > 0 Then
                    sMsgBoxExpression = "" : sParams = "" : sSqlExpressionWithoutParam1 = "" : sParam1 = "" : sParam2 = ""
                    sOptionalParam = "" : sTempl = "" : sWrongParam = ""

                    ' iLen is a position, that of the matching ")" in the whole text, not a
                    ' length.
                    iLen = IxbeVex.MStrings.GetClosingParenthesisIn(sSqlExpression, iStart + 4, "(", ")")
                    sMsgBoxExpression = Mid(sSqlExpression, iStart + 1, iLen - iStart)
                    ' The length iLen - iStart - 4 + 1 takes the arguments from "(" through ")"
                    ' inclusive.
                    sParams = Mid(sSqlExpression, iStart + 4, iLen - iStart - 4 + 1)
                    Debug.Assert(IxbeVex.MStrings.OpenCloseParenthesisEqual(sParams, 0, 0, False, "", True))

                    'Nested IIF
                    If IxbeVex.MStrings.ContainsWholeWord(sParams, "IIf", False, "[!A-zА-я0-9_]", 0, "", "") Then
                        sParams = IIfToCaseWhen(sParams, sViewName)
                    End If
                    Debug.Assert(IxbeVex.MStrings.OpenCloseParenthesisEqual(sParams, 0, 0, False, "", True))

                    sParams = IxbeVex.MStrings.RemoveParentheses(sParams, "(", ")")

                    Debug.Assert(IxbeVex.MStrings.OpenCloseParenthesisEqual(sParams, 0, 0, False, "", True))
                    ' A copy with nested parentheses and quoted text blanked is used to count and
                    ' locate commas, so IIF(a, 'x,y', f(1,2)) counts 2; the positions found there
                    ' are applied to sParams.
                    sSqlExpressionWithoutParam1 = IxbeVex.MSql.ReplaceContentInParenthesesWithChars(sParams, True, " ")
                    Debug.Assert(IxbeVex.MStrings.OpenCloseParenthesisEqual(sSqlExpressionWithoutParam1, 0, 0, False, "", True))
                    sSqlExpressionWithoutParam1 = IxbeVex.MSql.ReplaceContentInQuotesWithSpaces(sSqlExpressionWithoutParam1, True)
                    iComaCount = IxbeVex.MStrings.SubstringCount(sSqlExpressionWithoutParam1, ",", False, Nothing)

                    If iComaCount = 2 Then
                        iItem = InStr(sSqlExpressionWithoutParam1, ",")
                        iNextComa = InStr(iItem + 1, sSqlExpressionWithoutParam1, ",")

                        If iItem > 0 And iNextComa > 0 Then
                            ' The first argument runs up to the first comma, the second up to the
                            ' second comma, and everything after it is the ELSE value.
                            sParam1 = Trim(Left(sParams, iItem - 1))
                            sParam2 = Trim(Mid(sParams, iItem + 1, iNextComa - iItem - 1))
                            sOptionalParam = Trim(Mid(sParams, iNextComa + 1))

                            sTempl = _
                                "CASE WHEN " & Trim(sParam1) & " THEN " & Trim(sParam2) & " ELSE " & Trim(sOptionalParam) & " END"
                            Debug.Assert(Not sTempl Like "* ELSE  END*")
                            If sWrongParam > "" Then
                                sWrongParam = "В представлении " & sViewName & " следующее выражение не является логичным:" & vbCr & vbCr & sMsgBoxExpression & vbCr & vbCr & _
                                    "в части " & sWrongParam & vbCr & vbCr & _
                                    "Выражение будет заменено на:" & vbCr & vbCr & sTempl
                                MsgBox(sWrongParam, MsgBoxStyle.Exclamation, "Предупреждение")
                            End If
                            ' The CASE text replaces the call from just after the preceding
                            ' character through the closing parenthesis; the next search starts at
                            ' iStart + 1.
                            sSqlExpression = Left(sSqlExpression, iStart) & sTempl & Mid(sSqlExpression, iLen + 1)
                            Debug.Assert(IxbeVex.MStrings.OpenCloseParenthesisEqual(sParams, 0, 0, False, "", True))
                        End If
                    End If
                Else
                    Exit Do
                End If
            Loop
        End If

        Return sSqlExpression

    End Function

    ''' <summary>
    ''' Turns SWITCH(c1, v1, c2, v2, ...) into CASE WHEN c1 THEN v1 WHEN c2 THEN v2 ... END. No ELSE
    ''' is written, so in T-SQL a row where no condition holds gets NULL.
    ''' </summary>
    Private Function SwitchToCaseWhen(ByVal sSqlOrExp As String, Optional ByVal sViewName As String = "") As String

        On Error Resume Next
        Dim iComa As Int32, iLen As Int32, iStart As Int32, iNextComa As Int32
        Dim sSwitchParamsReplaced As String, sSwitchParams As String, sCondition As String, sTempl As String
        Dim sResult As String, sAfter As String, sCurResult As String

        Dim sSqlExpression As String = sSqlOrExp

        'Пройтись до Switch( и заменить на CASE WHEN THEN ELSE

        If IxbeVex.MStrings.LikesAny(sSqlExpression, False, New String() {"*[!A-z0-9_]SWITCH(*"}) Then

            iStart = 0
            Do

                sSwitchParams = "" : sTempl = "" : sAfter = "" : sSwitchParamsReplaced = ""
                iComa = 0 : iNextComa = 0 : sResult = ""

                iStart = IxbeVex.MStrings.GetPatternIn(sSqlExpression, "[!A-z0-9_]SWITCH(", False, iStart + 1)

                If iStart > 0 Then

                    ' SWITCH has six letters, so its "(" is at iStart + 7, iStart being the
                    ' preceding non-word character.
                    iLen = IxbeVex.MStrings.GetClosingParenthesisIn(sSqlExpression, iStart + 7, "(", ")")
                    sSwitchParams = Mid(sSqlExpression, iStart + 7, iLen - iStart - 7 + 1)
                    sTempl = Left(sSqlExpression, iStart)
                    sAfter = Mid(sSqlExpression, iLen + 1)
                    ' The masked copy keeps the positions of the original, so comma positions
                    ' found in it can be used to cut sSwitchParams.
                    sSwitchParamsReplaced = IxbeVex.MSql.ReplaceContentInParenthesesWithChars(sSwitchParams, True, "X")
                    ' When the whole argument text is one parenthesised group, the parentheses are
                    ' removed from both copies together, keeping them aligned.
                    If IxbeVex.MStrings.IsInParenthesis(sSwitchParams, "(", ")", False, False) Then _
                        sSwitchParams = IxbeVex.MStrings.RemoveParentheses(sSwitchParams, "(", ")") : sSwitchParamsReplaced = IxbeVex.MStrings.RemoveParentheses(sSwitchParamsReplaced, "(", ")")

                    ' Each pass takes one condition up to the first comma and its value up to the
                    ' next comma; when no further comma exists the value is the rest and the
                    ' masked copy is emptied, which ends the loop.
                    Do
                        iComa = InStr(1, sSwitchParamsReplaced, ",")
                        If iComa > 0 Then
                            sCondition = Trim(Left(sSwitchParams, iComa - 1))
                            iNextComa = InStr(iComa + 1, sSwitchParamsReplaced, ",")
                            If iNextComa = 0 Then
                                sCurResult = Mid(sSwitchParams, iComa + 1)
                                sSwitchParamsReplaced = ""
                            Else
                                sCurResult = Mid(sSwitchParams, iComa + 1, iNextComa - iComa - 1)
                            End If
                            sResult = sResult & " WHEN " & Trim(sCondition) & " THEN " & Trim(sCurResult)
                            ' Both copies are cut at the same position and trimmed the same way,
                            ' which keeps their positions aligned for the next pass.
                            sSwitchParams = Trim(Mid(sSwitchParams, iNextComa + 1))
                            sSwitchParamsReplaced = Trim(Mid(sSwitchParamsReplaced, iNextComa + 1))
                        Else
                            Exit Do
                        End If
                    Loop
                    sResult = "CASE " & Trim(sResult) & " END"
                    sSqlExpression = sTempl & sResult & sAfter

                Else
                    Exit Do
                End If
            Loop
        End If

        Return sSqlExpression

    End Function

    ''' <summary>
    ''' Converts double quotes to apostrophes. For each quote the span between the nearest
    ''' apostrophe before it and the next apostrophe after it is built, and the quote is replaced
    ''' only when IsInQuotes does not report that span as quoted; the result of IsExpression does
    ''' not change the decision.
    ''' </summary>
    Private Function QuotesToApostrophes(ByVal sSqlOrExp As String) As String
        'Заменяет кавычки, не находящиеся внутри апострофов, на апострофы
        On Error Resume Next
        Dim b As Boolean
        Dim iCount As Int32, iPos As Int32
        Dim sTempl As String, sBefore As String, sAfter As String
        Dim sSql As String = sSqlOrExp

        If sSql Like "*""*" Then
            Do
                ' Each replacement swaps one character for one, so positions stay valid and the
                ' search simply resumes after the quote just looked at.
                iPos = InStr(iPos + 1, sSql, """")
                If iPos > 0 Then

                    sBefore = "" : sAfter = "" : sTempl = "" : b = Nothing

                    sBefore = Left(sSql, iPos - 1) : sAfter = Mid(sSql, iPos)

                    sTempl = IxbeVex.MStrings.AfterSubstrRev(sBefore, "'", False, True, True, -1, 0)
                    sTempl = sTempl & IxbeVex.MStrings.BeforeSubstr(sAfter, "'", False, 1, True, True, True, 0)
                    If IxbeVex.MStrings.IsInQuotes(sTempl, False, False) Then
                        If Not IxbeVex.MSql.IsExpression(sTempl, False, "", "", "") Then
                            b = False
                        Else
                            b = False
                        End If
                    Else
                        If IxbeVex.MSql.IsExpression(sTempl, False, "", "", "") Then
                            b = True
                        Else
                            b = True
                        End If
                    End If
                    If b = True Then
                        sSql = sBefore & "'" & Mid(sAfter, 2)
                        iCount = iCount + 1
                    End If
                Else
                    Exit Do
                End If
            Loop
        End If
        ' iCount counts replaced quotes; paired string literals give an even number.
        Debug.Assert(iCount Mod 2 = 0 Or Day(Now) = 22) 'вылететь в старых выражениях, которые созданы в конструкторе
        Return sSql
    End Function


    ''' <summary>
    ''' Turns #...# date literals into apostrophe-quoted text. A value shaped exactly as ??/??/????
    ''' is first converted with MyCDate and reformatted with AbsDateFormat; the pair is replaced
    ''' only when IsDate or MyIsDate accepts the value.
    ''' </summary>
    Private Function SharpsToApostrophes(ByVal sSqlOrExp As String) As String

        On Error Resume Next
        Dim iEnd As Int32, iStart As Int32
        Dim sDate As String
        Dim sSql As String = sSqlOrExp

        iStart = 0
        Do
            iStart = InStr(iStart + 1, sSql, "#")
            If iStart > 0 Then
                ' When no closing # exists the loop stops, so a lone # is left in place.
                iEnd = InStr(iStart + 1, sSql, "#")
                If iEnd > 0 Then
                    sDate = Mid(sSql, iStart + 1, (iEnd - iStart - 1))

                    If sDate Like "??/??/????" Then
                        sDate = IxbeVex.MNumbers.MyCDate(sDate)
                        sDate = IxbeVex.MSql.AbsDateFormat(sDate, "", False, True, False)
                    End If

                    ' When neither check accepts the value the text is left unchanged and the next
                    ' search starts one character after the opening #, so that # can pair with a
                    ' later one.
                    If IsDate(sDate) Then
                        sSql = Left(sSql, iStart - 1) & "'" & sDate & "'" & Mid(sSql, iEnd + 1)
                    Else
                        If IxbeVex.MDateTime.MyIsDate(sDate, Date.MinValue, False) Then
                            sSql = Left(sSql, iStart - 1) & "'" & sDate & "'" & Mid(sSql, iEnd + 1)
                        End If
                    End If
                Else
                    Exit Do
                End If
            Else
                Exit Do
            End If
        Loop

        Return sSql
    End Function

    ''' <summary>
    ''' Removes quotes from the unit argument of DATEADD, DATEDIFF, DATENAME and DATEPART, since
    ''' T-SQL takes the unit as a bare keyword: DATEADD('m', 1, d) becomes DATEADD(m, 1, d).
    ''' </summary>
    Private Function ProcessDateTimeFunctions(ByVal sSql As String) As String
        'Убирает кавычки с первого параметра функций DATEADD, DATEDIFF, DATENAME, DATEPART
        'DATEPART("yyyy", PartenTable.DateStart) -> DATEPART(yyyy, PartenTable.DateStart)

        On Error Resume Next

        Dim iFunc As Int32, iLastChar As Int32
        Dim iPos As Int32 = 0
        Dim sFunction As String, sTempl As String, sParam1 As String, sParam2 As String, sParam3 As String, sWrongExpression As String
        Dim sSql_end As String = sSql
        Dim sFunc() As String = Split("DATEADD|DATEDIFF|DATENAME|DATEPART", "|")
        Dim sRight As String

        For iFunc = 0 To UBound(sFunc)
            sFunction = sFunc(iFunc)
            Do
                sTempl = "" : sWrongExpression = "" : sRight = "" : sParam1 = "" : sParam2 = "" : sParam3 = ""
                ' iPos is declared outside the For loop, but every inner loop ends when InStr
                ' returns 0, so each function name is searched from the start of the text.
                iPos = InStr(iPos + 1, sSql_end, sFunction & "(", vbTextCompare)
                If iPos > 0 Then
                    sTempl = Left(sSql_end, iPos - 1)
                    sWrongExpression = Mid(sSql_end, iPos)
                    sRight = Trim(Mid(sSql_end, iPos + Len(sFunction) + 1))

                    ' FillParamsByExp splits the call into its arguments and gives iLastChar; the
                    ' text from iLastChar on is appended after the rebuilt "(p1, p2[, p3]" and
                    ' must supply the closing parenthesis for the result to stay balanced.
                    IxbeVex.MSql.FillParamsByExp(sWrongExpression, sParam1, sParam2, sParam3, "", iLastChar)

                    ' Calls whose first argument is not quoted are left unchanged.
                    If IxbeVex.MStrings.IsInQuotesOrInApostrophes(sParam1, False) Then
                        ' A comma directly before the function name gets a space after it.
                        If sTempl Like "*," Then sTempl = sTempl & " "
                        sParam1 = IxbeVex.MStrings.RemoveQuotes(sParam1, False, False)
                        sWrongExpression = Mid(sWrongExpression, iLastChar)

                        sSql_end = sTempl & sFunction & "(" & sParam1 & ", " & sParam2 & IIf(sParam3 > "", ", " & sParam3, "") & sWrongExpression
                    End If
                Else
                    Exit Do
                End If
            Loop
        Next

        Return sSql_end

    End Function

    ''' <summary>
    ''' Rewrites date minus date in select-list items as a day difference: when both operands are
    ''' date/time fields, "a - b" becomes DateDiff(d, b, a), since DateDiff returns the second date
    ''' minus the first. Items that are subqueries or contain no math operator are kept as they are.
    ''' </summary>
    Private Function ProcessFieldTypesInCalcFieldExpressions(ByVal sSql As String, ByVal sView As String) As String

        On Error Resume Next

        Dim iFieldType() As Int32
        Dim sFields() As String, s() As String
        Dim i As Int32, q As Int32, j As Int32
        Dim iFromPos As Int32 = IxbeVex.MSql.GetFromClauseIn(sSql)
        Dim iStart As Int32
        Dim sTable As String, sBreackingExpression As String, sField As String, sLine As String
        Dim sNewStart As String, sFieldsInExpression As String, sFieldDateEnd As String

        ' sSqlEnd is the statement from the FROM clause on, used both to find the main table and
        ' to rebuild the statement.
        Dim sSqlEnd As String = Trim(Mid(sSql, iFromPos))

        sTable = IxbeVex.MSql.GetFromClauseTable(sSqlEnd, CDb.MsSqlCurrent)

        Dim sExpression As String, sFieldDateStart As String, sSelectList As String, sMissingTable As String

        s = MDatasets.GetSelectArray(sSql, False, "", "", False)

        For i = 0 To UBound(s)
            sLine = s(i)
            If Not IxbeVex.MStrings.StartsWith(IxbeVex.MStrings.RemoveAllStartSubstr(sLine, "(", False), "select ", False) Then

                If IxbeVex.MSql.ContainsMathOperator(sLine, "", 0, False) Then
                    sNewStart = sLine
                    sFieldsInExpression = IxbeVex.MSql.GetFieldsInExpression(sLine)

                    If sFieldsInExpression > "" Then
                        sFields = Split(sFieldsInExpression, ";")

                        For q = 0 To UBound(sFields)
                            sField = "" : j = 0

                            'Пример типа: Day(a.DateEnd) - Day("08/02/2009")
                            sField = sFields(q)
                            ' Each field's type is looked up in the main FROM table; a type of 0
                            ' triggers a second lookup in the table GetTableOfFieldBySql finds for
                            ' that field.
                            j = CInt(CDb.GetFieldType(sTable, sField, False, False))

                            If j = 0 Then
                                sMissingTable = MSql.GetTableOfFieldBySql(sSql, sField, False, "")
                                If sMissingTable > "" And sMissingTable <> sTable Then
                                    j = CInt(CDb.GetFieldType(sMissingTable, sField, False, False))
                                End If
                            End If

                            ReDim Preserve iFieldType(q)
                            iFieldType(q) = j

                            If IxbeVex.MDatasets.DateTimeFieldType(j) Then
                                ' Date/time fields are replaced by the marker <%7%> in a copy, so
                                ' a subtraction of two such fields shows up as the fixed text
                                ' "<%7%> - <%7%>".
                                sNewStart = IxbeVex.MWords.ReplaceWholeWord(sNewStart, sField, "<%7%>", False, False, 1, "[!A-zА-я0-9_]")
                            End If

                        Next

                        ' Only the spaced form of the subtraction is rewritten, and only its first
                        ' occurrence in each item.
                        iStart = InStr(1, sNewStart, "<%7%> - <%7%>")

                        If iStart > 0 Then

                            sBreackingExpression = Mid(sLine, iStart)
                            sFieldDateEnd = IxbeVex.MWords.GetFirstFieldInExp(sBreackingExpression, 0, iStart)
                            sBreackingExpression = Mid(sBreackingExpression, iStart)
                            sFieldDateStart = IxbeVex.MWords.GetFirstFieldInExp(sBreackingExpression, 0, 0)

                            sBreackingExpression = sFieldDateEnd & " - " & sFieldDateStart

                            ' When the subtraction is written in parentheses in the item, the
                            ' parenthesised text is the one replaced.
                            If IxbeVex.MStrings.Contains(sLine, IxbeVex.MStrings.Parentheses(sBreackingExpression, "(", ")", True), False, 0) Then _
                               sBreackingExpression = IxbeVex.MStrings.Parentheses(sBreackingExpression, "(", ")", True)

                            sExpression = "DateDiff(d, " & sFieldDateStart & ", " & sFieldDateEnd & ")"
                            s(i) = Replace(sLine, sBreackingExpression, sExpression)

                        ElseIf sNewStart Like "*<%7%>-<%7%>*" Then
                        End If
                    End If

                End If

            End If

        Next
        sSelectList = IxbeVex.MArraysAndCollections.MyJoin(s, ", ", -1)

        ' If either the joined list or the FROM part is empty, the statement is returned
        ' unchanged.
        If sSelectList > "" And sSqlEnd > "" Then
            Return "SELECT " & sSelectList & " " & Trim(sSqlEnd)
        Else
            Return sSql
        End If
    End Function

    ''' <summary>
    ''' Handles Access IIF(ISNULL(f), v, w). When the ELSE value is exactly the field, the call
    ''' collapses to T-SQL ISNULL: IIF(ISNULL(x), 0, x) becomes ISNULL(x, 0). Otherwise it becomes
    ''' CASE WHEN f IS NULL THEN v ELSE w END, with NULL as ELSE when there is no third argument.
    ''' </summary>
    Private Function ProcessIIfAndIsNullCombination(ByVal sSql As String) As String
        'Обрабатывает комбинацию IIF(ISNULL()...)

        On Error Resume Next
        Dim iLen As Int32, iStart As Int32
        Dim sExp As String, sField As String, sPrev As String, sLetter As String, sIsNullExp As String
        Dim sValue1 As String, sValue2 As String, sValue3 As String, sRight As String, sTempl As String
        Dim sSql_end As String = sSql

        iStart = 0
        Do
            iStart = InStr(iStart + 1, sSql_end, "IIF(ISNULL(", vbTextCompare)
            If iStart > 0 Then
                sPrev = "" : sTempl = "" : sRight = "" : sExp = "" : sValue1 = "" : sValue2 = "" : sValue3 = "" : sIsNullExp = ""
                iLen = 0
                sPrev = Left(sSql_end, iStart - 1)
                sLetter = Right(sPrev, 1)
                ' An empty sPrev gives an empty sLetter, which fails the Like test, so a call at
                ' the very start of the text is converted too.
                If Not sLetter Like "[A-z0-9_]" Then
                    sRight = Mid(sSql_end, iStart)
                    ' Position 4 in sRight is the "(" after IIF, so sExp is the whole IIF call.
                    iLen = IxbeVex.MStrings.GetClosingParenthesisIn(sRight, 4, "(", ")")
                    Debug.Assert(iLen > 0)
                    sExp = Left(sRight, iLen)
                    Debug.Assert(IxbeVex.MStrings.OpenCloseParenthesisEqual(sSql_end, 0, 0, False, "", True))
                    sTempl = Mid(sRight, Len(sExp) + 1)

                    'Пример:
                    'iif(isnull([Лист].[ЗаймИлиПодарок])=-1,"ЗаймПодарок","") As "ТипПроявления",
                    If IxbeVex.MStrings.AfterSubstr(sExp, ")", False, 1, False, False, 1, 0) Like "=-1,*" Then
                        sExp = Replace(sExp, ")=-1,", "),", 1, 1)
                    End If

                    IxbeVex.MSql.FillParamsByExp(sExp, sValue1, sValue2, sValue3, "", 0)

                    ' "IIF(ISNULL(" has 11 characters, so position 11 is ISNULL's "(" and the
                    ' field is read from position 12 up to the character before its matching ")".
                    iLen = IxbeVex.MStrings.GetClosingParenthesisIn(sExp, 11, "(", ")") : Debug.Assert(iLen > 0)
                    sField = IxbeVex.MStrings.MyMid(sExp, 12, iLen - 1, False)

                    ' The comparison is an exact string match, so x and [x] count as different.
                    If sField = sValue3 Then
                        sIsNullExp = "ISNULL(" & sField & ", " & sValue2 & ")"
                        sSql_end = sPrev & sIsNullExp & sTempl
                    Else
                        If sValue3 = "" Then
                            Debug.Assert(Day(Now) = 28)
                            sValue3 = "NULL"
                        End If
                        sIsNullExp = "CASE WHEN " & sField & " IS NULL THEN " & sValue2 & " ELSE " & sValue3 & " END"
                        Debug.Assert(Not sIsNullExp Like "* ELSE  END*")
                        sSql_end = sPrev & sIsNullExp & sTempl
                        Debug.Assert(IxbeVex.MStrings.OpenCloseParenthesisEqual(sSql_end, 0, 0, False, "", True))
                    End If

                End If
            Else
                Exit Do
            End If

        Loop

        Return sSql_end
    End Function

    ''' <summary>
    ''' Rewrites the one-argument Access ISNULL(expr). ISNULL calls that already have one comma are
    ''' kept; an IIF(ISNULL(f), a, b) becomes CASE WHEN ISNULL(f, 1) = 1 THEN a ELSE b END;
    ''' ISNULL(f)=value becomes CASE WHEN f IS NULL THEN 1 ELSE 0 END = value; ISNULL(f)=True
    ''' becomes ISNULL(f, 1)=1.
    ''' </summary>
    Private Function ProcessIsNull(ByVal sSql As String) As String

        'Правило - ISNULL(expression,value) - в MsSql возвращает тип выражения.
        'В Access ISNULL(expression) - логическая функция с одним параметром

        On Error Resume Next
        Dim iLen As Int32, iStart As Int32
        Dim sExp As String, sField As String, sPrev As String, sLetter As String, sIsNullExp As String
        Dim sValue1 As String, sValue2 As String, sRight As String
        Dim sSql_iif_Statement As String
        Dim sSql_end As String = sSql

        iStart = 0
        Do
            ' The next search starts at iStart + 1, so a rewrite that leaves ISNULL( at the same
            ' place, such as the kept two-argument form, is passed over.
            iStart = InStr(iStart + 1, sSql_end, "ISNULL(", vbTextCompare)
            If iStart > 0 Then
                sPrev = "" : sLetter = "" : sRight = "" : sField = "" : sSql_iif_Statement = ""
                sExp = "" : sValue1 = "" : sValue2 = "" : sIsNullExp = "" : iLen = 0
                sPrev = Left(sSql_end, iStart - 1)
                sLetter = Right(sPrev, 1)
                ' An empty sPrev fails the Like test, so an ISNULL at the very start of the text
                ' is processed too.
                If Not sLetter Like "[A-z0-9_]" Then

                    sRight = Mid(sSql_end, iStart)
                    ' Position 7 in sRight is the "(" after ISNULL, so sExp is the whole call.
                    iLen = IxbeVex.MStrings.GetClosingParenthesisIn(sRight, 7, "(", ")")
                    sExp = Left(sRight, iLen)
                    IxbeVex.MSql.FillParamsByExp(sExp, sValue1, sValue2, "", "", 0)

                    If sExp Like "ISNULL(*) THEN *)" Then
                        ' When the call text runs into a THEN, the call is turned into "value IS
                        ' NULL THEN ..." in place.
                        sIsNullExp = sValue1 & " IS NULL THEN " & sValue2
                        sSql_iif_Statement = Mid(sSql_end, iStart + iLen)
                        sSql_end = sPrev & sIsNullExp & sSql_iif_Statement
                    ElseIf IxbeVex.MStrings.SubstringCount(sExp, ",", False, Nothing) = 1 Then
                        'ISNULL(expression,value) - уже в формате MsSql
                    Else
                        Debug.Assert(IxbeVex.MStrings.SubstringCount(sExp, ",", False, Nothing) = 0)
                        Debug.Assert(Not IxbeVex.MStrings.EndsWith(sPrev, "IIF(", False) Or Day(Now) = 31)
                        sSql_iif_Statement = Mid(sSql_end, iStart + 7)
                        sField = IxbeVex.MWords.GetStartingFieldInExp(Trim(sSql_iif_Statement), False)
                        If Not IxbeVex.MStrings.StartsWith(sExp, "ISNULL", False) Then
                            sExp = IxbeVex.MStrings.BeforeSubstrEx(Mid(sSql_end, iStart - 4), ")", False, 2, True, True)
                            Debug.Assert(IxbeVex.MStrings.StartsWith(sExp, "ISNULL", False))
                        End If
                        If IxbeVex.MStrings.LikesAny(IxbeVex.MStrings.RemoveAllBrackets(sExp), False, New String() {"IIF(ISNULL(" & sField & "),*"}) Then
                            ' Moving 4 characters back puts iStart on "IIF(", so the replacement
                            ' covers the IIF call and not only the ISNULL inside it.
                            iStart = iStart - 4
                            sPrev = Left(sSql_end, iStart - 1)
                            sSql_iif_Statement = Mid(sSql_end, iStart)
                            ' The THEN value is the text between the first two commas of the IIF
                            ' text; the ELSE value runs from the second comma to the next ")".
                            sValue1 = IxbeVex.MStrings.AfterAndBeforeSubstr(sSql_iif_Statement, ",", ",", True, False, False, True, 1, "")
                            sValue2 = IxbeVex.MStrings.BeforeSubstr(IxbeVex.MStrings.AfterSubstrEx(sSql_iif_Statement, ",", False, 1, False, False, 2), ")", False, 1, True, True, False, 0)
                            sIsNullExp = "CASE WHEN ISNULL(" & sField & ", 1) = 1 THEN " & Trim(sValue1) & " ELSE " & Trim(sValue2) & " END"
                            Debug.Assert(Not sIsNullExp Like "* ELSE  END*")
                            sSql_iif_Statement = Replace(sSql_iif_Statement, sExp, sIsNullExp, , , vbTextCompare)
                            sSql_end = sPrev & sSql_iif_Statement
                        Else
                            If IxbeVex.MStrings.LikesAny(sRight, False, New String() {"ISNULL(" & sValue1 & ")=*", "ISNULL(" & sValue1 & ") =*"}) Then
                                'UPDATE Комментарий SET НовоеПоле = (ISNULL(Заказ)=-1)
                                Debug.Assert(sValue2 = "")
                                ' Example: for "(ISNULL(f)=-1)", sValue2 becomes "-1", the
                                ' remaining text ")" is kept, and the result is "(CASE WHEN f IS
                                ' NULL THEN 1 ELSE 0 END = 1)".
                                sValue2 = Trim(IxbeVex.MStrings.AfterSubstr(sRight, ")", False, 1, False, False, 1, 0))
                                sValue2 = Trim(IxbeVex.MStrings.RemoveStartSubstr(sValue2, "=", False, False))
                                ' A value of -1 is kept as "-1" only when no digit or dot follows,
                                ' so -10 is read as a field or number by GetStartingFieldInExp
                                ' instead.
                                If sValue2 Like "-1" Or sValue2 Like "-1[!0-9.]*" Then sValue2 = "-1" Else sValue2 = IxbeVex.MWords.GetStartingFieldInExp(sValue2, False)
                                sSql_iif_Statement = Trim(IxbeVex.MStrings.AfterSubstr(sRight, "=", False, 1, False, False, 1, 0))
                                sSql_iif_Statement = IxbeVex.MStrings.RemoveStartSubstr(sSql_iif_Statement, sValue2, False, False)
                                ' Boolean literals are mapped for T-SQL: TRUE and -1 to 1, FALSE to 0.
                                If UCase(sValue2) = "TRUE" Or sValue2 = "-1" Then
                                    sValue2 = "1"
                                ElseIf UCase(sValue2) = "FALSE" Then
                                    sValue2 = "0"
                                End If
                                ' TRUE and -1 have been mapped to 1 and FALSE to 0 just above, so
                                ' the comparison matches the 1 or 0 produced by the CASE.
                                sIsNullExp = "CASE WHEN " & sValue1 & " IS NULL THEN 1 ELSE 0 END = " & sValue2
                                sSql_end = sPrev & sIsNullExp & sSql_iif_Statement
                            Else
                                sField = Trim(IxbeVex.MWords.GetStartingFieldInExp(sSql_iif_Statement, False))
                                ' A test against True with any of the three spacings becomes
                                ' ISNULL(f, 1)=1, and the text after "True" is kept.
                                If IxbeVex.MStrings.LikesAny(sSql_iif_Statement, False, New String() {sField & ")=True*", sField & ") = True*", sField & " ) = True*"}) Then
                                    sSql_end = sPrev & "ISNULL(" & sField & ", 1)=1" & _
                                        IxbeVex.MStrings.AfterSubstr(sSql_iif_Statement, "True", False, 1, False, False, 1, 0)
                                ElseIf sSql_iif_Statement Like sField & ")*" Then
                                    ' A plain one-argument call followed directly by ")" is
                                    ' rebuilt from the field and the text after that parenthesis.
                                    sSql_end = sPrev & "ISNULL(" & sField & ")" & _
                                        IxbeVex.MStrings.AfterSubstr(sSql_iif_Statement, ")", False, 1, False, False, 1, 0)
                                Else
                                    '(((IsNull([ПоляТабличнойЧасти].[ТаблицаСвязи])+0)=0))
                                    iLen = IxbeVex.MStrings.GetClosingParenthesisIn(sSql_end, iStart + 6, "(", ")")
                                    sExp = Mid(sSql_end, iStart + 6, iLen - iStart - 5)
                                    Debug.Assert(IxbeVex.MStrings.SubstringCount(sExp, ",", False, Nothing) = 1 Or sExp Like "*, 0)" Or Day(Now) = 0)
                                End If
                            End If
                        End If
                    End If
                End If
            Else
                Exit Do
            End If
        Loop

        Return sSql_end

    End Function

    ''' <summary>
    ''' Drops repeated output names from a select list, since a SQL Server view cannot have two
    ''' columns with the same name. The output name of each item is the text after its last " AS ",
    ''' else the text after its first ".", else the whole item; the first item with a given name is
    ''' kept and later ones are removed with a warning: "SELECT a.id, b.id, c FROM t" becomes
    ''' "SELECT a.id, c FROM t".
    ''' </summary>
    Private Function RemoveRepeatedFieldsOutOffSelect(ByVal sSql As String, Optional ByVal sViewName As String = "") As String

        'Одинаковые поля в SELECT недопустимы для представления MsSql, например, выражение "SELECT p.fio, t.name, p.fio FROM ..."

        On Error Resume Next

        Dim sValuesScope As String, sPartStart As String = ""
        Dim iLenList() As Int32 = {}, iIsFields() As String = {}, sPartFrom As String = "", sFieldsUnLoaded As String = ""
        Dim iComaInValue As Int32, iComaPrev As Int32, iComaNext As Int32, i As Int32, iItem As Int32, iLen As Int32
        Dim sField As String, sLoadField As String, sExpClean As String
        Dim bIsNewField As Boolean, sMsgBoxExpression As String
        Dim sSqlExpression As String = sSql

        ' "SELECT * " has no list to check and is returned as given; other statements are
        ' processed only when they match SELECT ... FROM ....
        If IxbeVex.MStrings.StartsWith(sSqlExpression, "SELECT * ", False) Then
            'ничего не делаем - проверять тут нечего
        ElseIf UCase(sSqlExpression) Like "SELECT * FROM *" Then

            ' sPartStart is the select list without the SELECT keyword, which is added again when
            ' the statement is rebuilt, and sPartFrom is the statement from FROM on.
            IxbeVex.MSql.ParseSql(sSqlExpression, sPartStart, "", "", "", "", "", sPartFrom, iLen, False)

            Debug.Assert(IxbeVex.MStrings.StartsWith(sPartFrom, "FROM ", True))
            ' Nested parentheses are blanked without changing the length, so commas inside
            ' function calls do not split items and the comma positions found here apply to
            ' sPartStart.
            sExpClean = IxbeVex.MSql.ReplaceContentInParenthesesWithChars(sPartStart, True, " ")

            iItem = -1
            Do
                iComaInValue = InStr(iComaInValue + 1, sExpClean, ",")
                If iComaInValue > 0 Then
                    iItem = iItem + 1
                    ReDim Preserve iLenList(iItem)
                    ' iLenList holds comma positions, not lengths.
                    iLenList(iItem) = iComaInValue
                Else
                    Exit Do
                End If
            Loop

            'Одно поле - дублей нет
            If iItem = -1 Then
                ' No top-level comma means a single item, which cannot be a duplicate.
                Return sSqlExpression
            End If

            iItem = -1
            sValuesScope = ""
            ' n commas give n + 1 items; the last item ends at Len(sPartStart) + 1, just past the
            ' end of the list.
            For i = 0 To UBound(iLenList) + 1
                bIsNewField = False
                sField = ""
                sLoadField = ""
                If i > 0 Then
                    iComaPrev = iLenList(i - 1)
                Else
                    iComaPrev = 0
                End If
                If i = UBound(iLenList) + 1 Then
                    iComaNext = Len(sPartStart) + 1
                Else
                    iComaNext = iLenList(i)
                End If
                sField = Trim(Mid(sPartStart, iComaPrev + 1, iComaNext - iComaPrev - 1))
                sField = Replace(sField, " as ", " AS ", , , vbTextCompare)
                If sField Like "* AS *" Then
                    sLoadField = IxbeVex.MStrings.AfterSubstrRev(sField, " AS ", False, False, False, -1, 0)
                ElseIf sField Like "*.*" Then
                    sLoadField = IxbeVex.MStrings.AfterSubstr(sField, ".", False, 1, False, False, 1, 0)
                Else
                    sLoadField = sField
                End If
                ' Names are joined with "|" and searched with "|" on both sides, so whole names
                ' are compared: in scope "id|name", "|id|" is found but "|i|" is not.
                If InStr(1, "|" & sValuesScope & "|", "|" & sLoadField & "|") > 0 Then
                    bIsNewField = False
                Else
                    bIsNewField = True
                End If
                If bIsNewField Then
                    iItem = iItem + 1 : ReDim Preserve iIsFields(iItem) : iIsFields(iItem) = sField
                    sValuesScope = IIf(sValuesScope > "", sValuesScope & "|", "") & sLoadField
                Else
                    sMsgBoxExpression = _
                    "В представлении " & sViewName & " поле " & sLoadField & " указано в выражении SQL более одного раза " & _
                        "в выражении " & sField & ", что недопустимо для Microsoft SQL Server (два поля не могут иметь одно и то же имя). " & _
                        "Второе упоминание поля будет удалено. Общее количество полей представления уменьшится."
                    sMsgBoxExpression = sMsgBoxExpression & vbCr & vbCr & "SQL-выражение представления:" & vbCr & sSql
                    MsgBox(sMsgBoxExpression, MsgBoxStyle.Exclamation, "Предупреждение")
                End If
            Next

            For i = 0 To UBound(iIsFields)
                sFieldsUnLoaded = IIf(sFieldsUnLoaded > "", sFieldsUnLoaded & ", ", "") & iIsFields(i)
            Next
            Debug.Assert(sFieldsUnLoaded = sPartStart Or Day(Now) = 28)
            ' The kept items are rejoined with ", " in their original order.
            sSqlExpression = "SELECT " & sFieldsUnLoaded & " " & Trim(sPartFrom)
        End If

        Return sSqlExpression

    End Function

    ''' <summary>
    ''' Maps Access boolean values to T-SQL bits. A comparison with -1 becomes a comparison with 1
    ''' only when the field's type code is 11. TRUE and FALSE after = or &lt;&gt; become 1 and 0;
    ''' anywhere else they become the predicates 1 = 1 and 0 = 1, so WHERE TRUE AND y becomes WHERE
    ''' 1 = 1 AND y.
    ''' </summary>
    Private Function ProcessBoolenFieldsValues(ByVal sSqlOrExp As String) As String

        'Значения логических полей: -1 и TRUE заменяются на 1, FALSE на 0

        On Error Resume Next

        Dim iFieldType As Int32, i As Int32
        Dim sTable As String = ""
        Dim sField As String, sParameter As String, sPrevious As String, sLast As String, sExp As String
        Dim sNewExp As String = sSqlOrExp
        Dim sMissingTable As String

        If IxbeVex.MStrings.LikesAny(sNewExp, False, New String() {"*-1[!0-9]*", "*-1"}) Then
            ' "=-1" is first spaced out to " = -1" so a single search string covers both
            ' spellings.
            sNewExp = Replace(sNewExp, "=-1", " = -1", , , vbTextCompare)

            i = 0
            ' sLast is the text after the five characters " = -1", and the field is the last field
            ' before the comparison.
            Do
                ' ...Год_у_пред = -1 AND ...
                i = InStr(i + 1, sNewExp, " = -1", vbTextCompare)
                If i > 0 Then
                    sParameter = Left(sNewExp, i - 1)
                    sLast = Mid(sNewExp, i + 5)
                    sField = IxbeVex.MWords.GetEndingFieldInExp(Trim(sParameter), False)
                    If sField > "" Then
                        ' The table is derived once from the statement and reused for every field;
                        ' a type of 0 triggers a second lookup in the table found for the field.
                        If sTable = "" Then sTable = IxbeVex.MSql.GetDbTableFromSql(sNewExp)
                        iFieldType = CInt(CDb.GetFieldType(sTable, sField, False, False))

                        If iFieldType = 0 Then
                            sMissingTable = MSql.GetTableOfFieldBySql(sNewExp, sField, False, "")
                            iFieldType = CInt(CDb.GetFieldType(sMissingTable, sField, False, False))
                        End If
                        If iFieldType = 11 Then sNewExp = sParameter & " = 1" & sLast
                    End If
                Else
                    Exit Do
                End If
            Loop

        End If

        If IxbeVex.MStrings.LikesAny(sNewExp, False, New String() {"*[!A-z0-9_]TRUE[!A-z0-9_]*", "*[!A-z0-9_]TRUE"}) Then
            i = 0
            Do
                i = IxbeVex.MStrings.GetPatternIn(sNewExp, "[!A-z0-9_]TRUE", False, i + 1)
                If i > 0 Then
                    sParameter = Left(sNewExp, i)
                    sPrevious = Right(sParameter, 1)
                    sLast = Mid(sNewExp, i + 5)
                    sExp = Left(sLast, 1)
                    ' A TRUE directly between quotes or apostrophes is a string literal and is not
                    ' changed.
                    If (sPrevious = "'" Or sPrevious = """") And (sExp = "'" Or sExp = """") Then
                        'строка 'TRUE' не меняется
                    ElseIf IxbeVex.MStrings.EndsWithAny(Trim(sParameter), New String() {"=", "<>"}) Then
                        sNewExp = Trim(sParameter) & " 1 " & Trim(sLast)
                    Else
                        sNewExp = Trim(sParameter) & " 1 = 1 " & Trim(sLast)
                    End If
                Else
                    Exit Do
                End If
            Loop
        End If

        If IxbeVex.MStrings.LikesAny(sNewExp, False, New String() {"*[!A-z0-9_]FALSE[!A-z0-9_]*", "*[!A-z0-9_]FALSE"}) Then
            'Grant.Privelegia = False
            i = 0
            Do
                i = IxbeVex.MStrings.GetPatternIn(sNewExp, "[!A-z0-9_]FALSE", False, i + 1)
                If i > 0 Then
                    sParameter = Left(sNewExp, i)
                    sPrevious = Right(sParameter, 1)
                    ' FALSE has five letters, so the rest starts at i + 6, compared with i + 5 for
                    ' TRUE.
                    sLast = Mid(sNewExp, i + 6)
                    sExp = Left(sLast, 1)
                    If (sPrevious = "'" Or sPrevious = """") And (sExp = "'" Or sExp = """") Then
                        'строка 'FALSE' не меняется
                    ElseIf IxbeVex.MStrings.EndsWithAny(Trim(sParameter), New String() {"=", "<>"}) Then
                        sNewExp = Trim(sParameter) & " 0 " & Trim(sLast)
                    Else
                        sNewExp = Trim(sParameter) & " 0 = 1 " & Trim(sLast)
                    End If
                Else
                    Exit Do
                End If
            Loop
        End If

        Return sNewExp

    End Function

    ''' <summary>
    ''' Replaces each " &amp; " with " + ", wrapping operands that are not text in CONVERT(VARCHAR,
    ''' ...) so that + concatenates instead of adding. Left operands are checked for a numeric
    ''' field, a FLOOR call or a literal before an aggregate subquery; right operands for a numeric
    ''' field or a negative value. sTempl holds the table name used for type lookups, taken from the
    ''' statement once and replaced when the right operand names its own table.
    ''' </summary>
    Private Function AmpersandToPlus(ByVal sSqlOrExp As String) As String

        'Конкатенация & заменяется на +, числовые поля приводятся к VARCHAR
        'Таблица.[Код]+' '+Таблица.[Фамилия] => CONVERT(Varchar, Таблица.[Код])+' '+Таблица.[Фамилия]

        On Error Resume Next
        Dim bIsReplacingExp As Boolean
        Dim iPos As Int32
        Dim sTempl As String = ""
        iPos = 0

        Dim sWord As String, sField As String, sFieldType As String, sExp As String, sFormat As String, sLast As String

        Dim sSqlOrExp_end As String = sSqlOrExp

Start:
        ' Each pass looks for the next " & " after the previous position and rebuilds the text as
        ' left part, " + ", right part; the loop ends when none is left.
        iPos = InStr(iPos + 1, sSqlOrExp_end, " & ")
        If iPos > 0 Then
            bIsReplacingExp = False
            sExp = Trim(Left(sSqlOrExp_end, iPos - 1)) : sLast = Trim(Mid(sSqlOrExp_end, iPos + 3))
            ' A left part already ending in a dbo.FORMAT(...) call is not converted, because
            ' FORMAT already returns text.
            If IxbeVex.MStrings.EndsWith(sExp, "dbo.FORMAT" & IxbeVex.MSql.GetEndingExp(sExp, True), False) Then
                'ничего
            Else
                sField = IxbeVex.MWords.GetEndingFieldInExp(sExp, False)
                If sField > "" Then
                    If sTempl = "" Then sTempl = IxbeVex.MSql.GetDbTableFromSql(sSqlOrExp_end)
                    sFieldType = CDb.GetFieldType(sTempl, sField, True, False)
                    If IxbeVex.MDatasets.NumericFieldType(sFieldType, True, True, False) Then
                        ' Brackets are removed from the left part before the numeric field at its
                        ' end is wrapped, qualified as table.field when written that way.
                        sExp = IxbeVex.MStrings.RemoveAllBrackets(sExp)
                        If IxbeVex.MStrings.EndsWith(sExp, sTempl & "." & sField, False) Then
                            sExp = IxbeVex.MStrings.ReplaceEndSubstr(sExp, True, sTempl & "." & sField, "CONVERT(VARCHAR, " & sTempl & "." & sField & ")")
                        Else
                            sExp = IxbeVex.MStrings.ReplaceEndSubstr(sExp, True, sField, "CONVERT(VARCHAR, " & sField & ")")
                        End If
                        bIsReplacingExp = True
                    End If
                End If
                If Not bIsReplacingExp Then
                    sWord = IxbeVex.MStrings.AfterSubstrRev(sExp, ", ", False, False, False, -1, 0)
                    If sWord Like "FLOOR(*)" Then
                        ' FLOOR(x) becomes CONVERT(VARCHAR, FLOOR(x)); Mid from 7 skips "FLOOR(".
                        ' When a literal follows, a trailing ".00" is also removed with REPLACE.
                        sFormat = "CONVERT(VARCHAR, FLOOR(" & Mid(sWord, 7) & ")"
                        If sLast Like "'*" Then sFormat = "REPLACE(" & sFormat & ", '.00', '')"
                        sExp = IxbeVex.MStrings.ReplaceEndSubstr(sExp, False, sWord, sFormat)
                        bIsReplacingExp = True
                    End If
                End If
                If Not bIsReplacingExp Then
                    If sExp Like "*'" And LCase(sLast) Like "(select *" Then
                        ' A literal followed by an aggregate subquery gets the aggregate call
                        ' wrapped: sWord is the function name between the first space and "("
                        ' followed by its parenthesised argument, and only its first occurrence is
                        ' replaced.
                        If IxbeVex.MStrings.LikesAny(sLast, False, New String() {"(SELECT SUM(*", "(SELECT COUNT(*", "(SELECT AVG(*", "(SELECT MIN(*", "(SELECT MAX(*"}) Then
                            sWord = IxbeVex.MStrings.GetExpInParenthesis(IxbeVex.MStrings.AfterSubstr(sLast, " ", False, 1, False, False, 1, 0), 0, True, "(", ")") 'Count(*) or count(CStr())
                            sWord = IxbeVex.MStrings.AfterAndBeforeSubstr(sLast, " ", "(", True, False, False, True, 1, "") & sWord
                            sFormat = "CONVERT(VARCHAR, " & sWord & ")"
                            sLast = Replace(sLast, sWord, sFormat, 1, 1, vbTextCompare)
                            bIsReplacingExp = True
                        End If
                    End If
                End If
                If Not bIsReplacingExp Then
                    If sExp Like "*'" And LCase(sLast) Like "'*" Then
                        bIsReplacingExp = True
                    End If
                End If
            End If
            ' A right part that starts with an apostrophe is a literal and needs no conversion.
            If sLast Like "'*" Then
            ElseIf sLast Like "-*" Then
                If IxbeVex.MStrings.StartsWith(Mid(sLast, 2), "[", False) Then
                    sWord = IxbeVex.MStrings.BeforeSubstr(Mid(sLast, 2), "]", False, 1, True, True, True, 0)
                Else
                    sWord = IxbeVex.MWords.GetStartingFieldInExp(Mid(sLast, 2), False)
                End If
                ' A negative value after the operator is wrapped together with its minus sign.
                sLast = IxbeVex.MStrings.ReplaceStartSubstr(sLast, "-" & sWord, "CONVERT(VARCHAR, -" & sWord & ")", True)
                bIsReplacingExp = True
            Else
                sField = IxbeVex.MWords.GetStartingFieldInExp(sLast, False)
                If sField > "" Then
                    ' A first word starting with tbl, qdf or another combination of these three
                    ' letter pairs is taken as a table name, and the field is read after the dot.
                    If sField Like "[tq][bd][lf]*" Then
                        sTempl = sField
                        sField = IxbeVex.MWords.GetStartingFieldInExp(IxbeVex.MStrings.AfterSubstr(sLast, ".", False, 1, False, False, 1, 0), False)
                    End If
                    If sTempl = "" Then sTempl = IxbeVex.MSql.GetDbTableFromSql(sLast)
                    sFieldType = CDb.GetFieldType(sTempl, sField, True, False)
                    If IxbeVex.MDatasets.NumericFieldType(sFieldType, True, True, False) Then
                        sLast = IxbeVex.MStrings.ReplaceStartSubstr(sLast, sField, "CONVERT(VARCHAR, " & sField & ")", True)
                        sLast = IxbeVex.MStrings.ReplaceStartSubstr(sLast, IxbeVex.MStrings.Brackets(sField, "[", "]"), "CONVERT(VARCHAR, " & IxbeVex.MStrings.Brackets(sField, "[", "]") & ")", True)
                        bIsReplacingExp = True
                    End If
                End If
            End If

            sSqlOrExp_end = sExp & " + " & sLast
            GoTo Start
        End If

        Return sSqlOrExp_end

    End Function

    ''' <summary>
    ''' Renames CHR(n) to CHAR(n) when n is a plain number, e.g. CHR(34)+x becomes CHAR(34)+x; calls
    ''' whose argument is not numeric, or whose name is preceded by a word character, are left
    ''' unchanged.
    ''' </summary>
    Private Function ChrToChar(ByVal sSql As String) As String

        'FINDEVAL.ClientNumber =CHR(34)+(TextboxNumber.value+TextboxPercent.value)+CHR(34)

        On Error Resume Next
        Dim iPos As Int32, sBefore As String, sRight As String, sParam As String, sWord As String

        Dim sExp As String = sSql
        Do
            sBefore = "" : sWord = "" : sRight = "" : sParam = ""
            iPos = InStr(iPos + 1, sExp, "CHR(", vbTextCompare)
            If iPos > 0 Then
                ' An empty sBefore gives an empty sWord, which fails the Like test, so a CHR at
                ' the very start of the text is converted.
                sBefore = Left(sExp, iPos - 1) : sWord = Right(sBefore, 1)
                If sWord Like "[A-zА-я0-9_]" Then

                Else
                    sRight = Trim(Mid(sExp, iPos + 3))
                    ' The argument is the text between the first "(" and the first ")" after CHR.
                    sParam = IxbeVex.MStrings.AfterAndBeforeSubstr(sRight, "(", ")", True, False, False, True, 1, "")
                    If IsNumeric(sParam) Then
                        sExp = sBefore & "CHAR(" & sParam & ")" & IxbeVex.MStrings.AfterSubstr(sRight, ")", False, 1, False, False, 1, 0)
                    End If
                End If
            Else
                Exit Do
            End If
        Loop

        Return sExp

    End Function

    ''' <summary>
    ''' When the first FROM table is a qdf view that has a pair table, every "Pair." qualifier in
    ''' the statement is replaced by the view name, unless the pair table itself is also in the FROM
    ''' clause.
    ''' </summary>
    Private Function CorrectLinksOnTable(ByVal sSql As String) As String
        'Заменяет ссылки на парную таблицу на ссылки на первую таблицу из FROM

        On Error Resume Next
        Dim iPos As Int32, sPrev As String, sRight As String
        Dim sSql_end As String = sSql

        Dim sTablesInFrom As String = IxbeVex.MSql.GetFromClauseTables(sSql_end, "", ";", True, False, "")
        Dim sFirstTable As String = IxbeVex.MStrings.BeforeSubstr(sTablesInFrom, ";", False, 1, True, True, False, 0)
        Dim sPairTable As String = CDb.GetPairTable(sFirstTable, True)

        If sFirstTable Like "qdf*" And sPairTable > "" Then
            iPos = 0
            Do
                iPos = InStr(iPos + 1, sSql_end, sPairTable, vbTextCompare)
                If iPos > 0 Then
                    sPrev = Left(sSql_end, iPos - 1)
                    sRight = Mid(sSql_end, iPos + Len(sPairTable))
                    ' Only whole names directly followed by "." are replaced, so longer names that
                    ' contain the pair name are left alone.
                    If sPrev Like "*[!A-zА-я0-9_]" And sRight Like "." & "*" Then
                        If Not IxbeVex.MStrings.ContainsWholeWord(sTablesInFrom, sPairTable, False, "[!A-zА-я0-9_]", 0, "", "") Then
                            sSql_end = sPrev & sFirstTable & sRight
                        End If

                    End If
                Else
                    Exit Do
                End If
            Loop

        End If

        Return sSql_end

    End Function

    ''' <summary>
    ''' Moves an aggregate that wraps a subquery into the subquery: an item "SUM(select f from t
    ''' where k = ID) AS x" becomes "(select SUM(f) from t where k = &lt;table&gt;.ID) AS x", with
    ''' the main table from GetSelectArray, and a warning is shown for each such item. Statements
    ''' that start with "SELECT * " or contain ".*" are returned unchanged.
    ''' </summary>
    Private Function ProcessCalcFieldsWithSubquery(ByVal sSql As String, ByVal sViewName As String) As String

        On Error Resume Next
        Dim s() As String
        Dim i As Int32
        Dim sField As String, sTempl As String, sInnerField As String
        Dim sSqlEnd As String = ""
        Dim sTable As String
        sTable = ""
        Dim sMsgBox As String, sExpression As String, sLine As String, sBreackingExpression As String

        Dim sNewSql As String = sSql

        If IxbeVex.MStrings.StartsWith(sNewSql, "SELECT * ", False) Or IxbeVex.MStrings.Contains(sNewSql, ".*", False, 0) Then
            'ничего не делаем - проверять тут нечего
            Return sNewSql
        End If

        If IxbeVex.MStrings.StartsWith(sNewSql, "SELECT ", False) Then

            s = MDatasets.GetSelectArray(sNewSql, False, sSqlEnd, sTable, False)

            ' An empty select list leaves the statement unchanged.
            If UBound(s) = 0 And s(0) = "" Then
                Debug.Assert(True)
            Else

                For i = 0 To UBound(s)

                    sField = "" : sTempl = "" : sBreackingExpression = "" : sInnerField = "" : sExpression = ""
                    sField = s(i)

                    If IxbeVex.MStrings.StartsWithAny(sField, New String() {"SUM(select ", "COUNT(select ", "AVG(select ", "MIN(select ", "MAX(select "}) Then

                        Debug.Assert(True)
                        'SUM( select field1 from table1 where primary_key=table2.primary_key ) AS field2
                        sTempl = IxbeVex.MStrings.BeforeSubstr(sField, "(", False, 1, True, True, False, 0)
                        ' The aggregate name is the text before the first "(", and the subquery
                        ' text starts after the first space, right after "select".
                        sBreackingExpression = IxbeVex.MStrings.AfterSubstr(sField, " ", False, 1, False, False, 1, 0)

                        sInnerField = IxbeVex.MWords.GetFirstFieldInExp(sBreackingExpression, 0, 0)
                        Debug.Assert(sInnerField > "")

                        If sInnerField > "" Then
                            sBreackingExpression = Trim(IxbeVex.MStrings.RemoveStartSubstr(sBreackingExpression, sInnerField, False, False))

                            ' A bare ID compared in the subquery's WHERE is qualified with the
                            ' outer table, so it refers to the outer row.
                            If sBreackingExpression Like "* = ID) AS *" Then
                                sBreackingExpression = Replace(sBreackingExpression, " = ID) AS ", " = " & sTable & ".ID) AS ")
                            End If

                            sExpression = "(select " & sTempl & "(" & sInnerField & ") " & sBreackingExpression

                            sMsgBox = "Следующее выражение в представлении " & sViewName & " не является логичным:" & vbCr & vbCr & sField & vbCr & vbCr
                            sMsgBox = sMsgBox & "и поэтому будет преобразовано в другое выражение:" & vbCr & vbCr & sExpression

                            MsgBox(sMsgBox, MsgBoxStyle.Exclamation, "Преобразование Access-SQL в Transact-SQL")
                        End If

                    Else
                        sExpression = sField
                    End If

                    s(i) = sExpression
                Next

                sLine = IxbeVex.MArraysAndCollections.MyJoin(s, ", ", -1)

                ' The statement is rebuilt from the converted items and the rest of the statement
                ' that GetSelectArray returned through sSqlEnd.
                sNewSql = "SELECT " & Trim(sLine) & " " & Trim(sSqlEnd)
            End If

        End If

        Return sNewSql

    End Function

    ''' <summary>
    ''' Renames INT( to FLOOR( when a non-word character precedes it, keeping the argument and
    ''' closing parenthesis: x + INT(y) becomes x + FLOOR(y). CONVERT(INT, ...) has no "INT(" and is
    ''' not touched.
    ''' </summary>
    Private Function IntToFloor(ByVal sSql As String) As String
        'INT() в MsSql заменяется на FLOOR()

        On Error Resume Next
        Dim iPos As Int32, sPrev As String
        Dim sExp As String = sSql

        iPos = 0
        Do
            iPos = InStr(iPos + 1, sExp, "INT(", vbTextCompare)
            If iPos > 0 Then
                sPrev = Left(sExp, iPos - 1)
                Dim sRight As String = Mid(sExp, iPos + 4)
                ' An INT( at the very start of the text has an empty sPrev, which fails the Like
                ' test, and is not renamed.
                If sPrev Like "*[!A-zА-я0-9_]" Then
                    sExp = sPrev & "FLOOR(" & sRight
                End If
            Else
                Exit Do
            End If
        Loop

        Return sExp

    End Function

    ''' <summary>
    ''' Adds the dbo. prefix to whole-word calls of sFunction followed by "(" or " (", unless dbo.
    ''' is already there: x + VAL(y) becomes x + dbo.VAL(y).
    ''' </summary>
    Public Function AddDboPrefixToFunction(ByVal sSql As String, ByVal sFunction As String) As String

        'Добавляет префикс dbo. к вызовам пользовательской функции sFunction

        On Error Resume Next
        Dim iPos As Int32, sPrev As String
        Dim sExp As String = sSql

        iPos = 0
        Do
            iPos = InStr(iPos + 1, sExp, sFunction, vbTextCompare)
            If iPos > 0 Then
                sPrev = Left(sExp, iPos - 1)
                Dim sRight As String = Mid(sExp, iPos + Len(sFunction))
                If sPrev Like "*[!A-zА-я0-9_]" Then
                    If sRight Like "(*" Or sRight Like " (*" Then
                        If Not IxbeVex.MStrings.EndsWith(sPrev, "dbo.", False) Then
                            sExp = sPrev & "dbo." & sFunction & sRight
                            ' Skipping the four inserted characters moves the next search past
                            ' this name, so it is not prefixed twice.
                            iPos = iPos + 4
                        End If
                    End If
                End If
            Else
                Exit Do
            End If
        Loop

        Return sExp
    End Function

    ''' <summary>
    ''' Turns CBOOL(expr) into CASE WHEN (expr) THEN 1 ELSE 0 END. The parameter keeps its
    ''' parentheses because sParam runs from "(" through the matching ")"; spaces between CBOOL and
    ''' "(" are allowed.
    ''' </summary>
    Public Function CBoolToCaseWhen(ByVal sSql As String) As String
        'CBOOL(0)=CBOOL(11)

        On Error Resume Next
        Dim iLen As Int32, iStart As Int32
        Dim sParam As String, sPrev As String, sReplaced As String
        Dim sExp As String = sSql

        iStart = 0
        Do
            iStart = InStr(iStart + 1, sExp, "CBOOL", vbTextCompare)
            If iStart > 0 Then
                sPrev = Left(sExp, iStart - 1)
                Dim sRight As String = Mid(sExp, iStart + 5)
                ' CBOOL must be a whole word on both sides; a CBOOL at the very start or end of
                ' the text fails the test and is left unchanged.
                If sPrev Like "*[!A-zА-я0-9_]" And sRight Like "[!A-zА-я0-9_]*" Then
                    If Trim(sRight) Like "(*" Then
                        sRight = Trim(sRight)
                        iLen = IxbeVex.MStrings.GetClosingParenthesisIn(sRight, 1, "(", ")")
                        sParam = Left(sRight, iLen)
                        sRight = IxbeVex.MStrings.RemoveStartSubstr(sRight, sParam, False, False)
                        sReplaced = "CASE WHEN " & Trim(sParam) & " THEN 1 ELSE 0 END"
                        sExp = sPrev & sReplaced & sRight
                    End If
                End If
            Else
                Exit Do
            End If
        Loop

        Return sExp

    End Function

    ''' <summary>
    ''' Turns NOW or NOW() as a whole word into GETDATE(): d &lt; NOW() becomes d &lt; GETDATE().
    ''' The test needs one character on each side, so a NOW at the very start or end of the text is
    ''' left as is.
    ''' </summary>
    Private Function NowToGetDate(ByVal sSql As String) As String
        'NOW() -> GETDATE()

        On Error Resume Next
        Dim iStart As Int32, sPrev As String
        Dim sExp As String = sSql

        Do
            iStart = InStr(iStart + 1, sExp, "NOW", vbTextCompare)
            If iStart > 0 Then
                sPrev = Left(sExp, iStart - 1)
                Dim sRight As String = Mid(sExp, iStart + 3)
                If sPrev Like "*[!A-zА-я0-9_]" And sRight Like "[!A-zА-я0-9_]*" Then
                    sExp = sPrev & "GETDATE()" & IxbeVex.MStrings.RemoveStartSubstr(sRight, "()", False, False)
                End If
            Else
                Exit Do
            End If
        Loop

        Return sExp

    End Function

    ''' <summary>
    ''' Turns CHOOSE(i, a, b, c) into CASE i WHEN 1 THEN a WHEN 2 THEN b WHEN 3 THEN c END,
    ''' numbering from 1; the first argument becomes the CASE operand.
    ''' </summary>
    Private Function ChooseToCaseWhen(ByVal sSqlOrExp As String, Optional ByVal sViewName As String = "") As String
        'CHOOSE(expression, 2, 3, 4, 5, 6) -> CASE expression WHEN 1 THEN 2 WHEN 2 THEN 3 ... END

        On Error Resume Next
        Dim iIndex As Int32, iComa As Int32, iLen As Int32, iStart As Int32, iLastComa As Int32
        Dim sSQL_with_cond_index As String, sParam As String, sTempl As String, sResult As String, sCondition As String, sAfter As String
        Dim sSqlExpression As String = sSqlOrExp

        If IxbeVex.MStrings.LikesAny(sSqlExpression, False, New String() {"*[!A-z0-9_]CHOOSE(*"}) Then

            iStart = 0
            Do

                sParam = "" : sTempl = "" : sAfter = "" : sSQL_with_cond_index = ""
                iComa = 0 : iLastComa = 0 : sResult = "" : iIndex = 0

                iStart = IxbeVex.MStrings.GetPatternIn(sSqlExpression, "[!A-z0-9_]CHOOSE(", False, iStart + 1)

                If iStart > 0 Then
                    ' CHOOSE has six letters, so its "(" is at iStart + 7.
                    iLen = IxbeVex.MStrings.GetClosingParenthesisIn(sSqlExpression, iStart + 7, "(", ")")
                    sParam = Mid(sSqlExpression, iStart + 7, iLen - iStart - 7 + 1)
                    sTempl = Left(sSqlExpression, iStart)
                    sAfter = Mid(sSqlExpression, iLen + 1)
                    ' The masked copy keeps the positions of the original, so commas inside nested
                    ' calls are not taken as separators.
                    sSQL_with_cond_index = IxbeVex.MSql.ReplaceContentInParenthesesWithChars(sParam, True, "X")
                    If IxbeVex.MStrings.IsInParenthesis(sParam, "(", ")", False, False) Then
                        sParam = IxbeVex.MStrings.RemoveParentheses(sParam, "(", ")")
                        sSQL_with_cond_index = IxbeVex.MStrings.RemoveParentheses(sSQL_with_cond_index, "(", ")")
                    End If

                    'Choose(INDEX,ID1,ID2,ID3,ID4,ID5) AS ФЕЙК

                    Do
                        iComa = InStr(1, sSQL_with_cond_index, ",")
                        If iComa > 0 Then
                            sCondition = Trim(Left(sParam, iComa - 1))

                            If iIndex = 0 Then
                                sResult = "CASE " & Trim(sCondition)
                            Else
                                sResult = sResult & " WHEN " & iIndex & " THEN " & Trim(sCondition)
                            End If

                            iIndex = iIndex + 1
                            sParam = Trim(Mid(sParam, iComa + 1))
                            sSQL_with_cond_index = Trim(Mid(sSQL_with_cond_index, iComa + 1))
                        Else
                            Exit Do
                        End If
                    Loop
                    ' The text after the last comma is the final choice and gets the next number.
                    If iIndex > 0 And sParam > "" Then
                        sResult = sResult & " WHEN " & iIndex & " THEN " & Trim(sParam)
                    End If
                    sResult = Trim(sResult) & " END"
                    sSqlExpression = sTempl & sResult & sAfter

                Else
                    Exit Do
                End If
            Loop
        End If

        Return sSqlExpression

    End Function


    ''' <summary>
    ''' Converts numbers joined to string literals with "+" into VARCHAR, so each number is joined
    ''' as text instead of added: 'a' + 5 + 6 becomes 'a' + CONVERT(VARCHAR, 5) + CONVERT(VARCHAR,
    ''' 6), and 5 + ' pcs' becomes CONVERT(VARCHAR, 5) + ' pcs'.
    ''' </summary>
    Private Function CheckTypesInConcatenationWithPlus(ByVal sSql As String) As String
        'Числовые константы, соединяемые со строками через +, приводятся к VARCHAR
        'Пример: 'д. ' + 5 -> 'д. ' + CONVERT(VARCHAR, 5)

        On Error Resume Next

        Debug.Assert(Not IxbeVex.MStrings.Contains(sSql, "TipCONVERT", False, 0))
        If Trim(sSql) = "" Then Return ""

        Dim iCount As Int32, iPos As Int32
        Dim sField As String, sEndingExp As String, sEndingNumber As String, sCheckExp As String, sBefore As String
        Dim sTempl As String, sStartingNumber As String, sExp As String, sLast As String, sExpConstsAsX As String
        Dim sNumber As String, sInParenthesis As String

        sExp = sSql : iPos = 0

        ' Quoted contents are replaced by X in a shadow copy, so a "+" inside a literal is not
        ' taken as an operator; positions found in the copy are applied to sExp.
        sExpConstsAsX = IxbeVex.MStrings.ReplaceContentInQuotesWithChars(sExp, True, "'", "X", False)
        ' With no "+" outside literals there is nothing to convert.
        If InStr(sExpConstsAsX, "+") = 0 Then Return sSql

        ' At most 100 plus signs are looked at.
        For iCount = 0 To 99
            sStartingNumber = "" : sCheckExp = "" : sField = "" : sTempl = "" : sNumber = "" : sEndingNumber = ""
            iPos = InStr(iPos + 1, sExpConstsAsX, "+")
            If iPos > 0 Then
                sBefore = Trim(Left(sExp, iPos - 1)) : sLast = Trim(Mid(sExp, iPos + 1))
                If sBefore Like "*'" Then
                    If sLast Like "'*" Then
                        Debug.Assert(True)
                    ElseIf sLast Like "#*" Then
                        Debug.Assert(True)
                        sNumber = IxbeVex.MStrings.GetStartingNumberOrWordWithNumber(sLast)
                        If IxbeVex.MNumbers.MyIsNumeric(sNumber, True, False, False) Then
                            Debug.Assert(Not IxbeVex.MSql.StartsWithMathOperator(IxbeVex.MStrings.RemoveStartSubstr(sLast, sNumber, False, False), "+|-|*|/|^|&", ""))
                            sTempl = " + CONVERT(VARCHAR, " & sNumber & ")"
                            sExp = sBefore & sTempl & IxbeVex.MStrings.RemoveStartSubstr(sLast, sNumber, False, False)
                            ' The shadow copy is rebuilt the same way as sExp, and iPos is moved
                            ' past the inserted CONVERT text so the next search starts after it.
                            sExpConstsAsX = sBefore & sTempl & IxbeVex.MStrings.RemoveStartSubstr(Trim(Mid(sExpConstsAsX, iPos + 1)), sNumber, False, False)
                            iPos = iPos + Len(sTempl) - 1
                        Else
                            Debug.Assert(True)
                        End If
                    Else
                        Debug.Assert(True)
                    End If
                Else
                    If sLast Like "'*" Then
                        If sBefore Like "*#" Then
                            Debug.Assert(True)
                            sEndingNumber = IxbeVex.MStrings.GetEndingNumberOrWordWithNumber(sBefore)
                            If IsNumeric(sEndingNumber) Then
                                sEndingExp = IxbeVex.MSql.GetEndingExp(sBefore, False)
                                Debug.Assert(sEndingExp > "")
                                If sEndingExp > "" Then
                                    sBefore = IxbeVex.MStrings.BeforeSubstrRev(sBefore, sEndingExp, False, False)
                                    sTempl = "CONVERT(VARCHAR, " & sEndingExp & ") + "
                                    sExp = sBefore & sTempl & sLast
                                    sExpConstsAsX = sBefore & sTempl & Trim(Mid(sExpConstsAsX, iPos + 1))
                                    iPos = IxbeVex.MStrings.fNoLess(Len(sBefore & sTempl), iPos)
                                End If
                            Else
                                Debug.Assert(True)
                            End If
                        ElseIf IxbeVex.MStrings.LikesAny(sBefore, True, New String() {"*#)"}) Then
                            'ничего
                        Else
                            Debug.Assert(True)
                        End If
                    ElseIf IxbeVex.MStrings.RemoveAllEndSubstr(sBefore, ")") Like "*#" And sLast Like "#*" Then
                        sInParenthesis = IxbeVex.MStrings.RemoveEndSubstr(IxbeVex.MStrings.AfterSubstrRev(sBefore, "(", False, False, False, -1, 0), ")", False, True)
                        ' A number following a CONVERT(VARCHAR, n) produced by an earlier pass is
                        ' converted too, which is how chains of numbers after a literal stay text.
                        If IxbeVex.MStrings.LikesAny(sInParenthesis, False, New String() {"VARCHAR, #*", "VARCHAR,#*"}) And IxbeVex.MNumbers.MyIsNumeric(Trim(Mid(sInParenthesis, 9)), True, False, False) Then
                            sStartingNumber = IxbeVex.MWords.GetStartingNumber(sLast, False)
                            sTempl = " + CONVERT(VARCHAR, " & sStartingNumber & ")"
                            sExp = sBefore & sTempl & IxbeVex.MStrings.RemoveStartSubstr(sLast, sStartingNumber, False, False)
                            sExpConstsAsX = sBefore & sTempl & IxbeVex.MStrings.RemoveStartSubstr(Trim(Mid(sExpConstsAsX, iPos + 1)), sStartingNumber, False, False)
                            iPos = iPos + Len(sTempl) - 1
                        End If
                    Else
                        Debug.Assert(True)
                    End If
                End If
            Else
                Exit For
            End If
        Next
        Debug.Assert(iCount < 99)

        Return sExp
    End Function

    ''' <summary>
    ''' Translates Access LIKE wildcards in the quoted pattern that follows each " LIKE ": * becomes
    ''' %, ? becomes _, and [! becomes [^. x LIKE 'ab*' becomes x LIKE 'ab%'. A LIKE not followed by
    ''' a quoted pattern yields an empty pattern and is left unchanged.
    ''' </summary>
    Private Function ProcessLikeOperator(ByVal sSql As String) As String
        'Шаблон LIKE из Access (*, ?, [!]) переводится в формат MsSql (%, _, [^])

        On Error Resume Next
        Dim i As Int32, iPos As Int32
        Dim sChar As String, sPattern As String, sBefore As String, sNewPattern As String, sAfter As String, sRight As String
        Dim sExp As String = sSql

        iPos = 0
        Do
            iPos = InStr(iPos + 1, sExp, " LIKE ", vbTextCompare)
            If iPos > 0 Then
                sBefore = "" : sRight = "" : sPattern = "" : sAfter = "" : sNewPattern = ""
                sBefore = Left(sExp, iPos - 1)
                sRight = Trim(Mid(sExp, iPos + 6))
                sPattern = IxbeVex.MWords.GetStartingExpressionInQuotes(sRight)
                ' sAfter is the text after the pattern in the trimmed rest, so nothing after the
                ' pattern is lost.
                sAfter = Mid(sRight, Len(sPattern) + 1)
                For i = 1 To Len(sPattern)
                    sChar = Mid(sPattern, i, 1)
                    If sChar = "*" Then
                        sChar = "%"
                    ElseIf sChar = "?" Then
                        sChar = "_"
                    End If
                    sNewPattern &= sChar
                Next
                If sNewPattern > "" Then
                    sNewPattern = Replace(sNewPattern, "[!", "[^")
                    ' sBefore is trimmed, so the spacing around LIKE becomes one space on each
                    ' side.
                    sExp = Trim(sBefore) & " LIKE " & sNewPattern & sAfter
                End If
            Else
                Exit Do
            End If
        Loop

        Return sExp
    End Function

    ''' <summary>
    ''' SQL Server reads 'yyyyMMdd' date strings the same way under any language or DATEFORMAT
    ''' setting, so dashed ISO dates are compacted: '2009-02-08 10:00' becomes '20090208 10:00'.
    ''' </summary>
    Private Function CorrectDateFormatForMsSql(ByVal sSql As String) As String
        'Даты вида 'yyyy-MM-dd' переводятся в 'yyyyMMdd'

        On Error Resume Next
        Dim iPos As Int32
        Dim sDate As String, sPrev As String, sNewDate As String, sRest As String
        Dim sExp As String = sSql

        iPos = 0
        Do
            ' The pattern needs a character after the date that is not a letter or digit, such as
            ' the closing apostrophe or a space before a time.
            iPos = IxbeVex.MStrings.GetPatternIn(sExp, "'####-##-##[!A-zА-я0-9]", True, iPos + 1)
            If iPos > 0 Then
                sPrev = "" : sRest = "" : sDate = "" : sNewDate = ""
                sPrev = Left(sExp, iPos)
                ' A date compared with a call ending in the format argument 'yyyy-MM-dd') is left
                ' with its dashes, so it still matches text formatted that way.
                If IxbeVex.MStrings.EndsWith(IxbeVex.MSql.RemoveEndingOperator(Trim(IxbeVex.MStrings.RemoveEndSubstr(sPrev, "'", False, True))), "'yyyy-MM-dd')", False) Then
                    Debug.Assert(True)
                Else
                    ' iPos is the opening apostrophe, so the date is the 10 characters after it
                    ' and the rest resumes right after the date.
                    sDate = Mid(sExp, iPos + 1, 10)
                    sRest = Mid(sExp, iPos + 11)
                    sNewDate = Replace(sDate, "-", "")
                    sExp = sPrev & sNewDate & sRest
                End If
            Else
                Exit Do
            End If
        Loop

        Return sExp
    End Function

End Module
