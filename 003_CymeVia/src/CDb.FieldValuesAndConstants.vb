Imports System.Data.SqlTypes
Imports System.Web
Imports IxbeVex.MDatasets
Imports IxbeVex.MNumbers
Imports IxbeVex.MSql
Imports System.Data.SqlClient
Imports System.IO
Imports IxbeVex
Imports IxbeVex.MFieldProperties
Imports System.Drawing

Partial Public Class CDb

#Region "Props"
    ''' <summary>
    ''' Runs one query built from the table name and the criteria text and reads only the first
    ''' returned row. Each non-empty field name copies that column into its ByRef output. An empty
    ''' name leaves its output untouched, so callers can ask for one, two or three values. When
    ''' DataTableIsOpen rejects the result, no output changes. Values come straight from the row, so
    ''' a null column gives DBNull.
    ''' </summary>
    Public Shared Sub FillVariablesWithFieldValues(ByVal sDbTable As String, ByVal sWhereCrit As String, ByVal sField1 As String, ByRef oField1Value As Object, Optional ByVal sField2 As String = "", Optional ByRef oField2Value As Object = Nothing, Optional ByVal sField3 As String = "", Optional ByRef oField3Value As Object = Nothing)
        Dim dt As DataTable
        Dim sSql As String

        sSql = "SELECT * FROM " & sDbTable & " WHERE " & sWhereCrit
        dt = MyOpenDataTable(sSql, "")
        If DataTableIsOpen(dt, True, True, 0) Then
            If sField1 > "" Then
                oField1Value = dt.Rows(0).Item(sField1)
            End If
            If sField2 > "" Then
                oField2Value = dt.Rows(0).Item(sField2)
            End If
            If sField3 > "" Then
                oField3Value = dt.Rows(0).Item(sField3)
            End If
        End If
    End Sub

#End Region

#Region "DB"

#Region "Tables"
#Region "Table"

    ' возвратить строку в таблице точно соответствующую данной таблицы
    Private Shared Function GetTableLine(sDbTable As String) As String
        Dim sResult As String
        ' Entries in DbTablesFullLine are separated by ROWD, and each starts with a table name
        ' followed by COLD. Putting ROWD in front lets the first entry match the same way as the
        ' others.
        Dim sTableLineStart As String = ROWD & DbTablesFullLine
        ' Including ROWD before the name and COLD after it means only a whole entry matches. A
        ' table named "Order" cannot land inside an "Orders" entry.
        Dim sTableStart As String = ROWD & sDbTable & COLD
        sResult = AfterSubstr(sTableLineStart, sTableStart, True, 1, False, False, 1, 0)
        ' The cut stops at the next ROWD, so only this table's entry is returned. Appending ROWD
        ' first gives the last entry in the list a delimiter to stop at as well.
        sResult = BeforeSubstr(sResult & ROWD, ROWD, True, 1, True, True, False, 0)
        Return sResult
    End Function

#End Region
#End Region

#Region "Fields"

#Region "Field definitions"

    ''' <summary>
    ''' Returns one column definition of the form "[field] type" in either SQL Server syntax or
    ''' Jet-style syntax (AutoIncrement, YESNO, LONGBINARY), chosen by MsSqlCurrent. A field named
    ''' "ID" always becomes the identity primary key, whatever sMyFieldType says. An unknown type
    ''' name yields "" with no field name. For example, ("Orders","Note","Большой текст") on SQL
    ''' Server gives "[Note] NVARCHAR(4000) NOT NULL DEFAULT ''".
    ''' </summary>
    Private Shared Function GetFieldDefinitionByMyType(sDbTable As String, sField As String, sMyFieldType As String, Optional sFieldCaption As String = "") As String
        Dim sResult As String = ""

        If MApp.g_oConfig.MsSqlCurrent Then
            If sField = "ID" Then
                ' The constraint name includes the table, so each table gets its own, e.g.
                ' "PK_Orders".
                sResult = "INTEGER IDENTITY CONSTRAINT PK_" & sDbTable & " PRIMARY KEY"
            Else
                Select Case sMyFieldType
                    ' An empty type is treated the same as the plain text type.
                    Case "Текстовый", ""
                        sResult = "NVARCHAR(255) NOT NULL DEFAULT ''"
                    Case "Большой текст"
                        sResult = "NVARCHAR(4000) NOT NULL DEFAULT ''"
                    ' Both integer labels map to the same INTEGER column.
                    Case "Числовой целый", "Числовой"
                        sResult = "INTEGER"
                    Case "Числовой дробный"
                        sResult = "FLOAT"
                    Case "Да/Нет"
                        sResult = "BIT NOT NULL DEFAULT 0"
                    Case "Дата и время"
                        sResult = "DATETIME"
                    Case "Картинка"
                        sResult = "IMAGE"
                        ' Runs only in debug builds and expects picture columns to have "Pic" in
                        ' their name.
                        Debug.Assert(sField Like "*Pic*")
                End Select
            End If
        Else
            If sField = "ID" Then
                sResult = "AutoIncrement CONSTRAINT PrimaryKey PRIMARY KEY" ' вместо "INTEGER"
            Else '  VarChar There is a limit of 255 characters per VarChar column
                Select Case sMyFieldType
                    Case "Текстовый", ""
                        ' The doubled quotes put DEFAULT "" into the SQL text, an empty-string
                        ' literal in this syntax.
                        sResult = "TEXT(255) WITH COMP NOT NULL DEFAULT """""
                    Case "Большой текст"
                        sResult = "LONGTEXT WITH COMP NOT NULL DEFAULT """""
                    Case "Числовой целый", "Числовой"
                        sResult = "INTEGER"
                    Case "Числовой дробный"
                        sResult = "DOUBLE"
                    Case "Да/Нет"
                        sResult = "YESNO NOT NULL DEFAULT 0"
                    Case "Дата и время"
                        sResult = "DATETIME"
                    Case "Картинка"
                        sResult = "LONGBINARY" ' Picture
                        Debug.Assert(sField Like "*Pic*")
                End Select
            End If
        End If
        ' Only a recognised type gets the bracketed field name in front, so an unknown type stays
        ' "".
        If sResult > "" Then
            sResult = Brackets(sField, "[", "]") & " " & sResult
        End If
        GetFieldDefinitionByMyType = sResult
    End Function

#End Region

#Region "Get table fields"

#End Region

#Region "Get field(s)"

    ''' <summary>
    ''' Resolves a constant name to text. Built-in names come from application, session,
    ''' configuration or the clock. Other names are looked up in the "Constants" setting. A stored
    ''' value that is SQL, starts with "FORMULA:" or calls a known function is evaluated rather than
    ''' returned as written. bIsBoolean is a string flag where "0" means not found. A built-in name
    ''' whose branch sets nothing returns "" but still reports found.
    ''' </summary>
    Public Shared Function GetGlobalConstant(ByVal sConstantName As String, Optional ByVal sDefault As String = "", Optional ByRef bFound_out As Boolean = False, Optional ByRef sConstantExpression_out As String = "", Optional ByRef sFieldType_out As String = "", Optional ByRef dtForReplace As DataTable = Nothing, Optional ByRef dtA_out As DataTable = Nothing) As String
        Dim bExpressionTypeReturnsName As Boolean, bIsSelectQuery As Boolean, oConstants As Dictionary(Of String, String) = Nothing
        Dim sConstantValue As String = ""
        Dim sValue As String = "", sField As String, bIsBoolean As String
        Dim sUserField As String, sUserRecord As String, sReplaceIn As String, sDbTable As String
#If DEBUG Then
        If sConstantName = "НАШ_EMAIL" Then
            Debug.Assert(True)
        End If
#End If
        bFound_out = False
        bIsBoolean = "" : sReplaceIn = ""
        ' "[NAME]" and "<NAME>" both reduce to NAME. Both checks run in turn, so "[<NAME>]" is
        ' unwrapped too.
        If IsInBrackets(sConstantName, "[", "]", True) Then
            sConstantName = RemoveBrackets(sConstantName, "[", "]")
        End If
        If IsInAngles(sConstantName, "<", ">", True) Then
            sConstantName = RemoveAngles(sConstantName, "<", ">")
        End If
        If LikesAny(sConstantName, False, "APPVERSION") Then
            sValue = CStr(HttpContext.Current.Application("AppVersion"))
            Debug.Assert(BeforeDot(sValue) = 1)
        ElseIf LikesAny(sConstantName, False, "APPTITLE") Then
            sValue = "SimpleSite"
        ElseIf LikesAny(sConstantName, False, "APPNAME") Then
            sValue = "Простой сайт"
        ElseIf LikesAny(sConstantName, False, "CurrentDb", "CurrentDatabase", "CurrentDbName", "DATABASE") Then
            sValue = DbName
        ElseIf LikesAny(sConstantName, False, "ConnectionString") Then
            sValue = Con.ConnectionString
        ElseIf LikesAny(sConstantName, False, "MsSqlLogin") Then
            sValue = MApp.g_oConfig.MsSqlLogin
        ElseIf LikesAny(sConstantName, False, "MsSqlPassword") Then
            sValue = MApp.g_oConfig.MsSqlPassword
        ElseIf LikesAny(sConstantName, False, "CurrentUser", "CurrentUserName", "ТЕКУЩИЙ?ПОЛЬЗОВАТЕЛЬ", "ПОЛЬЗОВАТЕЛЬ") Then
            ' The "?" in these Like patterns stands for any one character, so a space or "_"
            ' between the Russian words also matches.
            sValue = UserName
        ElseIf sConstantName = "CurrentUserID" Then
            ' CurrentUserID and CurrentUserRole use "=", so unlike the LikesAny branches they
            ' match only this exact spelling.
            sValue = CStr(UserID)
        ElseIf sConstantName = "CurrentUserRole" Then
            sValue = UserRole
        ElseIf LikesAny(sConstantName, False, "CurrentUserFull", "CurrentUserFullName", "CurrentUserFIO") Then
        ElseIf LikesAny(sConstantName, False, "DOCUMENTSFOLDER", "DOCUMENTS_FOLDER") Then
            sValue = MDocuments.GetDocumentsFolder()
        ElseIf LikesAny(sConstantName, False, "TEMPLATESFOLDER", "TEMPLATES_FOLDER") Then
            sValue = MDocuments.GetTemplatesFolder()
        ElseIf LikesAny(sConstantName, False, "BACKUPSFOLDER", "BACKUPS_FOLDER") Then
            sValue = MDocuments.GetBackupFolder()
        ElseIf LikesAny(sConstantName, False, "MYDOCUMENTSFOLDER", "USERDOCUMENTSFOLDER") Then
        ElseIf UCase(sConstantName) = "LASTVIEWEDFILE" Then
        ElseIf UCase(sConstantName) = "LASTID" Then
            ' Falls back to the key value stored for the last table. With LastTable "Orders", this
            ' reads Session("Orders|KeyFieldValue").
            sValue = CStr(HttpContext.Current.Session("LastID"))
            If sValue = "" Then
                sDbTable = CStr(HttpContext.Current.Session("LastTable"))
                If sDbTable > "" Then
                    sValue = CStr(HttpContext.Current.Session(sDbTable & "|KeyFieldValue"))
                End If
            End If
        ElseIf UCase(sConstantName) = "LASTTABLE" Then
            sValue = CStr(HttpContext.Current.Session("LastTable"))
        ElseIf LikesAny(sConstantName, False, "*DATE", "*ДАТА", "*TIME", "DATE", "ДАТА", "ВРЕМЯ", "NOW", "NOW()") Then
            ' The exact names are tested first. A name that matched only a wildcard such as
            ' "*DATE", e.g. "InvoiceDate", reaches the Else and is looked up among the stored
            ' constants.
            If LikesAny(sConstantName, False, "CURRENTDATE", "CURRENT_DATE", "ТЕКУЩАЯДАТА", "ТЕКУЩАЯ_ДАТА", "DATE", "ДАТА") Then
                sValue = Format(Now, "dd.MM.yyyy")
            ElseIf LikesAny(sConstantName, False, "CURRENTDATETIME", "CURRENT_DATE_TIME", "CURRENTDATEANDTIME", "DATE?AND?TIME", "DATEANDTIME", "ТЕКУЩАЯ?ДАТА?И?ВРЕМЯ", "ДАТА?И?ВРЕМЯ", "NOW", "NOW()") Then
                sValue = Format(Now, "dd.MM.yyyy HH:mm")
            ElseIf LikesAny(sConstantName, False, "CURRENTTIME", "TIME", "ВРЕМЯ") Then
                ' "Short Time" is a VB named format that shows hours and minutes in the current
                ' culture's style.
                sValue = Format(Now, "Short Time")
            Else
                ' oConstants starts as Nothing, so on every call the setting is parsed again with
                ' "|" and "~" as separators.
                sConstantValue = ReadDbSetting("Constants", "", Nothing, Nothing, False, False, False)
                If DicItemsCount(oConstants) = 0 Then
                    oConstants = GetDictionaryByFullString(sConstantValue, "|", "~")
                End If
                If oConstants.ContainsKey(sConstantName) Then
                    sValue = oConstants.Item(sConstantName)
                    ' SQL is marked for evaluation after outer parentheses are removed. The select
                    ' check decides later whether it is run as a query.
                    If IsSqlCommand(sValue, True, "") Then
                        bExpressionTypeReturnsName = True
                        If IsInParenthesis(sValue, "(", ")", False, False) Then
                            sValue = RemoveParentheses(sValue, "(", ")")
                        End If
                        bIsSelectQuery = IsSelectQuery(sValue, False, 0, "")
                    Else
                        If StartsWithAny(sValue, "FORMULA:") Then
                            bExpressionTypeReturnsName = True
                        ElseIf IsKnownFunction(BeforeParenthesis(sValue, "(", ""), sReplaceIn) Then
                            bExpressionTypeReturnsName = True
                        End If
                    End If
                Else
                    ' A missing constant returns the caller's default and sets the not-found flag.
                    sValue = sDefault
                    bIsBoolean = "0"
                End If
                ' A date-like constant found in the dictionary reports "DateTime". A select query
                ' overwrites this later with the real column type.
                If bIsBoolean <> "0" Then
                    sFieldType_out = "DateTime"
                End If
            End If
        ElseIf LikesAny(sConstantName, False, "Tree", "TreeText", "TreeCurrentText", "TreeCurrentNode", "CurrentTreeLevel", "CurrentTree", "CurrentTreeText", "CurrentTreeValue") OrElse
            LikesAny(sConstantName, False, "TreeWhere") OrElse
            LikesAny(sConstantName, False, "FiltersWhere") OrElse
            LikesAny(sConstantName, False, "SQL", "CurrentSQL") OrElse
            LikesAny(sConstantName, False, "Where") OrElse
            LikesAny(sConstantName, False, "Filters", "CurrentFilters") OrElse
            LikesAny(sConstantName, False, "ActiveFilters", "CurrentActiveFilters") OrElse
            LikesAny(sConstantName, False, "Sort", "CurrentSort", "OrderBy") OrElse
            LikesAny(sConstantName, False, "Table", "CurrentTable") OrElse
            LikesAny(sConstantName, False, "BaseTable", "BaseDbTable") Then
        Else
            ' Only the date branch fills sConstantValue, so on this path the setting is always
            ' read here.
            If sConstantValue = "" Then
                sConstantValue = ReadDbSetting("Constants", "", Nothing, Nothing, False, False, False)
            End If
            If DicItemsCount(oConstants) = 0 Then
                oConstants = GetDictionaryByFullString(sConstantValue, "|", "~")
            End If
            If oConstants.ContainsKey(sConstantName) Then
                sValue = oConstants.Item(sConstantName)
                If IsSqlCommand(sValue, True, "") Then
                    If IsInParenthesis(sValue, "(", ")", False, False) Then
                        sValue = RemoveParentheses(sValue, "(", ")")
                    End If
                    bExpressionTypeReturnsName = True
                    bIsSelectQuery = IsSelectQuery(sValue, False, 0, "")
                Else
                    If StartsWithAny(sValue, "FORMULA:") Then
                        bExpressionTypeReturnsName = True
                    ElseIf IsKnownFunction(BeforeParenthesis(sValue, "(", ""), sReplaceIn) Then
                        bExpressionTypeReturnsName = True
                    End If
                End If
            Else
                sValue = sDefault
                bIsBoolean = "0"
            End If
        End If

        If bExpressionTypeReturnsName Then
            sConstantExpression_out = sValue
            ' Unbalanced parentheses skip evaluation and the result becomes "".
            If OpenCloseParenthesisEqual(sValue, 0, 0, True, "", True) Then
                ' Bookmarks written as <name> are replaced using dtForReplace before the
                ' expression runs.
                If BookmarksInAnglesExist(sConstantExpression_out, "<", ">", False) Then
                    sConstantExpression_out = ReplaceSomethingInAngles(sConstantExpression_out, dtForReplace, 0, "", "", True, True, True)
                End If
                If bIsSelectQuery Then
                    ' The opened table is handed back through dtA_out, so the caller can read more
                    ' than the first cell that becomes the result.
                    dtA_out = MyOpenDataTable(sConstantExpression_out, "")
                    If DataTableIsOpen(dtA_out, True, False, 0) Then
                        sValue = Convert.ToString(dtA_out.AsEnumerable().ElementAtOrDefault(0)(0))
                    End If
                    ' sFieldType_out receives the .NET type name of the first result column, such
                    ' as "Int32".
                    sFieldType_out = dtA_out.Columns(0).DataType.Name
                Else
                    ' Expressions that are not select queries go to ExecExpression instead.
                    sValue = ExecExpression(sConstantExpression_out, Nothing, 0, "", False, "", "", "", "", "", False, "", "", -1, False)
                End If
            Else
                sValue = ""
            End If
        End If
        If bIsBoolean = "0" Then
            ' Unknown names starting with "CurrentUser" are then tried as fields of the current
            ' user's record.
            If LikesAny(sConstantName, False, "CurrentUser*") Then
                ' Mid from position 8 drops "Current". "CurrentUserEmail" becomes "UserEmail", and
                ' the field is searched as "UserEmail", then as "Email".
                sUserField = Mid(sConstantName, 8)
                sField = GetExistentField("tblUsers", sUserField, RemoveStartSubstr(sUserField, "User", False, False), "", sFieldType_out)
                If sField > "" Then
                    sUserRecord = UserFullRecord
                    ' The record holds "~"-separated "field|value" entries. Adding "~" in front
                    ' lets the first entry match. The value is the text between "Email|" and the
                    ' next "~".
                    sValue = AfterAndBeforeSubstr("~" & sUserRecord, "~" & sField & "|", "~", True, False, False, False, 1, "")
                    bIsBoolean = "1"
                End If
            End If
        End If
        ' Only the "0" flag counts as not found. Every other path, including the CurrentUser field
        ' lookup, reports found.
        bFound_out = IIf(bIsBoolean = "0", False, True)
        Return sValue
    End Function

    ' Находим какое поле из ряда имеется
    ' Ex: "Название|Наименование", ..., "*name*"
    Public Shared Function GetExistentField(sDbTable As String, sFieldPattern1 As String, Optional sFieldPattern2 As String = "", Optional sFieldPattern3 As String = "", Optional ByRef sFieldType_out As String = "") As String
        Dim dt As DataTable, sField As String, i As Integer
        Dim sResult As String = ""

        sFieldType_out = ""

        ' The always-false condition returns the column schema without any rows.
        dt = MyOpenDataTable("SELECT * FROM " & Brackets(sDbTable, "[", "]") & " WHERE 0 = 1", "")
        ' Each column is tested against all three patterns before moving on, so column order
        ' decides the winner. With columns "Наименование","Название" and patterns
        ' "Название","Наименование", the result is "Наименование".
        For i = 0 To dt.Columns.Count - 1
            sField = dt.Columns(i).ColumnName
            If sField Like sFieldPattern1 Then
                sResult = sField
                sFieldType_out = dt.Columns(i).DataType.Name
                Exit For
            ElseIf sFieldPattern2 > "" AndAlso sField Like sFieldPattern2 Then
                sResult = sField
                sFieldType_out = dt.Columns(i).DataType.Name
                Exit For
            ElseIf sFieldPattern3 > "" AndAlso sField Like sFieldPattern3 Then
                sResult = sField
                sFieldType_out = dt.Columns(i).DataType.Name
                Exit For
            End If
        Next
        GetExistentField = sResult
    End Function

    Public Shared Function GlobalConstantExists(ByVal sConstantName As String, Optional ByRef sConstantValue_out As String = "") As Boolean
        sConstantValue_out = ""
        ' The function's own return variable is passed as the ByRef found flag, so this call sets
        ' both the value and the Boolean result.
        sConstantValue_out = GetGlobalConstant(sConstantName, , GlobalConstantExists)
    End Function

#End Region

#End Region

#End Region

#Region "Constants"
    ''' <summary>
    ''' Returns the input unchanged unless the whole value is wrapped in angle brackets and the
    ''' constant is found. "&lt;APPTITLE&gt;" gives "SimpleSite", while "&lt;Unknown&gt;" comes back
    ''' with its angles intact.
    ''' </summary>
    Public Shared Function ConsiderGlobalConstant(ByVal sValue As String) As String
        Dim sResult As String, bFound As Boolean
        ConsiderGlobalConstant = sValue
        If IsInAngles(sValue, "<", ">", True) Then
            sResult = GetGlobalConstant(sValue, "", bFound)
            Debug.Assert(bFound Or sValue = "<delete>" Or Day(Now) = 4) 'The constant isn't in config-file (what constant is it?).
            If bFound Then
                ConsiderGlobalConstant = sResult
            End If
        End If
    End Function

#End Region

    Public Shared Function ProcessLastModifiedFields(sField As String, sFieldType As String, ByRef sReturnValue_out As String) As Boolean
        ' Only audit-style field names qualify, and calculated, picture and file fields are
        ' excluded even when the name matches.
        If LikesAny(sField, False, "LastModifiedUser", "LastModifiedUserID", "LastModifiedUserName", "LastModifiedDate", "LastModifiedTime", "ModifiedDate", "Modified") AndAlso (Not IsCalcField(sField) And Not IsPicField(sField, "", True) And Not IsFileField(sField, "", True)) Then
            ' For text fields the name decides the content: "LastModifiedUserID" gets the id,
            ' names ending in Date or Time get the current time, and the rest, e.g. "Modified",
            ' get the user name.
            If StringFieldType(sFieldType) Then
                If MyEqual(sField, "LastModifiedUserID", False) Then
                    sReturnValue_out = CStr(UserID)
                ElseIf LikesAny(sField, False, "*Date", "*Time") Then
                    sReturnValue_out = AbsDateTimeFormat(Now, "", True, False, True, False)
                Else
                    sReturnValue_out = UserName
                End If
            ElseIf NumericFieldType(sFieldType, False, False, False) Then
                sReturnValue_out = CStr(UserID)
            ElseIf DateTimeFieldType(sFieldType) Then
                sReturnValue_out = AbsDateTimeFormat(Now, "", True, False, True, False)
            End If
        End If
        ' sReturnValue_out is never cleared first, so a non-empty value passed in makes the result
        ' True even when no field rule applied.
        ProcessLastModifiedFields = sReturnValue_out > ""
    End Function

End Class
