Option Explicit On
Option Compare Binary

Imports PS = IxbeVex
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Web


''' <summary>
''' Fills values in the first row of a form's DataSet from other tables. FillNamesakeFieldsInForm
''' finds the lookup record chosen through one column. It then copies that record's values into form
''' columns whose captions match lookup columns. FillCalcFieldsFutureValues handles tables whose
''' names start with "qdf": for each calculated column it reads the column's source from the view's
''' SQL, queries that source and writes the value it gets back. Both functions change dsTo in place,
''' only ever touch Rows(0) of Tables(0), return the same DataSet and report how many cells they
''' wrote through iFilledCount_out.
''' </summary>
Public Module MNamesakeFields

	''' <summary>
	''' Expects Tables(0) to hold at least one row and sChoosenField to name one of its columns; an
	''' empty sChoosenField returns the DataSet untouched with a count of 0.
	''' </summary>
	Public Function FillNamesakeFieldsInForm(ByRef dsTo As DataSet, ByVal sChoosenField As String, ByVal sChoosenValue As String, ByRef iFilledCount_out As Integer) As DataSet
		On Error GoTo 0
		iFilledCount_out = 0
		If sChoosenField = "" Then Return dsTo
		Dim sarrValue() As String
		Dim bReadOnly_Wrong, bCalcField As Boolean, drFound As DataRow = Nothing
		Dim dcChanged As DataColumn, dtLookupsTable As DataTable, dtTo As DataTable
		Dim iField, iFilledToCount As Integer, oDb, oForm As Object
		Dim sDbColumn, sFieldName, sToDbTable, sName, sValue, sDbType, sLookupsTable As String
		Dim sLookupsTableField, sSql, sFromDbTable As String
		Dim sEnumName As String = ""

		dtTo = dsTo.Tables(0)
		sToDbTable = dtTo.TableName
		dcChanged = dtTo.Columns(sChoosenField)
		' A value containing "|" is split, and the part of its first segment after the colon
		' becomes the lookup key.
		If PS.MStrings.Contains(sChoosenValue, "|", False, 0) Then
			sValue = sChoosenValue
			sarrValue = Split(sChoosenValue, "|")
			sChoosenValue = PS.MStrings.AfterColon(sarrValue(0))
			sFieldName = PS.MStrings.BeforeColon(sarrValue(0))
		End If

		sLookupsTable = PS.MArraysAndCollections.ReadExtendedProperty(dcChanged, "LookupsTable", False)
		sLookupsTableField = PS.MArraysAndCollections.ReadExtendedProperty(dcChanged, "LookupsTableField", False)
		' The lookup source comes from the changed column's LookupsTable and LookupsTableField
		' extended properties; without LookupsTable nothing is filled.
		If sLookupsTable > "" Then
			' When no key field is given, the lookup table's first field is used; the type used
			' for quoting the key comes from that call or, if still empty, from GetFieldType.
			If sLookupsTableField = "" Then sLookupsTableField = CDb.GetFirstFieldInDbTable(sLookupsTable, sEnumName)
			If sEnumName = "" Then sEnumName = CDb.GetFieldType(sLookupsTable, sLookupsTableField, False, False)
			sSql = "SELECT * FROM " & sLookupsTable & " WHERE " & sLookupsTableField & " = " & MDatasets.Surround(sChoosenValue, sEnumName, "NULL", True, True, "'", "", False)
			dtLookupsTable = MDatasets.GetDataTableBySql(sSql, Nothing, Nothing, False, True, False, Nothing, "", "", "", 0)
			sFromDbTable = dtLookupsTable.TableName

			' Only the first returned row is used; if the query fails or returns nothing, drFound
			' stays Nothing and no column is touched.
			If PS.MDatasets.DataTableIsOpen(dtLookupsTable, True, False, 0) Then
				iFilledToCount = dtLookupsTable.Rows.Count
				If iFilledToCount > 0 Then
					drFound = dtLookupsTable.Rows(0)
				End If
			End If

			If Not drFound Is Nothing Then
				For iField = 0 To dtTo.Columns.Count - 1
					sDbColumn = "" : sName = "" : sValue = ""
					oDb = Nothing : oForm = Nothing
					bReadOnly_Wrong = False

					sDbColumn = dtTo.Columns(iField).ColumnName
					sName = dtTo.Columns(sDbColumn).Caption
					If sName = "Цена" Then
						Debug.Assert(True)
					End If
					' Columns matching any of these patterns are never overwritten from the lookup
					' record.
					If PS.MStrings.LikesAny(sDbColumn, True, "ID", "AddTime", "Favorites", "Dead", "Quantity", "Ordinal") Then
						Debug.Assert(True)
						Continue For
					End If

					If PS.MDatasets.IsCalcField(sDbColumn) Then
						bCalcField = True
					Else
						' Matching is by caption: the form column's caption is looked up among the
						' lookup table's columns, giving the source column name.
						sValue = PS.MDatasets.GetFieldByCaptionInDataTable(dtLookupsTable, sName)
						If sValue > "" Then
							oDb = dtTo.Rows(0)(sDbColumn)
							oForm = drFound(sValue)
							' A target that is null, "", "0", "0,00" or "0.00" counts as empty and
							' is filled; otherwise it is overwritten only when the "=" comparison
							' fails. For example, form 5 and lookup 7 gives 7 and adds 1 to the
							' count, while 7 and 7 leaves the cell alone.
							If IsDBNull(oDb) Then
								bReadOnly_Wrong = True
							ElseIf CStr(oDb) = "" Or CStr(oDb) = "0" Or CStr(oDb) Like "0[,.]00" Then
								bReadOnly_Wrong = True
							Else
								sDbType = dtTo.Columns(sDbColumn).DataType.Name
								If PS.MNumbers.CompareTwoValues(oDb, oForm, "=", sDbType, False, Nothing) Then
									bReadOnly_Wrong = False
								Else
									bReadOnly_Wrong = True
								End If
							End If

							If bReadOnly_Wrong Then
								dtTo.Rows(0).Item(sDbColumn) = oForm
								iFilledCount_out += 1
							End If
						End If
					End If
				Next
			End If
		Else
			Debug.Assert(True)
		End If

		If bCalcField Then
		End If
		Return dsTo
	End Function

	''' <summary>
	''' Only tables named "qdf*" are processed; any other name returns at once with a count of 0.
	''' </summary>
	Public Function FillCalcFieldsFutureValues(ByRef dsTo As DataSet, ByRef iFilledCount_out As Integer) As DataSet
		iFilledCount_out = 0
		Dim dtView As DataTable = Nothing
		Dim iField As Integer, oValue As Object
		Dim sDbColumn, sSql, sToDbTable As String
		Dim sFieldGetFrom As String = ""
		Dim sFieldGetBy As String = ""
		Dim sFieldRefersTo As String = ""
		Dim sFieldRetriveId As String = ""
		Dim sPrevView As String = ""

		Dim dtTo As DataTable = dsTo.Tables(0)
		sToDbTable = dtTo.TableName
		If Not sToDbTable Like "qdf*" Then Return dsTo
		Dim sView As String = CDb.GetViewSql(sToDbTable, True, "")

		For iField = 0 To dtTo.Columns.Count - 1
			sDbColumn = "" : oValue = Nothing

			sDbColumn = dtTo.Columns(iField).ColumnName
			If PS.MDatasets.IsCalcField(sDbColumn) Then
				' The column's source table, fetched field, referring column and key field are
				' read from the view SQL, and all four must be non-empty.
				PS.MSql.ParseOtherTableFieldInfo(sToDbTable, sView, sDbColumn, sFieldGetFrom, sFieldGetBy, sFieldRefersTo, sFieldRetriveId)
				If sFieldGetFrom > "" And sFieldGetBy > "" And sFieldRefersTo > "" And sFieldRetriveId > "" Then
					' The referring column's value in row 0 is the key; an empty key skips the
					' column.
					Dim sFieldRefersToValue As String = PS.MNumbers.GetValid(dtTo.Rows(0)(sFieldRefersTo), "", False)
					If sFieldRefersToValue > "" Then
						Dim sDbType As String = dtTo.Columns(sFieldRefersTo).DataType.Name
						sSql = "SELECT * FROM " & sFieldGetFrom & " WHERE " & sFieldRetriveId & " = " & MDatasets.Surround(sFieldRefersToValue, sDbType, "NULL", True, True, "'", "", False)
						' Calculated columns that build the same query in a row reuse the cached
						' dtView; sPrevView is updated only after the table opened.
						If sSql <> sPrevView Then
							dtView = MDatasets.GetDataTableBySql(sSql, Nothing, Nothing, False, False, False, Nothing, "", "", "", 0)
						End If
						If PS.MDatasets.DataTableIsOpen(dtView, True, False, 0) Then
							If PS.MDatasets.FieldExistsInDataTable(dtView, sFieldGetBy, "", "") Then
								oValue = PS.MDatasets.GetFieldValue(dtView, sFieldGetBy, -1, "", "", False, Nothing, False, False, "", False, "", False, -1)
								' Empty results are not written or counted.
								If CStr(oValue) > "" Then
									dtTo.Rows(0)(sDbColumn) = oValue
									iFilledCount_out += 1
								End If
							End If
							sPrevView = sSql
						End If
					End If
				End If
			End If
		Next

		Return dsTo
	End Function

End Module
