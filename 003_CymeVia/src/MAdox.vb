' Reads view and query metadata from the ADOX catalog held by CDb and turns it into delimited
' text, and also reads and changes indexes and column nullability. GetViewsFullLineByADO walks
' catalog tables of type VIEW and then procedures, keeps names starting with "qdf", skips names
' already collected, and asks GetViewFullLineByADO for a seven-column record for each. Field and
' view captions come from dicSettings first; otherwise they come from CDb.FillProp, or the name
' itself is used. The index helpers refresh the catalog's Tables and Indexes collections before
' reading them. CreateUniqueIndex and DeleteIndex change column nullability through
' SetFieldNullable.
Imports System.Web.HttpContext
Imports IxbeVex.MStrings
Imports IxbeVex.MNumbers
Imports IxbeVex.MDatasets
Imports IxbeVex.MSql

Public Module MAdox
'==================================================================================================
Function GetViewsFullLineByADO( _
 ByVal sColDelim As String _
,ByVal sRowDelim As String _
,ByVal dicSettings As Object _
,ByRef sViewsNames_out As String _
) _
 As String

  ' Under Resume Next a failed Views lookup leaves oView as Nothing and sViewName empty, so that
  ' entry fails the "qdf*" test and is skipped instead of aborting the scan.
  On Error Resume Next
  Dim iCount As Integer
  Dim oProc As ADOX.Procedure
  Dim oTable, oView
  Dim sLine, sLine_view As String
  Dim sViewName, sViewType As String
  Dim sViewsNames As String = ""
  Dim sViewsLine As String = ""

  '---------------------------------------------------------------------------------------------------
  ' The catalog is kept open, so views made or dropped since are seen only after a Refresh.
  CDb.Cat.Tables.Refresh() : CDb.Cat.Views.Refresh() : CDb.Cat.Procedures.Refresh()
  iCount = CDb.Cat.Tables.Count
  ' An empty catalog only writes a message to the HTTP response; the scan still runs and returns
  ' an empty string.
  If iCount = 0 Then Current.Response.Write("ОШИБКА: Не удалось список таблиц каталога")

  '--- выолняем проверку типа БД по данным из каталога БД ---
  '--- в 20-й версии Jet OLE DB не определяет тип представления Access /.Type = "TABLE"  ---
  For Each oTable In CDb.Cat.Tables
    ' Resetting every variable per entry keeps values from the previous table from leaking in when
    ' a statement below fails silently.
    sLine = ""
    sViewType = ""
    oView = Nothing
    sViewName = ""
    sLine_view = ""

    sLine = oTable.Name
    sViewType = oTable.Type

    ' Entries the provider reports under another type are ignored here; queries listed among
    ' Procedures are picked up by the second loop.
    If UCase(sViewType) = "VIEW" Then
      If sViewName = "qdfPaynebts" Then
        Debug.Assert(True)
      End If

      ' The Views item of the same name supplies the Command whose SQL text GetViewFullLineByADO
      ' parses.
      oView = CDb.Cat.Views(sLine)
      sViewName = oView.Name

      If sViewName Like "qdf*" Then
        ' Prefixing sRowDelim makes the first record match the same pattern as later ones, and the
        ' trailing sColDelim anchors the name's end. With "|" and "~", "|qdfA~…|qdfB~…" matches
        ' "*|qdfB~*", so qdfB is skipped, while qdfAB would not match qdfA's record.
        If NOT ((sRowDelim & sViewsLine) Like "*" & sRowDelim & sViewName & sColDelim & "*") Then
          '--- получем информацию о каждом представлении
          sLine_view = GetViewFullLineByADO(False, CObj(oTable), oView, sColDelim, sRowDelim, dicSettings)

          If Contains(sLine_view, "SELECT* ", False) Then
            Debug.Assert(True)
          End If

          ' The row delimiter is added only between records, never before the first.
          sViewsLine = IIf(sViewsLine > "", sViewsLine & sRowDelim, "") & sLine_view

          ' Names are always joined with ";", whatever delimiters the caller passes.
          sViewsNames = IIf(sViewsNames > "", sViewsNames & ";", "") & sViewName
        End If
      End If
    End If
  Next

  For Each oProc In CDb.Cat.Procedures
    sViewName = ""
    sLine_view = ""

    sViewName = oProc.Name

    If sViewName Like "qdf*" Then
      If sViewName = "qdfPaynebts" Then
        Debug.Assert(True)
      End If

      ' The same duplicate check means a query already taken from the Views loop is not added
      ' again from Procedures.
      If NOT ((sRowDelim & sViewsLine) Like "*" & sRowDelim & sViewName & sColDelim & "*") Then
        '--- получем информацию о каждом представлении
        sLine_view = GetViewFullLineByADO(True, Nothing, oProc, sColDelim, sRowDelim, dicSettings)

        If Contains(sLine_view, "SELECT* ", False) Then
          Debug.Assert(True)
        End If

        sViewsLine = IIf(sViewsLine > "", sViewsLine & sRowDelim, "") & sLine_view

        sViewsNames = IIf(sViewsNames > "", sViewsNames & ";", "") & sViewName
      End If
    End If
  Next

  oTable = Nothing
  oView = Nothing
  oProc = Nothing

  ' When nothing matched, a message goes to the response and sViewsNames_out is set to an empty
  ' string.
  If sViewsNames = "" Then
    Current.Response.Write("ОШИБКА: Не удалось получить список представлений через ADO(x)")
  End If
  sViewsNames_out = sViewsNames

  If Contains(sViewsLine, "SELECT* ", False) Then
    Debug.Assert(True)
  End If

  ' The result holds one record per view, with seven sColDelim-separated columns, and the records
  ' are joined by sRowDelim.
  GetViewsFullLineByADO = sViewsLine
End Function

' ===================================================================================================
Public Function GetViewFullLineByADO( _
 ByVal bIsProcedure As Boolean _
,ByVal oTable As Object _
,ByVal oView As Object _
,ByVal sColDelim As String _
,ByVal sRowDelim As String _
,ByRef dicSettings As Dictionary(Of String, String) _
) _
 As String

  ' Under Resume Next a failing CDb call leaves its target variable unchanged, so a record is
  ' still built with whatever parts were obtained.
  On Error Resume Next
  Dim aColumns() As String
  Dim iError As Integer
  Dim bLookupError As Boolean
  Dim oRst As DataTable
  Dim sField, sTypeName, sLine As String
  Dim sFieldCaption, sViewCaption, sSql As String
  Dim sFieldsList As String = ""
  Dim sFieldsTypes As String = ""
  Dim sFieldsCaption As String = ""
  Dim sBaseDbTable As String = ""
  Dim sPairTables As String = ""
  Dim sPairFields As String = ""
  Dim sViewName As String = ""
  Dim sFromClause As String = ""

  '---------  Получение имени представления
  sViewName = CStr(oView.Name)
  sSql = CStr(oView.Command.CommandText)

  ' The parsing below matches exact substrings such as " FROM ", "SELECT ", ", " and " AS ", so it
  ' operates on the text returned by CleanSql.
  sSql = CleanSql(sSql)

  Debug.Assert(sSql Like "* *")

  '--- Получаем имя базовой таблицы представления ---
  sBaseDbTable = CDb.GetBaseDbTable("", sSql)

  '--- Получаем меппинг таблиц из FROM-клаузы (в качестве разделителя берем ";") ---
  sFromClause = GetFromClauseTables(sSql, , ";")
  '---------------------------  БЕРЕМ ПОЛЯ ИЗ ЗАПРОСА -----------------------------
  If bIsProcedure Then
    '--- дерем поля FROM-клаузы, до того 
    '   проверка на наличие функций возплняем т.к. в этом случае могут быть проблемы
    '   (после замещения "," на " AS " посреди запроса могут остаться неадекватные строки)
    sLine = Trim(BeforeSubstr(sSql, " FROM ", , 1))
    ' For "SELECT a AS x, t.b AS y FROM t" the select list becomes "a AS x, t.b AS y".
    sLine = Trim(RemoveStartSubstr(sLine, "SELECT "))

    ' Any parenthesis (function call, subquery) switches to the fallback, because splitting on ",
    ' " would cut through argument lists.
    If Contains(sLine, "(") Then
      '--- исходя из возможности наличия просчетов в запросах,
      '     роизводим полуачение полей через DAO
      Debug.Assert(True)
      bLookupError = True
    Else
      ' The list is split on ", " exactly, and only items containing " AS " are kept. Any
      ' unaliased item sends the procedure to the fallback below.
      aColumns = Split(sLine, ", ")

      For iError = 0 To UBound(aColumns)
        sField = aColumns(iError)

        If Contains(sField, " AS ") Then
          ' "t.b AS y" gives the alias "y", taken after the last " AS ".
          sField = Trim(AfterSubstrRev(sField, " AS "))

          If sField > "" Then
            ' Parsed SQL carries no type, so "?" is recorded for every field found this way.
            sTypeName = "?"

            ' A caption stored under "<view>.<field>.Caption" wins over any lookup.
            If dicSettings.ContainsKey(sViewName & "." & sField & ".Caption") Then
              sFieldCaption = dicSettings(sViewName & "." & sField & ".Caption")
            Else
              ' These three names are resolved only while they are still empty, and they are
              ' shared by later fields and by the view caption; a lookup that returns "" is
              ' retried on the next field.
              If sPairTables = "" Then
                sPairTables = CDb.GetPairTable(sViewName, False)
              End If
              If sBaseDbTable = "" Then
                sBaseDbTable = CDb.GetBaseDbTable(sViewName, sSql)
              End If

              If sPairFields = "" Then
                sPairFields = CDb.GetPairTable(sBaseDbTable, False)
              End If

              sFieldCaption = CDb.FillProp(dicSettings, sField & ".Caption", sViewName, sPairTables, sBaseDbTable, sPairFields, sFromClause)
            End If

            ' With no caption found, the field name doubles as its caption.
            If sFieldCaption = "" Then
              sFieldCaption = sField
            End If

            '--- готовим строку с полей
            sFieldsList = sFieldsList & IIf(sFieldsList > "", ";", "") & sField

            '--- готовим строку с типами следования полей
            sFieldsTypes = sFieldsTypes & IIf(sFieldsTypes > "", " ", "") & sTypeName

            '--- готовим строку с наименованиями полей
            sFieldsCaption = sFieldsCaption & IIf(sFieldsCaption > "", ";", "") & sFieldCaption
          End If
        Else
          ' An item without " AS " has no alias to read, so the whole list is rebuilt from the
          ' opened query instead.
          bLookupError = True
        End If
      Next
    End If

    ' The lists are cleared because bLookupError can be set after some items were already added,
    ' and the rebuilt list must not be mixed with them.
    If bLookupError Then
      sFieldsList = ""
      sFieldsTypes = ""
      sFieldsCaption = ""
      '-------------------  ОТКРЫВАЕМ ЗАПРОС --------------------
      Dim sDbTable As String

      '--- попробуем получаить список бполей на базе DAO
      sDbTable = "SELECT TOP 1 * FROM " & Brackets(sViewName, "[", "]") & " WHERE 0 = 1"
      ' "WHERE 0 = 1" returns no rows, so only the column schema is fetched.
      oRst = MyOpenDataTable(sDbTable)

      ' If the query cannot be opened, the field columns of the record stay empty.
      If DataTableIsOpen(oRst) Then
        For iError = 0 To oRst.Columns.Count - 1
          sField = ""
          sTypeName = ""
          sFieldCaption = ""

          sField = oRst.Columns(iError).ColumnName

          If sField > "" Then
            ' This records .NET type names such as "String" or "Int32", while the table branch
            ' below records ADOX numeric type codes, so column 3 can hold either form.
            sTypeName = oRst.Columns(iError).DataType.Name

            If dicSettings.ContainsKey(sViewName & "." & sField & ".Caption") Then
              sFieldCaption = dicSettings(sViewName & "." & sField & ".Caption")
            Else
              If sPairTables = "" Then
                sPairTables = CDb.GetPairTable(sViewName, False)
              End If
              If sBaseDbTable = "" Then
                sBaseDbTable = CDb.GetBaseDbTable(sViewName, sSql)
              End If

              If sPairFields = "" Then
                sPairFields = CDb.GetPairTable(sBaseDbTable, False)
              End If

              sFieldCaption = CDb.FillProp(dicSettings, sField & ".Caption", sViewName, sPairTables, sBaseDbTable, sPairFields, sFromClause)
            End If

            If sFieldCaption = "" Then
              sFieldCaption = sField
            End If

            '--- готовим строку с полей
            sFieldsList = sFieldsList & IIf(sFieldsList > "", ";", "") & sField

            '--- готовим строку с типами следования полей
            sFieldsTypes = sFieldsTypes & IIf(sFieldsTypes > "", " ", "") & sTypeName

            '--- готовим строку с наименованиями полей
            sFieldsCaption = sFieldsCaption & IIf(sFieldsCaption > "", ";", "") & sFieldCaption
          End If
        Next
      End If
    End If

  Else
    '========================  На базе таблиц из ADO ============================
    For iError = 0 To oTable.Columns.Count - 1
      sField = ""
      sTypeName = ""
      sFieldCaption = ""

      sField = oTable.Columns(iError).Name

      If sField > "" Then
        ' ADOX Column.Type is a numeric DataTypeEnum value, stored here as text.
        sTypeName = oTable.Columns(iError).Type

        If dicSettings.ContainsKey(sViewName & "." & sField & ".Caption") Then
          sFieldCaption = dicSettings(sViewName & "." & sField & ".Caption")
        Else
          If sPairTables = "" Then
            sPairTables = CDb.GetPairTable(sViewName, False)
          End If
          If sBaseDbTable = "" Then
            sBaseDbTable = CDb.GetBaseDbTable(sViewName, sSql)
          End If

          If sPairFields = "" Then
            sPairFields = CDb.GetPairTable(sBaseDbTable, False)
          End If

          sFieldCaption = CDb.FillProp(dicSettings, sField & ".Caption", sViewName, sPairTables, sBaseDbTable, sPairFields, sFromClause)
        End If

        If sFieldCaption = "" Then
          sFieldCaption = sField
        End If

        '--- готовим строку с полей
        sFieldsList = sFieldsList & IIf(sFieldsList > "", ";", "") & sField

        '--- готовим строку с типами следования полей
        sFieldsTypes = sFieldsTypes & IIf(sFieldsTypes > "", " ", "") & sTypeName

        '--- готовим строку с наименованиями полей
        sFieldsCaption = sFieldsCaption & IIf(sFieldsCaption > "", ";", "") & sFieldCaption
      End If
    Next
  End If

  ' A view caption comes only from "<view>.Caption"; otherwise the view name is used. The Else
  ' branch also makes sure sBaseDbTable, which goes into the record, is resolved by view name if
  ' the SQL-based lookup left it empty.
  If dicSettings.ContainsKey(sViewName & ".Caption") Then
    sViewCaption = dicSettings(sViewName & ".Caption")
  Else
    If sPairTables = "" Then
      sPairTables = CDb.GetPairTable(sViewName, False)
    End If
    If sBaseDbTable = "" Then
      sBaseDbTable = CDb.GetBaseDbTable(sViewName, sSql)
    End If

    If sPairFields = "" Then
      sPairFields = CDb.GetPairTable(sBaseDbTable, False)
    End If

    sViewCaption = sViewName
  End If

  Debug.Assert(sViewCaption > "")

  '--------------------------------------- СТРОКА МАССИВА СВОЙСТВ --------------------------------
  '--- 1) sViewName - имя представления
  '--- 2) sFieldsList - список полей, разделенных ";"
  '--- 3) sFieldsTypes - типы полей
  '--- 4) sFieldsCaption - наименования полей
  '--- 5) sViewCaption - наименование представления
  '--- 6) sBaseDbTable - базовая таблица представления
  '--- 7) sSql - исходный Sql

  GetViewFullLineByADO = sViewName & sColDelim & sFieldsList & sColDelim & sFieldsTypes & sColDelim & sFieldsCaption & sColDelim & _
                         sViewCaption & sColDelim & sBaseDbTable & sColDelim & sSql

  ' For example, with "~" as sColDelim: "qdfX~a;b~String Int32~A;B~qdfX~tblX~SELECT …". Fields and
  ' captions are separated by ";" and types by a space.
  Return GetViewFullLineByADO

End Function

'==================================================================================================
' Возвращаем тип таблицы:
'            "" - не таблица
'            "TABLE" - таблица
'            "VIEW"  - представление
Function GetTableType( _
 ByVal sDbTable As String _
,Optional ByVal bTranslateToRussian As Boolean = False _
) _
 As String
'==================================================================================================
 
  If sDbTable = "" Then Return ""

  '--- сделано по старой версии - определяем таблица или ожидаем представление
  GetTableType = ""

  ' The name prefixes decide without any lookup: "tbl" gives TABLE and "qdf" gives VIEW.
  If sDbTable Like "tbl*" Then
    GetTableType = "TABLE"
  ElseIf sDbTable Like "qdf*" Then
    GetTableType = "VIEW"
  Else
    Dim aRecords() As String
    ' For any other name, the record text after "<name><|>" up to "<~>" is read from
    ' CDb.DbTablesFullLine.
    Dim sForeignLine As String = AfterAndBeforeSubstr(CDb.DbTablesFullLine, sDbTable & "<|>", "<~>", True, True, False, False, 1, "")

    If sForeignLine > "" Then
      aRecords = Split(sForeignLine, "<|>")

      ' "a<|>b<|>c" gives UBound 2 and so TABLE, while "a<|>b<|>c<|>d" gives VIEW. A name not
      ' found there returns "".
      If UBound(aRecords) > 2 Then
        GetTableType = "VIEW"
      Else
        GetTableType = "TABLE"
      End If

    End If
  End If

  ' Only the two known values are translated; an empty result stays empty.
  If bTranslateToRussian Then
    If GetTableType = "TABLE" Then
      GetTableType = "таблица (TABLE)"
    ElseIf GetTableType = "VIEW" Then
      GetTableType = "представление (VIEW)"
    End If
  End If

End Function

'==================================================================================================
Function GetFromClauseByView( _
 ByVal sView As String _
, Optional ByVal bCutOffWhere As Boolean = True _
, Optional ByRef sViewSql_out As String = "" _
) _
 As String
'==================================================================================================
   
  If CDb.Con().State = ConnectionState.Closed Then
    ' With the connection closed, sViewSql_out is left as the caller passed it.
    Return ""
  End If

  ' The view SQL is handed back ByRef so the caller need not look it up again.
  sViewSql_out = CDb.GetViewSql(sView, True, "")
  Return GetFromClauseBySql(sViewSql_out, bCutOffWhere)
End Function

'==================================================================================================
Public Function GetIndexedFields( _
 ByVal sDbTable As String _
,Optional ByVal bIgnoreID As Boolean = False _
,Optional ByVal sDelim As String = " " _
,Optional ByVal bOnlyUnique As Boolean = False _
,Optional ByVal bIgnoreS_GUID As Boolean = True _
,Optional ByRef sIndexedFieldsTypes_out As String = "" _
) _
 As String
'==================================================================================================
  '-------------------------------------------------------------------------------
  Dim bSkipS_GUID As Boolean
  Dim i, j As Integer
  Dim iFieldType As Integer
  Dim sField, sBaseDbTable As String
  Dim sIndexedFields As String = ""
  '-------------------------------------------------------------------------------
  sIndexedFieldsTypes_out = ""
  If sDbTable = "" Then Return ""

  sBaseDbTable = CDb.GetBaseDbTable(sDbTable, "", "")

  ' Queries and unresolved names report no indexed fields.
  If sBaseDbTable Like "qdf*" Or sBaseDbTable = "" Then Return ""

  CDb.Cat.Tables.Refresh()
  ' The index collection is refreshed so that indexes created by SQL statements since the last
  ' read are listed.
  CDb.Cat.Tables(sBaseDbTable).Indexes.Refresh()

  '-----------------------------------------------------------------------------------
  For i = 0 To CDb.Cat.Tables(sBaseDbTable).Indexes.Count - 1
    ' With bOnlyUnique set, only unique indexes are scanned; otherwise all of them are.
    If CDb.Cat.Tables(sBaseDbTable).Indexes(i).Unique Or Not bOnlyUnique Then
      For j = 0 To CDb.Cat.Tables(sBaseDbTable).Indexes(i).Columns.Count - 1
        sField = CDb.Cat.Tables(sBaseDbTable).Indexes(i).Columns(j).Name

        ' bSkipS_GUID being True is what lets a field through: s_GUID passes only when
        ' bIgnoreS_GUID is False, and every other field always passes.
        If sField = "s_GUID" Then
          bSkipS_GUID = Not (bIgnoreS_GUID)
        Else
          bSkipS_GUID = True
        End If

        If bSkipS_GUID Then
          iFieldType = CDb.Cat.Tables(sBaseDbTable).Columns(sField).Type

          If (CDb.Cat.Tables(sBaseDbTable).Indexes(i).Unique Or Not bOnlyUnique) Then
            ' The ID check is case-insensitive.
            If (bIgnoreID And UCase(sField) = "ID") Then
              Debug.Assert(True)
            Else
              ' A field is added once per index column it appears in, so ID in both a primary key
              ' and another unique index yields "ID ID".
              sIndexedFields = sIndexedFields & IIf(sIndexedFields > "", sDelim, "") & sField
              ' Types are the ADOX numeric codes, in the same order as the field names.
              sIndexedFieldsTypes_out = sIndexedFieldsTypes_out & IIf(sIndexedFieldsTypes_out > "", sDelim, "") & iFieldType
            End If
          End If
        End If
      Next
    End If
  Next
  '-----------------------------------------------------------------------------------

  sIndexedFields = Trim(sIndexedFields)
  Return sIndexedFields
End Function

'==============================================================================
Public Sub SetFieldNullable( _
 ByVal sBaseDbTable As String _
,ByVal sField As String _
,ByVal bValue As Boolean _
)
'==============================================================================
  If sBaseDbTable = "" Or sField = "" Then Exit Sub

  ' Text column definitions are widened to 255: "nvarchar(50)" becomes "nvarchar(255)".
  Dim iFieldSize As Integer = 255
  Dim sSql, sFieldType, sFieldDefinition As String

  ' Configurations other than MS SQL change nullability through DAO instead of ALTER TABLE.
  If Not g_oConfig.MsSqlCurrent Then
    SetFieldNullableByDAO(sBaseDbTable, sField, bValue, False)
    Exit Sub
  End If

  sFieldType = CDb.GetFieldType2(sBaseDbTable, sField, -1, True)
  sFieldDefinition = GetFieldDefinition(CDb.DBMS, sField, sFieldType, True, sBaseDbTable, False, 0)

  If StringFieldType(sFieldType) Then
    sFieldDefinition = ReplacePattern(sFieldDefinition, True, "(*)", "(" & iFieldSize & ")", 0, -1)
  End If

  ' For example: "ALTER TABLE tblA ALTER COLUMN Name nvarchar(255) NULL"; table and column names
  ' are not bracketed here.
  sSql = "ALTER TABLE " & sBaseDbTable & " ALTER COLUMN " & sField & " " & sFieldDefinition & _
         IIf(bValue, " NULL", " NOT NULL")
  ExecSqlQuery(sSql, Nothing, Nothing, 0, False, "", False, "", False, False, False, "", "", False)
End Sub

' ==============================================================================
Public Sub CreateUniqueIndex( _
 ByVal sBaseDbTable As String _
,ByVal sFields As String _
)
' ==============================================================================
  On Error GoTo L0
  Dim i As Integer
  Dim aFields() As String
  Dim sField, sFieldType, sSql, sIndexName, sDelim As String

  If sBaseDbTable = "" Or sFields = "" Then Exit Sub

  sDelim = GetDelim(sFields, "~")
  aFields = Split(sFields, sDelim)
  For i = 0 To UBound(aFields)
    sField = aFields(i)

    If sField > "" Then
      sFieldType = CDb.GetFieldType(sBaseDbTable, sField)

      '--- разрешаем хранение NULL
      SetFieldNullable(sBaseDbTable, sField, True)

      If StringFieldType(sFieldType) Then
        sSql = "UPDATE " & Brackets(sBaseDbTable) & " SET " & Brackets(sField) & " = NULL " & _
               "WHERE " & Brackets(sField) & " = ''"

        ExecSqlQuery(sSql)
      End If
    End If
  Next

  ' With fields "a~b" the index is named "a_b" and covers columns "(a, b)".
  sIndexName = Replace(sFields, sDelim, "_")
  sSql = "CREATE UNIQUE INDEX " & sIndexName & " ON " & sBaseDbTable & " (" & Replace(sFields, sDelim, ", ") & ")"
  If NOT g_oConfig.MsSqlCurrent Then
    ' WITH IGNORE NULL is Jet syntax that leaves rows with NULL keys out of the index, so it is
    ' added only when the database is not MS SQL.
    sSql = sSql & " WITH IGNORE NULL"
  End If

  ExecSqlQuery(sSql)

  Exit Sub
L0:
  ' Any error is rethrown with its description; nullability changes and updates already run are
  ' not undone.
  Throw New Exception("ОШИБКА MAdox.CreateUniqueIndex: " & Err.Description)
End Sub

'==============================================================================
Public Sub DeleteIndex( _
 ByVal sDbTable As String _
,ByVal sField As String _
)
'==============================================================================
  On Error GoTo L0
  Dim bIsUnique As Boolean
  Dim i, j As Integer
  Dim oIndex As Object
  Dim sFieldName As String = ""
  If sDbTable = "" Or sField = "" Then Exit Sub

  CDb.Cat.Tables.Refresh()

  With CDb.Cat.Tables(sDbTable)
    .Indexes.Refresh()

    ' Walking indexes from the end keeps deleting position i from shifting the indexes still to be
    ' visited.
    For i = .Indexes.Count - 1 To 0 Step -1
      oIndex = .Indexes(i)

      For j = oIndex.Columns.Count - 1 To 0 Step -1
        With oIndex.Columns(j)
          If .Name = sField Then
            sFieldName = oIndex.Name
            bIsUnique = oIndex.Unique
            ' Any index containing the field is deleted, including multi-column ones; Exit For
            ' stops reading the columns of the deleted index.
            CDb.Cat.Tables(sDbTable).Indexes.Delete(i)
            Exit For
          End If
        End With
      Next
    Next
  End With

  ' sFieldName only flags that something was deleted; the column is then made NOT NULL again.
  If sFieldName > "" Then
    SetFieldNullable(sDbTable, sField, False)
  End If

  oIndex = Nothing

  Exit Sub

L0:
  Throw New Exception("ОШИБКА MAdox.DeleteIndex: " & Err.Description)
End Sub

'==============================================================================
' Возвращаем наличие индекса по полю:
'            False - индекс отсутствует
'            True - индекс есть
Public Function FieldHasIndex( _
 ByVal sDbTable As String _
,ByVal sField As String _
,Optional ByVal bUnique As Boolean = True _
) _
 As Boolean
'==============================================================================
  On Error Resume Next
  Dim i, j As Integer
  Dim sBaseDbTable As String

  If sDbTable = "" Or sField = "" Then Return False

  sBaseDbTable = CDb.GetBaseDbTable(sDbTable)

  ' Queries and unresolved names count as having no index.
  If sBaseDbTable Like "qdf*" Or sBaseDbTable = "" Then Return False

  CDb.Cat.Tables.Refresh()

  With CDb.Cat.Tables(sBaseDbTable)
    .Indexes.Refresh()

    For i = .Indexes.Count - 1 To 0 Step -1
      With .Indexes(i)
        For j = .Columns.Count - 1 To 0 Step -1
          If .Columns(j).Name = sField Then
            With CDb.Cat.Tables(sBaseDbTable).Indexes(i)
              ' With bUnique True only a unique index counts; with False any index on the field
              ' does.
              If (.Unique Or Not bUnique) Then
                FieldHasIndex = True
                Exit Function
              End If
            End With
            ' A non-unique index containing the field moves the search on to the next index.
            Exit For
          End If
        Next
      End With
    Next
  End With

End Function

'==============================================================================
Public Sub DeleteIndexes( _
 ByVal sDbTable As String _
,ByVal sField As String _
)
'==============================================================================
  On Error Resume Next
  ' Same deletion as DeleteIndex, but errors are swallowed and nullability is left unchanged.
  Dim bIsUnique As Boolean
  Dim i, j As Integer
  Dim oIndex As Object

  If sDbTable = "" Or sField = "" Then Exit Sub

  CDb.Cat.Tables.Refresh()

  With CDb.Cat.Tables(sDbTable)
    .Indexes.Refresh()

    For i = .Indexes.Count - 1 To 0 Step -1
      oIndex = .Indexes(i)

      For j = oIndex.Columns.Count - 1 To 0 Step -1
        With oIndex.Columns(j)
          If .Name = sField Then
            bIsUnique = oIndex.Unique
            CDb.Cat.Tables(sDbTable).Indexes.Delete(i)

            Exit For
          End If
        End With
      Next

    Next
  End With
End Sub

' ==============================================================================
Public Function GetFieldNullable( _
 ByVal sBaseDbTable As String _
,ByVal sField As String _
) _
 As Boolean
' ==============================================================================
  '-------------------------------------------------------------------------------
  On Error Resume Next
  Dim sSql As String
  '-------------------------------------------------------------------------------

  If sBaseDbTable = "" Or sField = "" Then
    ' Empty arguments give False.
    Debug.Assert(False)
    Return False
  End If

  If CDb.AccessCurrent Then
    '--- Access ---
    GetFieldNullable = CDb.Cat.Tables(sBaseDbTable).Columns(sField).Properties("Nullable").Value
    Debug.Assert(Err.Number = 0)
  Else
    '--- SQL ---
    sSql = "SELECT IS_NULLABLE FROM INFORMATION_SCHEMA.COLUMNS" & _
           " WHERE TABLE_NAME = " & Quotes(sBaseDbTable) & _
           " AND COLUMN_NAME = " & Quotes(sField)
    ' IS_NULLABLE holds "YES" or "NO"; CBoolPS turns the returned value into the Boolean. The
    ' match is by table and column name only.
    GetFieldNullable = CBoolPS(ExecSqlQuery(sSql))
  End If

End Function

End Module
