''' <summary>
''' Changes Access schema objects through late-bound DAO 3.6: a field's ordinal position, a saved
''' query's SQL, and whether a field accepts Null. Each routine creates its own DBEngine, opens the
''' database in Workspaces(0), makes its change, then closes the database and the workspace. The
''' view and nullability routines take the database name and password from CDb, while the ordinal
''' routine is given a path and password. Errors are handled differently in each: the ordinal
''' routine ignores them, the view routine reports them and returns False, and the nullability
''' routine lets them propagate.
''' </summary>
Public Module MDao
Public Sub SetFieldOrdinalPositionByDAO(sBaseDbTable As String, sField As String, iOrdinalPosition As Integer,
  sAccessDb As String, Optional sDbPassword As String = "")

    Dim oDb As Object ' DAO.Database
    Dim oDbEngine As Object ' DAO.DBEngine
    Dim oRecordset As Object ' DAO.Field

    ' With Resume Next, a failed open or a missing table or field is ignored silently, and the
    ' later lines run against Nothing.
    On Error Resume Next

    If sBaseDbTable = "" Or sField = "" Then Exit Sub
    oDbEngine = CreateObject("DAO.DBEngine.36")
    oDb = oDbEngine.Workspaces(0).OpenDatabase(sAccessDb, False, False, ";pwd=" & sDbPassword)

    ' Ordinal Position
   oRecordset = oDb.TableDefs(sBaseDbTable).Fields(sField)
    ' The position is written only when it differs from the current value.
    If oRecordset.OrdinalPosition <> iOrdinalPosition Then
      oRecordset.OrdinalPosition = iOrdinalPosition
    End If

    oDb.Close()
    oDbEngine.Workspaces(0).Close()
    oDbEngine = Nothing
    oDb = Nothing
    oRecordset = Nothing
End Sub

''' <summary>
''' Set view Sql by Dao
''' </summary>
''' <param name="sView">Name of View</param>
''' <param name="sNewSql">Sql statement</param>
Public Function SetViewSqlByDao(sView As String, sNewSql As String) As Boolean
Dim oDb As Object ' DAO.Database
Dim oDbEngine As Object ' DAO.DBEngine
Dim oRecordset As Object ' DAO.QueryDef
Dim sSql As String

    On Error GoTo ErrorHandler
    ' When the configuration is set to SQL Server, the function exits at once and returns False.
    If MApp.g_oConfig.MsSqlCurrent Then Exit Function
    oDbEngine = CreateObject("DAO.DBEngine.36")
    oDb = oDbEngine.Workspaces(0).OpenDatabase(CDb.DbName, False, False, ";pwd=" & CDb.DbPassword)

    sSql = sNewSql
    ' Line breaks become spaces and any leading CREATE VIEW or CREATE TABLE is removed before the
    ' text is stored in QueryDef.SQL.
    sSql = IxbeVex.MStrings.ReplaceCRs(sSql, " ", True)
    sSql = IxbeVex.MStrings.RemoveAllStartSubstrs(sSql, False, "CREATE VIEW ", "CREATE TABLE ")
    oRecordset = oDb.QueryDefs(sView)
    oRecordset.SQL = sSql
    oDb.QueryDefs.Refresh()
    oDb.Close()
    oDbEngine.Workspaces(0).Close()
   oRecordset = Nothing
   oDbEngine = Nothing
   oDb = Nothing
   oDbEngine = Nothing
    SetViewSqlByDao = True
    Exit Function

ErrorHandler:
    MMisc.ErrorHandler("SetViewSqlByDao", "", "", 0, "")
    ' GoTo -1 clears the active error so that Resume Next applies to the cleanup, where the
    ' database may never have opened.
    On Error GoTo -1
    On Error Resume Next
    oDb.Close()
    oDbEngine.Workspaces(0).Close()
  Exit Function

End Function

''''' <summary>
''''' Must be in app. project because it calls function GetFieldType which does not exist in framework
''''' </summary>
Public Sub SetFieldNullableByDAO(sBaseDbTable As String, sField As String,
  bValue As Boolean, Optional bCreateUniqueIndex As Boolean = False)
  ' must use DAO because ADO doesn't have immediate update of TableDef, may not have to close DaoTableDef, 2. jan. 2006

  Dim oDb As Object ' DAO.Database
  Dim oDbEngine As Object  ' DAO.DBEngine
  Dim oRecordset As Object ' DAO.Field
  Dim sFieldType As String
  Dim sSql As String

  If sBaseDbTable = "" Or sField = "" Then Exit Sub

  oDbEngine = CreateObject("DAO.DBEngine.36")
  oDb = oDbEngine.Workspaces(0).OpenDatabase(CDb.DbName, False, False, ";pwd=" & CDb.DbPassword)
  oRecordset = oDb.TableDefs(sBaseDbTable).Fields(sField)

  ' True makes the field optional and turns empty strings into Null, so a row holding '' ends up
  ' holding NULL.
  If bValue Then

    ' Required, Allow Zero Length, Default Value
    oRecordset.Required = False
    oRecordset.DefaultValue = ""

    sFieldType = CDb.GetFieldType(sBaseDbTable, sField, True, False)

    ' Update Null to Vbnullstring
    If IxbeVex.MDatasets.StringFieldType(sFieldType) Then

      oRecordset.AllowZeroLength = True
      sSql = "UPDATE " & IxbeVex.MStrings.Brackets(sBaseDbTable, "[", "]") & " SET " & IxbeVex.MStrings.Brackets(sField, "[", "]") & " = NULL" & " WHERE " & IxbeVex.MStrings.Brackets(sField, "[", "]") & " = ''"
      oDb.Execute(sSql)

    End If

    If (bCreateUniqueIndex = True) Then
      ' WITH IGNORE NULL leaves Null rows out of the index, so many Nulls do not break uniqueness.
      sSql = "CREATE UNIQUE INDEX " & IxbeVex.MStrings.Brackets(sField, "[", "]") & " ON " & IxbeVex.MStrings.Brackets(sBaseDbTable, "[", "]") & " " & _
           "(" & IxbeVex.MStrings.Brackets(sField, "[", "]") & ") " & "WITH IGNORE NULL"
      Try
        oDb.Execute(sSql)
      Catch
        oDb.Close()
        oDbEngine.Workspaces(0).Close()
        Throw
      End Try
    End If

  Else

    ' Null rows are filled with '' first, so none remain once Required is set to True below.
    oRecordset.AllowZeroLength = True
    sSql = "UPDATE " & IxbeVex.MStrings.Brackets(sBaseDbTable, "[", "]") & " SET " & IxbeVex.MStrings.Brackets(sField, "[", "]") & " = ''" & " WHERE " & IxbeVex.MStrings.Brackets(sField, "[", "]") & " IS NULL"
    oDb.Execute(sSql)

    oRecordset.DefaultValue = """"""
    oRecordset.Required = True

  End If

  oDb.Close()
  oDbEngine.Workspaces(0).Close()

  oDbEngine = Nothing
  oDb = Nothing
  oRecordset = Nothing
  oDbEngine = Nothing

End Sub

End Module
