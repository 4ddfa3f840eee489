Option Explicit On
Option Compare Binary

Imports PS = IxbeVex
Imports System.Data.OleDb
Imports System.Web


''' <summary>
''' Reads, stores and applies permission settings keyed by a user ID or role. The field rules are
''' named "&lt;key&gt;.FieldsPermissions" and the record rules "&lt;key&gt;.RecordsPermissions".
''' Each is a "~"-separated list of "|"-separated entries that start with a table name.
''' GetFormPermissions gathers users, roles, both rule sets and the table list into one DataSet for
''' editing, and UpdatePermissions writes the two settings back under a user ID.
''' ApplyFieldsPermissions removes or locks result columns, GetRecordsPermissionsOnView turns record
''' "NO" rules into a WHERE fragment, and CanEditRecord judges one row. In each case the rules of
''' the table itself are checked before those of its base table.
''' </summary>
Public Module MPermissions

	''' <summary>
	''' Returns Users, optional Roles, FieldsPermissions (Table Field Permission),
	''' RecordsPermissions (Table Field Op Value Permission) and the database table list; under On
	''' Error Resume Next a failing step is skipped and a partial DataSet comes back.
	''' </summary>
	Public Function GetFormPermissions(ByVal sUserIdOrRole As String) As DataSet
		On Error Resume Next
		Dim bPermissionsByRoles As Boolean, dr As DataRow, dsResult As DataSet
		Dim dtFieldsPermissions As DataTable, dtRecordsPermissions As DataTable, dtRoles As DataTable
		Dim dtTableList As DataTable, dtUsers As DataTable, iReadFromSetting As Integer
		Dim sFieldsPermissions, sRecordsPermissions, sRoles As String
		Dim sUser As String = ""

		Dim sSQL As String = "SELECT * FROM tblUsers ORDER BY ID"
		dsResult = MDatasets.GetDataSetBySql(sSQL, Nothing, Nothing, False, False, False, Nothing, "Users", "", False, "", False, True)
		dtUsers = dsResult.Tables("Users")
		Debug.Assert(dtUsers.Rows.Count >= 0)
		' The session flag selects the key: in role mode sUserIdOrRole is matched against
		' UserRole; otherwise it is matched against ID, and the user's name and ID are stored as
		' the SettingsUser and SettingsUserID extended properties.
		bPermissionsByRoles = CBool(HttpContext.Current.Session("PermissionsByRoles"))
		If bPermissionsByRoles Then
			sRoles = CDb.GetRoles(True, False, "~")
			dtRoles = PS.MDatasets.GetDataTableByFullString(sRoles, "~", "|", "Role", "Roles", Nothing)
			dsResult.Tables.Add(dtRoles)
			dr = PS.MDatasets.MyFind(dtUsers, "UserRole", sUserIdOrRole, "", Nothing, -1, False)
			If Not dr Is Nothing Then
				sUser = dr("UserRole").ToString
			End If

		Else
			dr = PS.MDatasets.FindInDataTable(dtUsers, "ID", sUserIdOrRole)
			If Not dr Is Nothing Then
				sUser = dr("UserName").ToString
				iReadFromSetting = CInt(dr("ID").ToString)
			End If
			PS.MArraysAndCollections.WriteExtendedProperty(dsResult, "SettingsUser", sUser, False)
			PS.MArraysAndCollections.WriteExtendedProperty(dsResult, "SettingsUserID", CStr(iReadFromSetting), False)
		End If

		' The key is the role text or the numeric ID, e.g. role "Manager" gives
		' "Manager.FieldsPermissions", ID 12 gives "12.FieldsPermissions", and an unfound user
		' leaves the ID at 0 and gives "0.FieldsPermissions".
		Dim sSetting As String = IIf(bPermissionsByRoles, sUserIdOrRole, CStr(iReadFromSetting)) & ".FieldsPermissions"
		sFieldsPermissions = CDb.ReadDbSetting(sSetting, "", Nothing, Nothing, False, False, False)
		dtFieldsPermissions = PS.MDatasets.BuildDataTableByFullString(sFieldsPermissions, "~", "|", "FieldsPermissions", "Table Field Permission")
		dsResult.Tables.Add(dtFieldsPermissions)

		sSetting = IIf(bPermissionsByRoles, sUserIdOrRole, CStr(iReadFromSetting)) & ".RecordsPermissions"
		sRecordsPermissions = CDb.ReadDbSetting(sSetting, "", Nothing, Nothing, False, False, False)
		dtRecordsPermissions = PS.MDatasets.BuildDataTableByFullString(sRecordsPermissions, "~", "|", "RecordsPermissions", "Table Field Op Value Permission")
		dsResult.Tables.Add(dtRecordsPermissions)

		dtTableList = CDb.GetDbTables(True, True, 0, "tblSettings", "~*", "Tmp_*", False, True)
		dsResult.Tables.Add(dtTableList)

		Return dsResult
	End Function

	''' <summary>
	''' Reports its outcome as a status string instead of raising. A caller key of "0" is refused,
	''' the user name is resolved to an ID, and both settings are written under that ID; any runtime
	''' error jumps to ErrHandler and comes back as an error text holding Err.Description.
	''' </summary>
	Public Function UpdatePermissions(ByVal sUserIdOrRole As String, ByVal sUserName As String, ByVal sFieldsPermissions As String, ByVal sRecordsPermissions As String) As String
		On Error GoTo ErrHandler
		Dim iUserID, iWriteToSetting, iAffected As Integer
		Dim sSetting As String

		If sUserIdOrRole = "0" Then Return "ОШИБКА: Данную операцию может выполнять только администратор."
		If sUserName = "" Then Return "ОШИБКА: Не задан пользователь."
		iUserID = CDb.GetUserIdByUserName(sUserName)
		If iUserID = 0 Then Return "ОШИБКА: Пользователь " & PS.MStrings.Quotes(sUserName, "'", False, True, "", False) & " не найден."

		iWriteToSetting = iUserID
		sSetting = CStr(iWriteToSetting) & ".FieldsPermissions"
		CDb.WriteDbSetting(sSetting, sFieldsPermissions, "", iAffected)
		' Zero affected rows counts as failure only when a non-empty value was to be saved.
		If iAffected = 0 And sFieldsPermissions > "" Then Return "ОШИБКА: Настройки не сохранены."
		sSetting = CStr(iWriteToSetting) & ".RecordsPermissions"
		CDb.WriteDbSetting(sSetting, sRecordsPermissions, "", iAffected)
		If iAffected = 0 And sRecordsPermissions > "" Then Return "ОШИБКА: Настройки не сохранены."
		Return "Настройки успешно сохранены"
ErrHandler:
		Return "ОШИБКА: " & Err.Description
	End Function

	''' <summary>
	''' Removes columns marked NO and makes columns marked RO read-only. For "qdf*" tables without a
	''' given base table, the base is looked up, and rules for the table itself win over base-table
	''' rules.
	''' </summary>
	Public Sub ApplyFieldsPermissions(ByVal dtResult As DataTable, ByVal sUserIdOrRole As String, ByVal sDbTable As String, Optional ByVal sBaseDbTable As String = "")
		On Error Resume Next
		Dim iColumn As Integer
		Dim sFieldsPermissions, sFieldsWithNO, sFieldName As String
		Dim sSetting As String = ""
		sFieldsWithNO = ""

		sSetting = sUserIdOrRole & ".FieldsPermissions"
		sFieldsPermissions = CDb.ReadDbSetting(sSetting, "", Nothing, Nothing, False, False, False)
		If sFieldsPermissions > "" Then
			If sBaseDbTable = "" And sDbTable Like "qdf*" Then
				sBaseDbTable = CDb.GetBaseDbTable(sDbTable, "", "")
			End If

			' Clearing an identical base table avoids checking the same rules twice.
			If sBaseDbTable = sDbTable Then sBaseDbTable = ""
			' Walks backwards because columns are removed inside the loop; a forward index would
			' skip the column after each removal.
			For iColumn = dtResult.Columns.Count - 1 To 0 Step -1
				sFieldName = dtResult.Columns(iColumn).ColumnName
				' Prefixing "~" lets the first entry match the "*~Table|Field|..." pattern like
				' the rest. For example, with "tblA|Price|RO~tblA|Cost|NO", Cost is removed and
				' Price becomes read-only.
				If "~" & sFieldsPermissions Like "*~" & sDbTable & "|" & sFieldName & "|NO*" Then
					dtResult.Columns.Remove(sFieldName)
					sFieldsWithNO = CStr(IIf(sFieldsWithNO > "", sFieldsWithNO & "|", "") & sFieldName)
				ElseIf "~" & sFieldsPermissions Like "*~" & sDbTable & "|" & sFieldName & "|RO*" Then
					dtResult.Columns(iColumn).ReadOnly = True
				ElseIf "~" & sFieldsPermissions Like "*~" & sBaseDbTable & "|" & sFieldName & "|NO*" Then
					dtResult.Columns.Remove(sFieldName)
					sFieldsWithNO = CStr(IIf(sFieldsWithNO > "", sFieldsWithNO & "|", "") & sFieldName)
				ElseIf "~" & sFieldsPermissions Like "*~" & sBaseDbTable & "|" & sFieldName & "|RO*" Then
					dtResult.Columns(iColumn).ReadOnly = True
				End If
			Next
		End If
		' Removed column names, joined with "|", are published as FieldsWithNO; the property is
		' added even when no settings exist.
		dtResult.ExtendedProperties.Add("FieldsWithNO", sFieldsWithNO)
	End Sub

	''' <summary>
	''' Returns the raw record-rules setting, or whatever ReadDbSetting yields when none is stored.
	''' </summary>
	Public Function GetRecordsPermissions(ByVal sUserIdOrRole As String) As String
		Dim sSetting As String = sUserIdOrRole & ".RecordsPermissions"
		Return CDb.ReadDbSetting(sSetting, "", Nothing, Nothing, False, False, False)
	End Function

	''' <summary>
	''' Builds a WHERE fragment from rules whose fifth part is "NO". Each one adds "NOT
	''' &lt;expression&gt;" joined with " AND ", and a rule whose field, operator and value parts
	''' are all empty adds "0 = 1", which excludes every row. Base-table rules are used only when
	''' the table's own rules produced nothing, and "" is returned when nothing applies.
	''' </summary>
	Public Function GetRecordsPermissionsOnView(ByVal iUserID As String, ByVal sDbTable As String, ByVal sBaseDbTable As String) As String
		On Error Resume Next
		Dim sarrPermissions(), sarrSetting() As String, iPermission As Integer
		Dim sSetting, sField, sCriteriaAddFromPerm, sOp, sValue, sRecordsPermissions As String
		Dim sPermission As String
		sCriteriaAddFromPerm = ""

		sRecordsPermissions = GetRecordsPermissions(iUserID)
		If sRecordsPermissions > "" Then
			sarrPermissions = Split(sRecordsPermissions, "~")
			' The pre-check scans entries only when some entry for this table contains "NO" after
			' its name.
			If "~" & sRecordsPermissions Like "*~" & sDbTable & "|*NO*" Then
				For iPermission = 0 To UBound(sarrPermissions)
					sSetting = sarrPermissions(iPermission)
					sarrSetting = Split(sSetting, "|")
					Debug.Assert(UBound(sarrSetting) = 4)
					If sarrSetting(0) = sDbTable Then
						sField = sarrSetting(1)
						sOp = sarrSetting(2)
						sPermission = sarrSetting(3)
						sValue = sarrSetting(4)
						If sValue = "NO" Then
							If sField = "" And sOp = "" And sPermission = "" Then
								sCriteriaAddFromPerm &= IIf(sCriteriaAddFromPerm > "", " AND ", "") & "0 = 1"
							Else
								sCriteriaAddFromPerm &= IIf(sCriteriaAddFromPerm > "", " AND ", "") & "NOT " & MDatasets.GetOneExpForWhere("", sField, sOp, sPermission, "", sDbTable, True, False, "", False, False)
							End If
						End If
					End If
				Next
			End If

			' Base-table expressions are still built with sDbTable as the table argument.
			If sCriteriaAddFromPerm = "" Then
				If sBaseDbTable <> sDbTable And sBaseDbTable > "" Then
					For iPermission = 0 To UBound(sarrPermissions)
						sSetting = sarrPermissions(iPermission)
						sarrSetting = Split(sSetting, "|")
						Debug.Assert(UBound(sarrSetting) = 4)
						If sarrSetting(0) = sBaseDbTable Then
							sField = sarrSetting(1)
							sOp = sarrSetting(2)
							sPermission = sarrSetting(3)
							sValue = sarrSetting(4)
							If sValue = "NO" Then
								If sField = "" And sOp = "" And sPermission = "" Then
									sCriteriaAddFromPerm &= IIf(sCriteriaAddFromPerm > "", " AND ", "") & "0 = 1"
								Else
									sCriteriaAddFromPerm &= IIf(sCriteriaAddFromPerm > "", " AND ", "") & "NOT " & MDatasets.GetOneExpForWhere("", sField, sOp, sPermission, "", sDbTable, True, False, "", False, False)
								End If
							End If
						End If
					Next
				End If
			End If
		End If
		Return sCriteriaAddFromPerm
	End Function

	''' <summary>
	''' An empty rule set allows editing. Rules for sDbTable are tried first, and those of the
	''' BaseDbTable extended property only when the table has none. The first rule whose condition
	''' matches row iRow decides: RO or NO return False, and any other permission returns True. With
	''' no matching rule, the answer is True.
	''' </summary>
	Public Function CanEditRecord(ByVal sUserIdOrRole As String, ByVal dtResult As DataTable, ByVal sDbTable As String, Optional ByVal iRow As Integer = 0, Optional ByRef sRecordPermission_out As String = "") As Boolean
		On Error Resume Next
		Dim sarrPermissions(), sarrSetting() As String, iPermission As Integer, bHasRows As Boolean
		Dim sSetting, sField, sOp, sToValue, sConstValue, sPermission, sRecordsPermissions, sBaseDbTable, sToType, ToValue As String
		Dim bFound As Boolean

		sRecordsPermissions = GetRecordsPermissions(sUserIdOrRole)
		If sRecordsPermissions = "" Then Return True
		sarrPermissions = Split(sRecordsPermissions, "~")

		' The rules of the table itself count; only when it has none do those of its base table.
		sBaseDbTable = PS.MArraysAndCollections.ReadExtendedProperty(dtResult, "BaseDbTable", False)
		For Each sRulesTable As String In {sDbTable, sBaseDbTable}
			For iPermission = 0 To UBound(sarrPermissions)
				sSetting = sarrPermissions(iPermission)
				sarrSetting = Split(sSetting, "|")
				If sarrSetting(0) = sRulesTable Then
					bHasRows = True
					sField = sarrSetting(1)
					sOp = sarrSetting(2)
					sToValue = sarrSetting(3)
					sPermission = sarrSetting(4)
					' A value wholly in angles, such as "<Name>", is replaced by that session
					' constant when found; otherwise embedded "<CurrentUser>" bookmarks are
					' replaced by the current user constant, quoted by its type.
					If PS.MStrings.IsInAngles(sToValue, "<", ">", False) Then
						ToValue = PS.MStrings.RemoveAngles(sToValue, "<", ">")
						sConstValue = PS.MDb.GetGlobalConstantBySession(ToValue, "", bFound, "", "", Nothing, Nothing)
						If bFound Then
							sToValue = sConstValue
						End If
					ElseIf MSql.ContainsBookmarksInAngles(sToValue, "<", ">", False, True) Then
						sConstValue = PS.MDb.GetGlobalConstantBySession("CurrentUser", "", bFound, "", sToType, Nothing, Nothing)
						If bFound Then sToValue = Replace(sToValue, "<CurrentUser>", MDatasets.Surround(sConstValue, sToType, "NULL", True, True, "'", "", False))
					End If
					' An entry with empty field, operator and value plus NO blocks the whole table
					' before any row test.
					If sField = "" And sOp = "" And sToValue = "" And sPermission = "NO" Then
						sRecordPermission_out = sPermission
						Return False
					End If

					If MDatasets.RecordMeetParams(dtResult, sField, sOp, sToValue, "", True, iRow) Then
						sRecordPermission_out = sPermission
						If sPermission = "RO" Then
							Return False
						ElseIf sPermission = "NO" Then
							Return False
						Else
							Return True
						End If
					End If
				End If
			Next
			' bHasRows is set by any entry for the table even when none matched, so the base
			' table's rules are then skipped.
			If bHasRows Then Exit For
		Next
		Return True
	End Function

End Module
