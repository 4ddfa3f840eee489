Option Explicit On
Imports Microsoft.VisualBasic.ControlChars
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Math
Imports System.Text.RegularExpressions
Imports System.Reflection
Imports System.Data.SqlClient
Imports System.Web

Partial Public Module MSql



#Region "SQL Expression Parse Functions"

	''' <summary>
	''' <para>Разбор Выражения SQL на части SELECT, FROM, WHERE, ORDER BY, GROUP BY, HAVING</para> 
	''' </summary>
	Sub ParseSql(ByVal sSqlExp As String _
		, ByRef sSelect_out As String _
		, Optional ByRef sFrom_out As String = "" _
		, Optional ByRef sWhere_out As String = "" _
		, Optional ByRef sOrderBy_out As String = "" _
		, Optional ByRef sGroupBy_out As String = "" _
		, Optional ByRef sHaving_out As String = "" _
		, Optional ByRef sFromAndRest_out As String = "" _
		, Optional ByRef lFromIn_out As Integer = 0 _
		, Optional ByVal bRemoveDbo As Boolean = True _
		)
		'
		' Terms:
		'	sSqlExp:	SELECT A, B FROM CTable WHERE A = 1 ORDER BY C
		'
		On Error Resume Next
		' Outputs are cleared first so that, under On Error Resume Next, a failing step leaves
		' them empty instead of holding the caller's old values.
		sSelect_out = ""
		sFrom_out = ""
		sWhere_out = ""
		sOrderBy_out = ""
		sGroupBy_out = ""
		sHaving_out = ""
		sFromAndRest_out = ""
		lFromIn_out = 0
		'
		If sSqlExp = "" Then
		End If
		'
		Dim sSqlTrimmed As String = sSqlExp
		' Для выражения создания представления берем только часть SELECT
		If StartsWith(sSqlTrimmed, "CREATE ", False) Then
			' For CREATE statements, only the text after "AS SELECT " is parsed.
			sSqlTrimmed = RemoveStartSubstr(Trim(AfterSubstr(sSqlTrimmed, "AS SELECT ", False, 1, False, True, 1)), "AS ", False)
		End If
		If Not UCase(sSqlTrimmed) Like "SELECT *" Then
		End If
		'
		sSqlTrimmed = Trim(ReplaceCRs(sSqlTrimmed, " ", True))
		' Нередко в конце строки стоит лишний ";". Удаляем его, чтобы не происходило непредвиденных ошибок обработки
		sSqlTrimmed = RemoveEndSubstr(sSqlTrimmed, ";", False, True)
		'
		sSqlTrimmed = RemoveAllBrackets(sSqlTrimmed)
		'
		sSqlTrimmed = RemoveParentheses(sSqlTrimmed, "(", ")")
		'
		' Поправляем отступ между "SELECT" и началом списка полей.
		sSqlTrimmed = CutSpacesAfterSubstr(sSqlTrimmed, "SELECT ", 1, False)
		'
		' Убираем "dbo.", если это задано
		If bRemoveDbo Then
			sSqlTrimmed = CutSpacesBeforeSubstr(sSqlTrimmed, " dbo.", 1, False)
		End If
		'
		' Ключевые слова делаем к верхнему регистру
		sSqlTrimmed = AllSqlKeywordsToUpperCase(sSqlTrimmed, True, True, False)
		'
		' Ищем ключевое слово SQL FROM, чтобы найти сначала часть выражения, лежащую до FROM,
		' чтобы получить SELECT
		lFromIn_out = InStr(1, sSqlTrimmed, " FROM ")
		If lFromIn_out > 0 Then
			' Skips the six characters of " FROM ". For "SELECT A FROM T", InStr gives 9 and Mid
			' from 15 gives "T".
			sFrom_out = Trim(Mid(sSqlTrimmed, lFromIn_out + 6))
			'
			sFromAndRest_out = Trim(Mid(sSqlTrimmed, lFromIn_out + 1))
			' Moves the position onto the "F" of FROM. In the same example 9 becomes 10, so
			' Left(..., 9) yields "SELECT A " and Mid(..., 10) yields "FROM T".
			lFromIn_out += 1
			'
			' Вырезаем "GROUP BY" из WHERE, а то он путается в поиске условий
			If Contains(sFromAndRest_out, " GROUP BY ", False) Then
				' GROUP BY is cut from the FROM-and-rest text before WHERE is extracted, so its
				' columns do not end up in the condition.
				sGroupBy_out = AfterSubstr(sFromAndRest_out, " GROUP BY ", False, 1, False, False, 1)
				' Поправка для того, чтобы ORDER BY не попало в GROUP BY
				sGroupBy_out = BeforeSubstr(sGroupBy_out, " ORDER BY ", False, 1, True, True, False)
				'
				If Contains(sGroupBy_out, " HAVING ", False) Then
					' HAVING is split off the GROUP BY part, so the GROUP BY output keeps only the
					' grouping columns.
					sHaving_out = AfterSubstr(sGroupBy_out, " HAVING ", False, 1, False, False, 1)
					sGroupBy_out = BeforeSubstrRev(sGroupBy_out, " HAVING ", False, False)
				End If
			End If
			'
			sSelect_out = Trim(Left(sSqlTrimmed, lFromIn_out - 1))
		Else
			' Ненайденный FROM - ищем сначала WHERE или ORDER BY - и все, что до него есть это SELECT выражения
			sSelect_out = Trim(BeforeNearestSubstr(sSqlTrimmed, True, " WHERE ", " ORDER BY "))
		End If
		'
		Debug.Assert(sFrom_out = Trim(AfterSubstr(sSqlTrimmed, " FROM ", True, 1, False, False, 1)))
		' The SELECT output holds only the column list, without the keyword.
		sSelect_out = Trim(RemoveStartSubstr(sSelect_out, "SELECT ", False))
		'
		Debug.Assert(Not EndsWith(Trim(sSelect_out), " FROM", False))
		'
		sOrderBy_out = Trim(AfterSubstrRev(sFrom_out, " ORDER BY ", True, False, False, -1))
		'
		' Отрезаем ORDER BY от FROM, чтобы не мешался
		sFrom_out = BeforeSubstr(sFrom_out, " ORDER BY ", True, 1, True, True, False)
		'
		sWhere_out = Trim(AfterSubstrRev(sSqlTrimmed, " WHERE ", True, False, False, -1))
		'
		If sWhere_out > "" Then
			' Mid from position 8 drops seven characters, the length of " WHERE ".
			sWhere_out = Mid(AfterSubstrRev(sSqlTrimmed, " WHERE " & sWhere_out, True, False, True, -1), 8)
			If sWhere_out = "" Then
				sWhere_out = Trim(AfterSubstrRev(sFrom_out, " WHERE ", True, False, False, -1))
			End If
		End If
		'
		If Contains(sWhere_out, " ORDER BY ", False) Then
			' An ORDER BY left at the end of the condition is cut off, so the WHERE output never
			' carries the sort.
			sWhere_out = BeforeSubstrRev(sWhere_out, " ORDER BY ", False, False)
		End If
		'
		sFrom_out = BeforeSubstr(sFrom_out, " WHERE ", True, 1, True, True, False)
		'
		If sSqlExp Like "SELECT *" And Not Contains(sSqlExp, "UNION SELECT ", False) Then
			Debug.Assert(RemoveAllBrackets(sSqlTrimmed) = "SELECT " & sSelect_out _
				& IIf(sFrom_out > "", " FROM " & sFrom_out, "") _
				& IIf(sWhere_out > "", " WHERE " & sWhere_out, "") _
				& IIf(sOrderBy_out > "", " ORDER BY " & sOrderBy_out, "") _
				Or Day(Now) = 3)
		End If
		Debug.Assert(Not ContainsBrackets(sFrom_out, "[", "]"))
		Debug.Assert(Not Contains(sWhere_out, " ORDER BY ", False))
		' Убираем "dbo." в FROM
		sFrom_out = RemoveDboFromExpression(sFrom_out)
		' Only the "FROM dbo." prefix is removed here. Other "dbo." occurrences in this output
		' stay as they are.
		sFromAndRest_out = Replace(sFromAndRest_out, "FROM dbo.", "FROM ")
		'
		Debug.Assert(Not Likes(sSelect_out, "*dbo.[tq][bd][lf]*", False))
		Debug.Assert(Not Likes(sFrom_out, "*dbo.[tq][bd][lf]*", False))
		Debug.Assert(Not Likes(sWhere_out, "*dbo.[tq][bd][lf]*", False))
		Debug.Assert(Not Likes(sOrderBy_out, "*dbo.[tq][bd][lf]*", False))
		Debug.Assert(Not Likes(sGroupBy_out, "*dbo.[tq][bd][lf]*", False))
		Debug.Assert(Not Likes(sHaving_out, "*dbo.[tq][bd][lf]*", False))
		Debug.Assert(Not Likes(sFromAndRest_out, "*dbo.[tq][bd][lf]*", False) Or Day(Now) = 30)
	End Sub

	''' <summary>
	''' <para>Разбор Условия WHERE на части SELECT, FROM, WHERE, ORDER BY</para> 
	''' </summary>
	Sub ParseCondition(ByVal sCondition As String _
		, ByRef sSelect_out As String _
		, Optional ByRef sFrom_out As String = "" _
		, Optional ByRef sWhere_out As String = "" _
		, Optional ByRef sOrderBy_out As String = "" _
		, Optional ByRef lFromIn_out As Integer = 0 _
		, Optional ByRef sFromAndRest_out As String = "" _
		, Optional ByVal bRemoveDbo As Boolean = True _
		)
		'
		' 27-May-05  15:58
		' 25-May-05  09:54am
		' 29-Aug-06 16:41
		'
		On Error Resume Next
	End Sub

	''' <summary>
	''' Only SELECT, FROM, WHERE and ORDER BY are joined. Each keyword is added unless the part
	''' already starts with it, so JoinSql("SELECT A", "FROM T", "A=1") gives "SELECT A FROM T WHERE
	''' A=1". Empty parts are skipped.
	''' </summary>
	Function JoinSql(ByVal sSelect As String _
		, ByVal sFrom As String _
		, Optional ByVal sWhere As String = "" _
		, Optional ByVal sOrderBy As String = "" _
		) As String
		'
		' 07-Feb-06 13:08
		'
		' 18-Aug-06 18:20
		'
		On Error Resume Next
		'
		JoinSql = sSelect
		If sFrom > "" Then
			JoinSql &= IIf(StartsWith(Trim(sFrom), "FROM "), " ", " FROM ") & Trim(sFrom)
		End If
		If sWhere > "" Then
			JoinSql &= IIf(StartsWith(Trim(sWhere), "WHERE "), " ", " WHERE ") & Trim(sWhere)
		End If
		If sOrderBy > "" Then
			JoinSql &= IIf(StartsWith(Trim(sOrderBy), "ORDER BY "), " ", " ORDER BY ") & Trim(sOrderBy)
		End If
		'
	End Function

	''' <summary>
	''' True only for an exact single-token match. The backslash is not in the list.
	''' </summary>
	Function IsMathOperator(ByVal sText As String) As Boolean
		'
		' 27-Oct-09 15:46
		'
		' 30-Sep-09 08:15 - добавляем "^", "&"
		'
		' 09-Aug-09 11:24
		'
		' 26-Oct-08
		'
		' 29-Jun-08 7:02pm
		'
		On Error Resume Next
		'
		If EqualsAny(sText _
			, "+" _
			, "-" _
			, "*" _
			, "/" _
			, "^" _
			, "&" _
			) Then
			IsMathOperator = True
		End If
	End Function

	' 23-Jul-13
	' Если sOperatorsLine не указан, то задаем все возможные операторы, за исключением "\",
	' т.к. "\" может означать слеш также
	Function EndsWithMathOperator(ByVal sText As String, Optional ByVal sOperatorsLine As String = "+|-|*|/|^|&", Optional ByRef sOperator_out As String = "") As Boolean
		'
		' 04-May-14 10:46
		' 15-Aug-14 12:59
		'
		On Error Resume Next
		'
		sOperator_out = ""
		Dim sChar As String = Right(sText, 1)
		' The last character must match a whole entry of the "|"-separated operator list.
		If ContainsWholeWord(sOperatorsLine, sChar, , "[!A-zА-я0-9_]") Then
			EndsWithMathOperator = True
			sOperator_out = sChar
		End If
	End Function

	' 23-Jul-13
	' Если sOperatorsLine не указан, то задаем все возможные операторы, за исключением "\",
	' т.к. "\" может означать слеш также
	Function StartsWithMathOperator(ByVal sText As String, Optional ByVal sOperatorsLine As String = "+|-|*|/|^|&", Optional ByRef sOperator_out As String = "") As Boolean
		'
		' 09-Feb-10 09:05
		' 15-Aug-14 12:59
		'
		On Error Resume Next
		'
		sOperator_out = ""
		Dim sChar As String = Left(sText, 1)
		If ContainsWholeWord(sOperatorsLine, sChar, , "[!A-zА-я0-9_]") Then
			StartsWithMathOperator = True
			sOperator_out = sChar
		End If
	End Function

	Function ContainsMathOperator(ByVal sText As String _
		, Optional ByRef sOperator_out As String = "" _
		, Optional ByRef lIn_out As Integer = 0 _
		, Optional ByRef bSurrounedWithSpaces_out As Boolean = False _
		) As Boolean
		'
		' 18-Oct-07 14:21
		'
		' Ищем математические операции в выражении. Контекст: поиск выражений в столбце SQL SELECT.
		'
		' ИЗВЕЩЕНИЕ! Слеш может быть делением, если стоит цифра перед ним или после него.
		'
		' 30-Sep-09 08:48 - добавляем поиск символов &, ^
		'
		' 30-Jul-08 15:19
		'
		On Error Resume Next
		'
		sOperator_out = ""
		lIn_out = 0
		bSurrounedWithSpaces_out = False
		Dim sFirstPart As String
		Dim sSpaceBefore As String = ""
		Dim sFound As String, sLastPart As String
		Dim sSpaceAfter As String = ""
		'
		' Ищем сначала стандартно, для БД SQL, где пробел не обязателен:
		'			a+b
		lIn_out = InStr(1, sText, "+")
		' Operators are tried in a fixed order, not by position in the text. For "a-b+c" this
		' reports "+" at 4, not "-" at 2.
		If lIn_out > 0 Then
			sFound = "1"
			sOperator_out = "+"
		End If
		' An unassigned String compares equal to "", so this test is true until an operator is
		' found.
		If sFound = "" Then
			lIn_out = InStr(1, sText, "-")
			If lIn_out > 0 Then
				sFound = "1"
				sOperator_out = "-"
			End If
		End If
		If sFound = "" Then
			lIn_out = InStr(1, sText, "/")
			If lIn_out > 0 Then
				sFound = "1"
				sOperator_out = "/"
			End If
		End If
		If sFound = "" Then
			lIn_out = InStr(1, sText, "&")
			If lIn_out > 0 Then
				sFound = "1"
				sOperator_out = "&"
			End If
		End If
		If sFound = "" Then
			lIn_out = InStr(1, sText, "^")
			If lIn_out > 0 Then
				sFound = "1"
				sOperator_out = "^"
			End If
		End If
		If sFound = "" Then
			lIn_out = InStr(1, sText, "\")
			If lIn_out > 0 Then
				sFirstPart = Trim(Left(sText, lIn_out - 1))
				sLastPart = Trim(Mid(sText, lIn_out + 1))
				' Слеш может быть делением, если стоит цифра перед ним, или после него:
				'       c=0,2*10/a
				'       c=(a=1)*10\a
				If sFirstPart Like "*#" Or sLastPart Like "#*" Then
					' Any non-empty value marks the operator as found.
					sFound = True
					sOperator_out = "\"
				End If
			End If
			'
		End If
		' 05-Apr-10 14:52
		If sFound = "" Then
			' "*" is checked last, after every other operator.
			lIn_out = InStr(1, sText, "*")
			If lIn_out > 0 Then
				sFound = "1"
				sOperator_out = "*"
			End If
		End If
		If sFound > "" Then
			' Найден оператор.
			' Проверяем, окружен ли он пробелами:
			'	SELECT DID=D.ID,...
			' или
			'	SELECT DID='D'+D.ID,...
			If lIn_out > 1 Then
				sSpaceBefore = Mid(sText, lIn_out - 1, 1)
			End If
			sSpaceAfter = Mid(sText, lIn_out + 1, 1)
			If sSpaceBefore = " " And sSpaceAfter = " " Then
				' 30-Apr-08 14:55 - "AVGMVH =  AVG(MVH.VehHour) * 60,"
				bSurrounedWithSpaces_out = True
			Else
				' An empty character after the operator means it is the last character of the
				' text.
				If sSpaceBefore = " " And sSpaceAfter = "" Then
					bSurrounedWithSpaces_out = True
				Else
					' An empty character before means the operator is at position 1.
					If sSpaceBefore = "" And sSpaceAfter = " " Then
						' 16-Dec-07 18:38
						bSurrounedWithSpaces_out = True
					End If
				End If
			End If
		End If
		ContainsMathOperator = CBoolPS(sFound)
	End Function

	Function ContainsCompareOperator(ByVal sText As String _
		, Optional ByRef sOperator_out As String = "" _
		, Optional ByRef lOperatorIn_out As Integer = 0 _
		, Optional ByVal bIncludeLIKE As Boolean = True _
		) As Boolean
		'
		' Ищем оператор сравнения в выражении, при необходимости также LIKE
		'
		On Error Resume Next
		'
		sOperator_out = ""
		lOperatorIn_out = 0
		Dim saComp() As String
		Dim bFound As Boolean
		Dim lIdx As Integer, lIn As Integer
		Dim sOpTmp As String
		' The two-character operators are checked first, so for "a>=1" the result is ">=" at
		' position 2.
		Dim sOperators As String = "<>|>=|<=|=|>|<"
		If bIncludeLIKE Then
			' The spaces make LIKE match only as a separate word.
			sOperators &= "| LIKE "
		End If
		'
		saComp = Split(sOperators, "|")
		For lIdx = 0 To UBound(saComp)
			sOpTmp = saComp(lIdx)
			lIn = InStr(1, sText, sOpTmp)
			If lIn > 0 Then
				bFound = True
				sOperator_out = sOpTmp
				lOperatorIn_out = lIn
				Exit For
			End If
		Next
		'
		ContainsCompareOperator = bFound
	End Function

	' 04-Jun-10 13:37
	Function IsSimpleCompareOperator(ByVal sText As String) As Boolean
		'
		' 04-Jun-10 13:37
		' 27-Sep-06 18:02
		'
		On Error Resume Next
		'
		Dim saComp() As String
		Dim bFound As Boolean
		Dim lIn As Integer
		Dim sOpTmp As String
		Dim lSimple As String = "=|<>|>|<|>=|<="
		'
		saComp = Split(lSimple, "|")
		For lIn = 0 To UBound(saComp)
			sOpTmp = saComp(lIn)
			' The text must equal an operator exactly; surrounding spaces are not trimmed.
			If sText = sOpTmp Then
				bFound = True
				Exit For
			End If
		Next
		'
		IsSimpleCompareOperator = bFound
	End Function

	''' <summary>
	''' An unrecognised operator name returns "". English and Russian names give the same pattern,
	''' e.g. "Starts with" and "ab" give LIKE with the value ab% quoted by Quotes using "'".
	''' </summary>
	Function ConvertOperatorToLike(ByVal sOp As String, ByVal sValue As String) As Object
		'
		' 24-May-05  10:30am
		'
		' Конвертирование SQL-подобного оператора в оператор LIKE
		'
		On Error Resume Next
		'
		Dim sLike As String = ""
		'
		Select Case Trim(sOp)
			Case "Contains", "Содержит" : sLike = "LIKE " & Quotes("%" & sValue & "%", "'")
			Case "Not contains", "Не содержит" : sLike = "NOT LIKE " & Quotes("%" & sValue & "%", "'")
			Case "Starts with", "Начинается с" : sLike = "LIKE " & Quotes(sValue & "%", "'")
			Case "Not starts with", "Не начинается с" : sLike = "NOT LIKE " & Quotes(sValue & "%", "'")
			Case "Ends with", "Кончается на" : sLike = "LIKE " & Quotes("%" & sValue, "'")
			Case "Not ends with", "Не кончается на" : sLike = "NOT LIKE " & Quotes("%" & sValue, "'")
		End Select
		'
		ConvertOperatorToLike = sLike
	End Function

#End Region


End Module
