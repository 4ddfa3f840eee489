#Region "Imports directives"
Imports IxbeVex.MNumbers
Imports IxbeVex.MStrings
Imports IxbeVex.MSql
#End Region

''' <summary>
''' Word helpers over Russian and English text. With binary comparison, the Like ranges used here
''' follow character codes: A-z also includes [ \ ] ^ and `, and А-я leaves out ё and Ё.
''' </summary>
Public Module MWords
	'-------------------------------------------------------------------------------
	' Procedure:	Plural
	' Purpose:		Возвращает множественное число существительной сущности
	'				Пример: используется при создании имени таблицы для отображения 
	'				списка сущностей
	'-------------------------------------------------------------------------------
	Public Function Plural(ByVal sSingular As String) As String
		' "Category" gives "Categories", "Address" gives "Addresses", "Client" gives "Clients".
		If EndsWith(sSingular, "y", False) Then
			Plural = Left(sSingular, Len(sSingular) - 1) & "ies"
		ElseIf EndsWith(sSingular, "s", False) Then
			Plural = sSingular & "es"
		Else
			Plural = sSingular & "s"
		End If
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	Singular
	' Purpose:		Возвращает единственное число существительной сущности
	'				Пример: используется при удалении 's' в конце имени таблицы для отображения
	'-------------------------------------------------------------------------------
	Public Function Singular(ByVal sPlural As String) As String
		On Error Resume Next
		Singular = ""
		' A string ending in a Cyrillic letter is handed to SingularRus.
		If sPlural Like "*[А-я]" Then
			Singular = SingularRus(sPlural)
		ElseIf EndsWith(sPlural, "ies", False) Then
			Singular = Left(sPlural, Len(sPlural) - 3) & "y"

		ElseIf EndsWith(sPlural, "es", False) Then
			' Only "Stores" and names ending in "Invoices" are expected here. Any other word
			' ending in "es" returns an empty string.
			Debug.Assert(sPlural Like "*Invoices" Or sPlural = "Stores")
			If sPlural = "Stores" Then
				' "Stores" is returned unchanged.
				Singular = sPlural
			ElseIf sPlural Like "*Invoices" Then
				' Only the final "s" is dropped, because the "e" belongs to "Invoice".
				Singular = Left(sPlural, Len(sPlural) - 1)
			End If
		ElseIf EndsWith(sPlural, "s", False) Then
			Singular = Left(sPlural, Len(sPlural) - 1)
		Else
			Singular = sPlural
		End If
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	SingularRus
	' Created:		06.03.2013
	' Purpose:		Возвращает единственное число русских существительных
	'-------------------------------------------------------------------------------
	Public Function SingularRus(ByVal sPlural As String) As String
		Dim sReturn As String = ""
		' Matching uses the lowercased input, and listed words return a capitalised singular
		' whatever the input case. Words ending in a single "и", such as "услуги", are listed
		' because the fallback leaves them unchanged.
		Select Case LCase(sPlural)
			Case "объявления" : sReturn = "Объявление"
			Case "клиенты" : sReturn = "Клиент"
			Case "контрагенты" : sReturn = "Контрагент"
			Case "константы" : sReturn = "Константа"
			Case "партнеры" : sReturn = "Партнер"
			Case "контакты" : sReturn = "Контакт"
			Case "мероприятия" : sReturn = "Мероприятие"
			Case "услуги" : sReturn = "Услуга"
			Case "продукты" : sReturn = "Продукт"
			Case "заказы" : sReturn = "Заказ"
			Case "сделки" : sReturn = "Сделка"
			Case "договоры", "договора" : sReturn = "Договор"
			Case "счета" : sReturn = "Счет"
			Case "продажи" : sReturn = "Продажа"
			Case "платежи" : sReturn = "Платеж"
			Case "сотрудники" : sReturn = "Сотрудник"
			Case "книги" : sReturn = "Книга"
			Case "читатели" : sReturn = "Читатель"
			Case "авторы" : sReturn = "Автор"
			Case Else
				' The fallback keeps the input's case: "категории" gives "категория" and "товары"
				' gives "товар".
				If LCase(sPlural) Like "*ии" Then
					sReturn = Left(sPlural, Len(sPlural) - 1) & "я"
				ElseIf EndsWithAny(LCase(sPlural), "ы", "а") Then
					sReturn = Left(sPlural, Len(sPlural) - 1)
				Else
					sReturn = sPlural
				End If
		End Select
		SingularRus = sReturn
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	DeclineRusWordAd
	' Created:		10.12.2014
	' Purpose:		Возвращает склоненное слово "объявление" с числом
	'-------------------------------------------------------------------------------
	Public Function DeclineRusWordAd(ByVal lNumber As Integer) As String
		Dim sDeclinedWord As String = ""
		' Genitive forms: 1 takes "объявления", and 0 and 2 to 20 take "объявлений". Above 20, a
		' two-digit count recurses on its last digit and a longer one on its last two digits, so
		' 21 uses the 1 form and 112 the 12 form. Right returns text that is converted back to
		' Integer for the call, so "05" becomes 5. Negative counts match nothing and return an
		' empty string.
		Select Case lNumber
			Case 1
				sDeclinedWord = "объявления"
			Case 0, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20
				sDeclinedWord = "объявлений"
			Case Else
				If lNumber > 20 Then
					If Len(CStr(lNumber)) = 2 Then
						sDeclinedWord = DeclineRusWordAd(Right(lNumber, 1))
					ElseIf Len(CStr(lNumber)) > 2 Then
						sDeclinedWord = DeclineRusWordAd(Right(lNumber, 2))
					End If
				End If
		End Select
		DeclineRusWordAd = sDeclinedWord
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	DeclineRusWordAd2
	' Created:		19.04.2020
	' Purpose:		Возвращает склоненное слово "объявление" с числом
	'-------------------------------------------------------------------------------
	Public Function DeclineRusWordAd2(ByVal lNumber As Integer) As String
		Dim sDeclinedWord As String = ""
		' Nominative forms: 1 "объявление", 2 to 4 "объявления", 0 and 5 to 20 "объявлений". 122
		' recurses to 22 and then to 2, giving "объявления". 111 stops at 11, giving "объявлений".
		Select Case lNumber
			Case 1
				sDeclinedWord = "объявление"
			Case 2, 3, 4
				sDeclinedWord = "объявления"
			Case 0, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20
				sDeclinedWord = "объявлений"
			Case Else
				If lNumber > 20 Then
					If Len(CStr(lNumber)) = 2 Then
						sDeclinedWord = DeclineRusWordAd2(Right(lNumber, 1))
					ElseIf Len(CStr(lNumber)) > 2 Then
						sDeclinedWord = DeclineRusWordAd2(Right(lNumber, 2))
					End If
				End If
		End Select
		DeclineRusWordAd2 = sDeclinedWord
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	DeclineRusWordRef
	' Created:		21.04.2015
	' Purpose:		Возвращает склоненное слово "ссылка" с числом
	'-------------------------------------------------------------------------------
	Public Function DeclineRusWordRef(ByVal lNumber As Integer) As String
		Dim sDeclinedWord As String = ""
		' Same reduction as above: 101 gives "ссылка" and 113 gives "ссылок".
		Select Case lNumber
			Case 0, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20
				sDeclinedWord = "ссылок"
			Case 1
				sDeclinedWord = "ссылка"
			Case 2, 3, 4
				sDeclinedWord = "ссылки"
			Case Else
				If lNumber > 20 Then
					If Len(CStr(lNumber)) = 2 Then
						sDeclinedWord = DeclineRusWordRef(Right(lNumber, 1))
					ElseIf Len(CStr(lNumber)) > 2 Then
						sDeclinedWord = DeclineRusWordRef(Right(lNumber, 2))
					End If
				End If
		End Select
		DeclineRusWordRef = sDeclinedWord
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	DeclineRusWordRecord
	' Created:		21.04.2015
	' Purpose:		Возвращает склоненное слово "запись" с числом
	'-------------------------------------------------------------------------------
	Public Function DeclineRusWordRecord(ByVal lNumber As Integer) As String
		Dim sDeclinedWord As String = ""
		' Same reduction: 1002 reduces to 2, giving "записи".
		Select Case lNumber
			Case 0, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20
				sDeclinedWord = "записей"
			Case 1
				sDeclinedWord = "запись"
			Case 2, 3, 4
				sDeclinedWord = "записи"
			Case Else
				If lNumber > 20 Then
					If Len(CStr(lNumber)) = 2 Then
						sDeclinedWord = DeclineRusWordRecord(Right(lNumber, 1))
					ElseIf Len(CStr(lNumber)) > 2 Then
						sDeclinedWord = DeclineRusWordRecord(Right(lNumber, 2))
					End If
				End If
		End Select
		DeclineRusWordRecord = sDeclinedWord
	End Function
	'-------------------------------------------------------------------------------
	' Procedure:	DeclineRusWordTimes
	' Created:		29.10.2016
	' Purpose:		Возвращает склоненное слово "раза" с числом
	'-------------------------------------------------------------------------------
	Public Function DeclineRusWordTimes(ByVal lNumber As Integer) As String
		Dim sDeclinedWord As String = ""
		' 1 also takes "раз", since that form serves both the single and the many case.
		Select Case lNumber
			Case 0, 1, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20
				sDeclinedWord = "раз"
			Case 2, 3, 4
				sDeclinedWord = "раза"
			Case Else
				If lNumber > 20 Then
					If Len(CStr(lNumber)) = 2 Then
						sDeclinedWord = DeclineRusWordTimes(Right(lNumber, 1))
					ElseIf Len(CStr(lNumber)) > 2 Then
						sDeclinedWord = DeclineRusWordTimes(Right(lNumber, 2))
					End If
				End If
		End Select
		DeclineRusWordTimes = sDeclinedWord
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	DeclineRusWordYears
	' Created:		24.04.2018
	' Purpose:		Возвращает склоненное слово "года" с числом
	'-------------------------------------------------------------------------------
	Public Function DeclineRusWordYears(ByVal lNumber As Integer) As String
		Dim sDeclinedWord As String = ""
		' 0 and 5 to 20 take "лет". 2021 reduces to 21 and then to 1, giving "год".
		Select Case lNumber
			Case 0
				sDeclinedWord = "лет"
			Case 1
				sDeclinedWord = "год"
			Case 2, 3, 4
				sDeclinedWord = "года"
			Case 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20
				sDeclinedWord = "лет"
			Case Else
				If lNumber > 20 Then
					If Len(CStr(lNumber)) = 2 Then
						sDeclinedWord = DeclineRusWordYears(Right(lNumber, 1))
					ElseIf Len(CStr(lNumber)) > 2 Then
						sDeclinedWord = DeclineRusWordYears(Right(lNumber, 2))
					End If
				End If
		End Select
		DeclineRusWordYears = sDeclinedWord
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	DeclineRusWordRow
	' Created:		10.04.2021
	' Purpose:		Возвращает склоненное слово "строка" с числом
	'-------------------------------------------------------------------------------
	Public Function DeclineRusWordRow(ByVal lNumber As Integer) As String
		Dim sDeclinedWord As String = ""
		' 215 reduces to 15, giving "строк". 3 gives "строки".
		Select Case lNumber
			Case 0, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20
				sDeclinedWord = "строк"
			Case 1
				sDeclinedWord = "строка"
			Case 2, 3, 4
				sDeclinedWord = "строки"
			Case Else
				If lNumber > 20 Then
					If Len(CStr(lNumber)) = 2 Then
						sDeclinedWord = DeclineRusWordRow(Right(lNumber, 1))
					ElseIf Len(CStr(lNumber)) > 2 Then
						sDeclinedWord = DeclineRusWordRow(Right(lNumber, 2))
					End If
				End If
		End Select
		DeclineRusWordRow = sDeclinedWord
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	ContainsAnyWholeWord
	' Created:		31.03.2011
	' Purpose:		Проверяет наличие любого из полных слов (параметр '*_c_sWords*')
	'				в строке-выражении ('*_sString*').
	'				Полное слово - слово разделенное пробелами или знаками пунктуации
	' In:			'*_sString*' - строка
	'				_bMatchCase = False - проверка с учетом регистра
	'				'*_c_sWords*' - проверяемые на наличие в строке слова
	' Out:			Функция: True - строка содержит хотя бы одно слово
	'Procedure Calls: MStrings.ContainsWholeWord()
	'-------------------------------------------------------------------------------
	Public Function ContainsAnyWholeWord(ByVal sString As String, _
										   ByVal bMatchCase As Boolean, _
										   ParamArray a_sWords() As String) As Boolean

		Dim lIterator As Integer
		ContainsAnyWholeWord = False
		' An empty word list returns False. The loop stops at the first word found.
		For lIterator = 0 To UBound(a_sWords)
			If ContainsWholeWord(sString, a_sWords(lIterator), bMatchCase, "[!A-zА-я0-9_]", 0, "", "") Then
				ContainsAnyWholeWord = True
				Exit For
			End If
		Next
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	ReplaceWholeWord
	' Created:		04.03.2001
	' Purpose:		Заменяет полное слово sWord в строке-выражении на заданную подстроку sReplaceWith
	' In:			sString - исходная строка
	'				sWord - полное слово
	'				sReplaceWith - подстрока-замена
	'				bMatchCase - чувствительность к регистру; по умолчанию = False
	'				bConsiderDotInTheEnd - (по умолчанию = False) -
	'				завершение слова точкой считать полным окончанием слова "[!A-zА-я_]"
	'				iCount - число проходов замены слова в строке
	'Procedure Calls: Contains(), SpecialCharPresent(), ReplaceWholeWord()
	'-------------------------------------------------------------------------------
	<Extension()>
	Public Function ReplaceWholeWord(ByVal sString As String, ByVal sWord As String, _
							ByVal sReplaceWith As String, _
							Optional ByVal bMatchCase As Boolean = False, _
							Optional ByVal bConsiderDotInTheEnd As Boolean = False, _
							Optional ByVal iCount As Integer = 1, _
							Optional ByVal sNotWordChar As String = "[!A-zА-я0-9_]") As String

		' Runtime errors are skipped, and the function returns whatever result was last assigned.
		On Error Resume Next
		Dim iIterator As Integer, i As Integer, sLeftString As String, sRightString As String
		Dim sCharAtLeft As String, sCharAtRight As String, lCount As Integer

		' An empty sWord would match at every position, so the input is returned unchanged.
		If sWord = "" Then
			ReplaceWholeWord = sString
			Exit Function
		End If

		ReplaceWholeWord = sString
		' A string that is exactly the word is replaced whole, with no boundary check.
		If ReplaceWholeWord = sWord Then
			ReplaceWholeWord = sReplaceWith
		ElseIf Not bMatchCase And UCase(ReplaceWholeWord) = UCase(sWord) Then
			ReplaceWholeWord = sReplaceWith
		ElseIf Contains(ReplaceWholeWord, sWord, bMatchCase, 0) Then
			' At most 334 matches are examined in one pass. The assert flags a pass that used all
			' of them without running out.
			For lCount = 0 To 333
				' i starts at 0, so the first search begins at position 1. Each later search
				' begins one past the last match, whether or not it was replaced. vbBinaryCompare
				' applies when bMatchCase is True, vbTextCompare otherwise.
				i = InStr(i + 1, ReplaceWholeWord, sWord, CInt(IIf(bMatchCase, vbBinaryCompare, vbTextCompare)))
				If i > 0 Then
					sLeftString = Left(ReplaceWholeWord, i - 1)
					sRightString = Mid(ReplaceWholeWord, i + Len(sWord))
					sCharAtLeft = Right(sLeftString, 1)
					' An empty neighbour means the match touches the start or end of the string,
					' which counts as a boundary.
					sCharAtRight = Left(sRightString, 1)

					'--Удаляем/заменяем слово только если предшествующий символ не буква/цифра/"_"?
					If (sCharAtLeft Like sNotWordChar Or SpecialCharPresent(sCharAtLeft) Or sCharAtLeft = "") And _
						(sCharAtRight Like sNotWordChar Or SpecialCharPresent(sCharAtRight) Or sCharAtRight = "") Then
						' When a word between two spaces is deleted, the right part is trimmed so
						' no double space remains: "a foo b" without "foo" becomes "a b". Trim
						' also drops trailing spaces of the whole remainder.
						If sCharAtLeft = " " And sCharAtRight = " " And sReplaceWith = "" Then
							ReplaceWholeWord = sLeftString & sReplaceWith & Trim(sRightString)	'--Удаляем из строки слово sWord и лишние пробелы после него
						Else
							ReplaceWholeWord = sLeftString & sReplaceWith & sRightString
						End If
						' Moves i past the inserted text, so the next search does not look inside
						' the replacement. This keeps a replacement that contains sWord from
						' matching again.
						i = i + Len(sReplaceWith)
					End If
				Else
					Exit For
				End If
			Next
			Debug.Assert(lCount < 334)
		End If

        ' Each extra pass calls this function again with iCount 1 on the previous result, so an
        ' iCount below 2 means a single pass.
        For iIterator = 2 To iCount
            ReplaceWholeWord = ReplaceWholeWord(ReplaceWholeWord, sWord, sReplaceWith, bMatchCase, bConsiderDotInTheEnd, 1, "[!A-zА-я0-9_]")
        Next

	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	ReplaceWholeWords
	' Created:		10.07.2012
	' Purpose:		Заменяет все вхождения любого из слов-подстрок в строке на
	'				заданную строку sReplaceWith
	' In:			sString - исходная строка
	'				a_sWords - массив слов
	'				sReplaceWith - строка-замена
	'Procedure Calls: ReplaceWholeWord()
	'-------------------------------------------------------------------------------
	Public Function ReplaceWholeWords(ByVal sString As String, _
							  ByVal bMatchCase As Boolean, _
							  ByVal sReplaceWith As String, _
							  ParamArray a_sWords() As String) As String
		Dim lIterator As Integer
		ReplaceWholeWords = sString

		' Words are applied in order, each to the output of the previous one, so text inserted for
		' an earlier word can be matched by a later one. An empty list returns sString.
		For lIterator = 0 To UBound(a_sWords)
			ReplaceWholeWords = ReplaceWholeWord(ReplaceWholeWords, a_sWords(lIterator), sReplaceWith, _
										bMatchCase, False, 1, "[!A-zА-я0-9_]")
		Next
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	RemoveWholeWord
	' Purpose:		Удаляет полное слово из строки-выражения
	' In:			*_sString* - исходная строка
	'				*_sWord* - полное слово
	'				bMatchCase - чувствительность к регистру; по умолчанию = False
	'Procedure Calls: ReplaceWholeWord(), Contains(), LikesAny()
	'-------------------------------------------------------------------------------
	Public Function RemoveWholeWord(ByVal sString As String, ByVal sWord As String, _
								Optional ByVal bMatchCase As Boolean = False) As String
		Dim lCount As Integer
		RemoveWholeWord = sString

		' Each pass removes at most one occurrence, and there are at most 1000 passes.
		For lCount = 0 To 999
			If RemoveWholeWord = sWord Then
				RemoveWholeWord = ""
			ElseIf Not bMatchCase And UCase(RemoveWholeWord) = UCase(sWord) Then
				RemoveWholeWord = ""
			ElseIf LikesAny(RemoveWholeWord, bMatchCase, sWord & "[!A-zА-я0-9_]*", bMatchCase) Then
				RemoveWholeWord = Mid(RemoveWholeWord, Len(sWord) + 1)
			ElseIf LikesAny(RemoveWholeWord, bMatchCase, "*[!A-zА-я0-9_]" & sWord, bMatchCase) Then
				RemoveWholeWord = Left(RemoveWholeWord, Len(RemoveWholeWord) - Len(sWord))
			ElseIf Contains(sString, sWord, bMatchCase, 0) Then
				RemoveWholeWord = ReplaceWholeWord(RemoveWholeWord, sWord, "", bMatchCase, False, 1, "[!A-zА-я0-9_]")
			Else
				Exit For
			End If
		Next

		' One Replace pass turns each pair of spaces into one, so four spaces become two and three
		' become two.
		RemoveWholeWord = Replace(RemoveWholeWord, "  ", " ")
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	RemoveWholeWords
	' Created:		26.02.2021	
	' Purpose:		Удаляет все вхождения любого из слов-подстрок в строке
	' In:			sString - исходная строка
	'				a_sSubstrs - массив подстрок
	'Procedure Calls: ReplaceWholeWord(), LikesAny()
	'-------------------------------------------------------------------------------
	Public Function RemoveWholeWords(ByVal sString As String, _
							  ByVal bMatchCase As Boolean, _
							  ParamArray a_sSubstrs() As String) As String
		Dim lIterator As Integer
		RemoveWholeWords = sString

		For lIterator = 0 To UBound(a_sSubstrs)
			' Empty entries are skipped.
			If a_sSubstrs(lIterator) > "" Then
				' The inner loop repeats until no branch applies, so every occurrence of one word
				' is removed before the next word is tried.
				Do While True
					If RemoveWholeWords = a_sSubstrs(lIterator) Then
						RemoveWholeWords = ""
					ElseIf Not bMatchCase And UCase(RemoveWholeWords) = UCase(a_sSubstrs(lIterator)) Then
						RemoveWholeWords = ""
					ElseIf LikesAny(RemoveWholeWords, bMatchCase, a_sSubstrs(lIterator) & "[!A-zА-я0-9_]*", bMatchCase) Then
						RemoveWholeWords = Mid(RemoveWholeWords, Len(a_sSubstrs(lIterator)) + 1)
					ElseIf LikesAny(RemoveWholeWords, bMatchCase, "*[!A-zА-я0-9_]" & a_sSubstrs(lIterator), bMatchCase) Then
						RemoveWholeWords = Left(RemoveWholeWords, _
							Len(RemoveWholeWords) - Len(a_sSubstrs(lIterator)))
					ElseIf LikesAny(RemoveWholeWords, bMatchCase, "*[!A-zА-я0-9_]" & a_sSubstrs(lIterator) & "[!A-zА-я0-9_]*") Then
						RemoveWholeWords = ReplaceWholeWord(RemoveWholeWords, a_sSubstrs(lIterator), "", bMatchCase, False, 1, "[!A-zА-я0-9_]")
					Else
						Exit Do
					End If
				Loop
			End If
		Next

		RemoveWholeWords = Replace(RemoveWholeWords, "  ", " ")
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:		GetStartingWord
	' Purpose:			Возвращает слово, если это первое слово в строке;
	'					иначе - возвращает пустую строку
	' In:				*_sString* - проверяемая строка
	'					*_sException1* - первый дополнительный символ
	'					*_sException2* - второй дополнительный символ
	'					*_bConsiderNumChars* = False - считать числовые символы допустимыми
	' Out:				Функция - возвращает слово
	'Procedure Calls:	IsChar(), BeforeAnySubstr()
	'-------------------------------------------------------------------------------
	Public Function GetStartingWord(ByVal sString As String, _
							 Optional ByVal sException1 As String = "", _
							 Optional ByVal sException2 As String = "", _
							 Optional ByVal bConsiderNumChars As Boolean = False) As String
		Dim lCount As Integer, sOne As String
		GetStartingWord = ""
		Dim sString_Trim As String = Trim(sString)

		Dim lLen As Integer = Len(sString_Trim)
		For lCount = 1 To lLen
			sOne = Mid(sString_Trim, lCount, 1)
			' The scan stops at the first character IsChar rejects, and the part before it is the
			' word.
			If Not IsChar(sOne, bConsiderNumChars, sException1, sException2, "") Then
				GetStartingWord = Trim(Left(sString_Trim, lCount - 1))
				Exit For
			End If
		Next
		' If nothing was taken, either because the first character was rejected or because every
		' character was accepted, the whole trimmed string is returned, cut at its first CR or LF.
		If GetStartingWord = "" Then
			GetStartingWord = sString_Trim
			GetStartingWord = BeforeAnySubstr(GetStartingWord, True, vbCr, vbLf)
		End If
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:		GetStartingPhrase
	' Created			06.11.2016
	' Purpose:			Возвращает фразу, если это первая фраза в строке;
	'					иначе - возвращает первое слово
	' In:				*_sString* - проверяемая строка
	'					*_sException1* - первый дополнительный символ
	'					*_sException2* - второй дополнительный символ
	'					*_bConsiderNumChars* = False - считать числовые символы допустимыми
	' Out:				Функция - возвращает фразу
	'Procedure Calls:	GetNearestSubstrIn(), MyTrim(), GetStartingWord()
	'-------------------------------------------------------------------------------
	Public Function GetStartingPhrase(ByVal sString As String, _
							 Optional ByVal sException1 As String = "", _
							 Optional ByVal sException2 As String = "", _
							 Optional ByVal bConsiderNumChars As Boolean = False) As String
		Dim lPosition As Integer, sPhrase As String

		lPosition = GetNearestSubstrIn(sString, True, vbCr, vbLf)
		' The first line is taken as the phrase only when its line break falls within the first 34
		' characters. Longer or single-line text falls back to the first word.
		If lPosition > 0 And lPosition < 35 Then
			sPhrase = MyTrim(Left(sString, lPosition), "")
		Else
			sPhrase = GetStartingWord(sString, sException1, sException2, bConsiderNumChars)
		End If
		GetStartingPhrase = sPhrase
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:		GetEndingWord
	' Purpose:			Возвращает слово, если это последнее слово в строке;
	'					иначе - возвращает пустую строку
	' In:				*_sString* - проверяемая строка
	'					*_sException1* - первый дополнительный символ
	'					*_sException2* - второй дополнительный символ
	'Procedure Calls:	IsChar()
	'-------------------------------------------------------------------------------
	Public Function GetEndingWord(ByVal sString As String, _
							 Optional ByVal sException1 As String = "", _
							 Optional ByVal sException2 As String = "", _
							 Optional ByVal sException3 As String = "") As String
		Dim lCount As Integer, sOne As String
		GetEndingWord = ""
		Dim sString_Trim As String = Trim(sString)

		For lCount = Len(sString_Trim) To 1 Step -1
			sOne = Mid(sString_Trim, lCount, 1)
            ' Hyphens are stepped over, so a hyphenated last word such as "Санкт-Петербург" stays
            ' whole. The hyphen remains because the tail is cut with Mid.
            If sOne = "-" Then
                Continue For
            End If
			If Not IsChar(sOne, False, sException1, sException2, sException3) Then
				GetEndingWord = Trim(Mid(sString_Trim, lCount + 1))
				Exit For
			End If
		Next
		' A string with no rejected character is returned whole.
		If GetEndingWord = "" Then
			GetEndingWord = sString_Trim
		End If
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:		GetWholeWord
	' Created:			31.08.2009
	' Purpose:			Возвращает полное слово, в которое входит _sSubstring_
	' Out:				GetWholeWord = "" - ничего не найдено
	' In:				_sSubstring_ - искомая подстрока
	'					_*sString*_ - исходная строка поиска
	'Procedure Calls:	InStr(), Mid(), EqualsAny(), SpecialCharPresent(), fNoLess()
	'-------------------------------------------------------------------------------
	Public Function GetWholeWord(ByVal sString As String, ByVal sSubstring As String) As String
		On Error Resume Next
		Dim lWordEnd As Integer, i As Integer, lWordStart As Integer, sOne As String
		' The search ignores case.
		i = InStr(1, sString, sSubstring, vbTextCompare)
		If i = 0 Then
			GetWholeWord = ""
			Exit Function
		End If
		lWordEnd = i + Len(sSubstring)
		For i = i - 1 To 1 Step -1
			sOne = Mid(sString, i, 1)
			If Not sOne Like "[A-zА-я0-9_]" Or EqualsAny(sOne, "-", "@") Or SpecialCharPresent(sOne) Then
				lWordStart = i + 1
				Exit For
			End If
		Next

		If lWordStart = 0 Then lWordStart = 1

		' Mid past the end returns "", which the Else branch uses to mark the end of the string.
		For i = lWordEnd To 32766
			sOne = Mid(sString, i, 1)
			If sOne > "" Then
				If Not sOne Like "[A-zА-я0-9_]" Or EqualsAny(sOne, "-", "@") Or SpecialCharPresent(sOne) Then
					lWordEnd = i
					Exit For
				End If
			Else
				lWordEnd = Len(sString) + 1
				Exit For
			End If
		Next

		GetWholeWord = Mid(sString, lWordStart, fNoLess(lWordEnd - lWordStart, 1))
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:		GetWholeWordIn
	' Created:			01.11.2012
	' Purpose:			Возвращает полное вхождение подстроки _sSubstring_ в строку
	'					_*sString*_, т.е. если положение подстроки соответствует вхождению 
	'					полного слова
	' Out:				GetWholeWordIn = 0 - полного вхождения не обнаружено
	' In:				_sSubstring_ - искомая подстрока
	'					_*sString*_ - исходная строка поиска
	'					_lStart = 1' - начальная позиция поиска
	'Procedure Calls:	IsChar()
	'-------------------------------------------------------------------------------
	Public Function GetWholeWordIn(ByVal sString As String, ByVal sSubstring As String, _
							Optional ByVal lStart As Integer = 1) As Integer
		On Error Resume Next
		' An lStart of 1 becomes 0, so the first search starts at position 1. Any other lStart is
		' taken as a position already checked, and the search begins one past it. Passing a
		' previous result therefore finds the next whole-word match.
		If lStart = 1 Then lStart = 0
		Dim resultPosition As Integer = lStart
		Do While True
			resultPosition = InStr(resultPosition + 1, sString, sSubstring, vbTextCompare)

			If resultPosition > 0 Then
				' "@", "_" and "-" are passed to IsChar as extra word characters on both sides.
				If Not IsChar(Mid(sString, resultPosition - 1, 1), True, "@", "_", "-") And _
					Not IsChar(Mid(sString, resultPosition + Len(sSubstring), 1), True, "@", "_", "-") Then
					GetWholeWordIn = resultPosition
					Exit Function
				End If
			Else
				' When nothing is found, the result is 0.
				Exit Function
			End If
		Loop
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:		GetWholeWordWithContext
	' Created:			22.11.2017
	' Purpose:			Возвращает полное слово сам с собой + контекст слова слева и
	'					справа. Если в тексте несколько вхождений, то будет только первое.
	' Out:				GetWholeWordWithContext = "" - ничего не найдено
	' In:				_sSubstring_ - искомая подстрока
	'					_*sString*_ - исходная строка поиска
	'					_iLeftNumberOfChars_ - количество символов в контексте слева
	'					_iRightNumberOfChars_ - количество символов в контексте справа
	'Procedure Calls:	InStr(), Mid(), fNoLess()
	'-------------------------------------------------------------------------------
	Public Function GetWholeWordWithContext(ByVal sString As String, _
									   ByVal sSubstring As String, _
									   Optional ByVal iLeftNumberOfChars As Integer = 5, _
									   Optional ByVal iRightNumberOfChars As Integer = 8) As String
		If sString = "" Or sSubstring = "" Then
			GetWholeWordWithContext = ""
			Exit Function
		End If

		Dim lPosition As Integer, lStartCut As Integer, sResult As String = ""
		' Wildcards in sSubstring (?, *, #, [) act as patterns in this Like test, while InStr
		' below looks for them literally.
		If sString Like "*" & sSubstring & "*" Then
			lPosition = InStr(sString, sSubstring)
			If lPosition > 0 Then
				lStartCut = fNoLess(lPosition - iLeftNumberOfChars, 1)
				' The cut length is left context + substring + right context. Mid stops at the end
				' of the string.
				sResult = Mid(sString, lStartCut, iLeftNumberOfChars + Len(sSubstring) + iRightNumberOfChars)
			End If
		End If

		GetWholeWordWithContext = sResult
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	GetWholePhrase
	' Purpose:		Возвращает фразу, содержащую _sContext в строке _sString
	' In:			_sContext - подстрока поиска
	'				_sString - строка, в которой ведется поиск
	'Procedure Calls: BeforePattern(), SubstringCount(), BeforeSubstrEx(), EndsWith()
	'-------------------------------------------------------------------------------
	Public Function GetWholePhrase(ByVal sString As String, ByVal sContext As String, Optional ByVal bMatchCase As Boolean = False) As String
		Dim lPosition As Integer, sAfter As String, sBefore As String
		Dim sResult As String = ""

		' Math.Abs(CInt(Not bMatchCase)) maps False to Abs(-1) = 1, text compare, and True to 0,
		' binary compare.
		lPosition = InStr(1, sString, sContext, Math.Abs(CInt(Not bMatchCase)))
		If lPosition > 0 Then
			sBefore = Trim(Left(sString, lPosition - 1))
			sAfter = Mid(sString, lPosition)

			sAfter = BeforePattern(sAfter, "[!A-zА-я]", False, 0, 1, True, False)
			If SubstringCount(sAfter, " ", True, Nothing) > 1 Then
				sAfter = BeforeSubstrEx(sAfter, " ", True, 2, True, False)
			End If

			' When the text before the match ends in "не", it is joined to the phrase and the
			' result is lowercased, so "не Новый" gives "неновый".
			If EndsWith(sBefore, "не", False) Then
				sResult = "не" & LCase(sAfter)
			Else
				sResult = sAfter
			End If
		End If

		GetWholePhrase = sResult
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	GetWordsBeforePunctMarks
	' Created:		15.05.2014
	' Purpose:		Возвращает слова в тексте строки до знака пунктуации с учетом
	' 				Особых символов
	' In:			*_sString* - исходное выражение
	' Out:			Функция - выражение из одного или нескольких слов
	'-------------------------------------------------------------------------------
	Public Function GetWordsBeforePunctMarks(sString As String) As String
		Dim lCount As Integer, sCurrentChar As String
		GetWordsBeforePunctMarks = ""
		Dim sString_Trim As String = Trim(sString)
		' Up to two leading punctuation marks are skipped, with a trim after each.
		If IsPunctMarkChar(Left(sString_Trim, 1), "", "") Then
			sString_Trim = Trim(Mid(sString_Trim, 2))
		End If
		If IsPunctMarkChar(Left(sString_Trim, 1), "", "") Then
			sString_Trim = Trim(Mid(sString_Trim, 2))
		End If

		For lCount = 1 To Len(sString_Trim)
			sCurrentChar = Mid(sString_Trim, lCount, 1)

			' Cyrillic letters are always kept. Digits are kept only at positions 1 and 2, so a
			' leading number of up to two digits survives.
			If IsRusChar(sCurrentChar, False, "", "") Then
				GetWordsBeforePunctMarks = GetWordsBeforePunctMarks & sCurrentChar
			ElseIf IsNumChar(sCurrentChar) And (lCount = 1 Or lCount = 2) Then
				GetWordsBeforePunctMarks = GetWordsBeforePunctMarks & sCurrentChar
			ElseIf sCurrentChar = "-" Then
				' A hyphen is kept only before a capital followed by a lowercase letter, as in
				' "Санкт-Петербург".
				If Not Mid(sString_Trim, lCount + 1, 2) Like "[А-Я][а-я]" Then
					Exit For
				Else
					GetWordsBeforePunctMarks = GetWordsBeforePunctMarks & sCurrentChar
				End If
			ElseIf sCurrentChar = "." Then
				' A dot is kept only before three letters starting with a capital, or before a
				' space and a capitalised word.
				If Not LikesAny(Mid(sString_Trim, lCount + 1, 3), True, "[А-Я][а-я][а-я]", " [А-Я][а-я]") Then
					Exit For
				Else
					GetWordsBeforePunctMarks = GetWordsBeforePunctMarks & sCurrentChar
				End If
			ElseIf sCurrentChar = " " Then
				' A space is kept only before two Cyrillic letters, the second lowercase.
				If Not Mid(sString_Trim, lCount + 1, 2) Like "[А-я][а-я]" Then
					Exit For
				Else
					GetWordsBeforePunctMarks = GetWordsBeforePunctMarks & sCurrentChar
				End If
			Else
				Exit For
			End If
		Next
		GetWordsBeforePunctMarks = Trim(GetWordsBeforePunctMarks)
		' A single trailing character after a space is dropped together with the space.
		If GetWordsBeforePunctMarks Like "* ?" Then
			GetWordsBeforePunctMarks = Left(GetWordsBeforePunctMarks, Len(GetWordsBeforePunctMarks) - 2)
		End If
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	GetWordsBeforePunctMarksRev
	' Created:		19.07.2016
	' Purpose:		Возвращает слова в тексте строки до знака пунктуации с учетом
	' 				Особых символов проходим посимвольно с конца к началу выражения
	' In:			*_sString* - исходное выражение
	' Out:			Функция - выражение из одного или нескольких слов
	'-------------------------------------------------------------------------------
	Public Function GetWordsBeforePunctMarksRev(ByVal sString As String) As String
		Dim lCount As Integer, sCurrentChar As String
		GetWordsBeforePunctMarksRev = ""
		Dim sString_Trim As String = Trim(sString)
		If IsPunctMarkChar(Right(sString_Trim, 1), "", "") Then
			sString_Trim = Trim(Left(sString_Trim, Len(sString_Trim) - 1))
		End If
		If IsPunctMarkChar(Right(sString_Trim, 1), "", "") Then
			sString_Trim = Trim(Left(sString_Trim, Len(sString_Trim) - 1))
		End If

		For lCount = Len(sString_Trim) To 1 Step -1
			sCurrentChar = Mid(sString_Trim, lCount, 1)
			If IsRusChar(sCurrentChar, False, "", "") Then
				GetWordsBeforePunctMarksRev = sCurrentChar & GetWordsBeforePunctMarksRev
			ElseIf sCurrentChar = "-" Then
				' A hyphen is kept when two letters precede it, or when the text from the digit
				' before it to the end reads digit, "-", "я", as in "2-я".
				If LCase(Mid(sString_Trim, fNoLess(lCount - 2, 1), 2)) Like "[а-я][а-я]" Then
					GetWordsBeforePunctMarksRev = sCurrentChar & GetWordsBeforePunctMarksRev
				ElseIf LCase(Mid(sString_Trim, fNoLess(lCount - 1, 1))) Like "#-я" Then
					GetWordsBeforePunctMarksRev = sCurrentChar & GetWordsBeforePunctMarksRev
				Else
					Exit For
				End If
			ElseIf sCurrentChar = "." Then
				If LCase(Mid(sString_Trim, fNoLess(lCount - 2, 1), 2)) Like "[а-я][а-я]" Then
					GetWordsBeforePunctMarksRev = sCurrentChar & GetWordsBeforePunctMarksRev
				Else
					Exit For
				End If
			ElseIf sCurrentChar = " " Then
				' A space is kept only when the word before it starts with a Russian capital, so
				' "на улице Ленина" yields "Ленина".
				If Not FirstCharIsRusCapital(GetEndingWord(Left(sString_Trim, lCount), "", "", "")) Then
					Exit For
				Else
					GetWordsBeforePunctMarksRev = sCurrentChar & GetWordsBeforePunctMarksRev
				End If
			Else
				If IsNumeric(sCurrentChar) Then
					' A digit is kept only when the text from it to the end is "#-я" or "##-я".
					If LikesAny(Mid(sString_Trim, lCount), False, "#-я", "##-я") Then
						GetWordsBeforePunctMarksRev = sCurrentChar & GetWordsBeforePunctMarksRev
					Else
						Exit For
					End If
				Else
					Exit For
				End If
			End If
		Next

		GetWordsBeforePunctMarksRev = Trim(GetWordsBeforePunctMarksRev)
		' A leading token of one or two characters followed by a space is dropped.
		If GetWordsBeforePunctMarksRev Like "? *" Then
			GetWordsBeforePunctMarksRev = Mid(GetWordsBeforePunctMarksRev, 3)
		ElseIf GetWordsBeforePunctMarksRev Like "?? *" Then
			GetWordsBeforePunctMarksRev = Mid(GetWordsBeforePunctMarksRev, 4)
		End If
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	GetWordsBeforeOrAfter
	' Created:		05.08.2016
	' Purpose:		Возвращает слова из лексемы
	'				до или после позиции in если на эту позицию выпадает знак пунктуации
	' In:			*_sString* - исходное выражение
	'				iIn - позиция, на которую выпадает знак пунктуации
	'Procedure calls: GetWordsBeforePunctMarks(), GetWordsBeforePunctMarksRev(), MyProperCase()
	'-------------------------------------------------------------------------------
	Public Function GetWordsBeforeOrAfter(sString As String, iIn As Integer, _
								Optional sEnding As String = "") As String
		Dim sProduct As String = ""
		'-- Следующий знак пунктуации после найденного
		If LikesAny(Mid(sString, iIn + 3), False, ". [а-я][а-я]*", " [а-я][а-я]*", ".[а-я][а-я]*") Then
			sProduct = GetWordsBeforePunctMarks(Mid(sString, iIn + 4))
		ElseIf LCase(Left(sString, iIn)) Like "*[а-я] " Then
			sProduct = GetWordsBeforePunctMarksRev(Left(sString, iIn - 1))
		End If
		' A result ending in a one-letter word is discarded.
		If sProduct Like "* [а-я]" Then sProduct = ""
		sProduct = MyProperCase(sProduct)
		' sEnding is added, after a space, only to a non-empty result.
		sProduct = sProduct & IIf(sProduct > "" And sEnding > "", " " & sEnding, "")
		GetWordsBeforeOrAfter = sProduct
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	FindStreetByPrefix
	' Created:		13.10.2014
	' Purpose:		Возвращает название улицы по префиксу
	' In:			sString - исходная строка для поиска в ней префикса
	'				sPrefix - префикс, наличие которого проверяется
	'				_bAddPrefixToEnd = True - добавить _sPrefix_ в конец найденного
	'				(только если найдено)
	'Procedure calls: GetOneOfPatternsIn(), GetWordsBeforePunctMarks(), 
	'				GetWordsBeforePunctMarksRev(), RusCapitalCount(), LikesAny(),
	'				BeforeSubstr(), BeforeAnySubstr(), BeforeNearestPattern(), 
	'				BeforePattern(), MyProperCase(), RemoveEndSubstr(), AddEnding()
	'-------------------------------------------------------------------------------
	Public Function FindStreetByPrefix(ByVal sString As String, ByVal sPrefix As String, _
						 Optional ByVal bAddPrefixToEnd As Boolean = True) As String
		Dim lPosition As Integer, sBefore As String, sAfter As String
		Dim sResult As String = ""
		' The two leading spaces give a prefix at the very start of sString a preceding character
		' for the "[!А-я0-9]" boundary in the patterns below.
		Dim sString1 As String = "  " & sString
		' The prefix must have a non-letter, non-digit before it and ":", ".", " ", "," or ";"
		' after it. So "ул" inside "улица" is not taken.
		lPosition = GetOneOfPatternsIn(sString1, False, "[!А-я0-9]" & sPrefix & ":", _
										"[!А-я0-9]" & sPrefix & ".", "[!А-я0-9]" & sPrefix & " ", _
										"[!А-я0-9]" & sPrefix & ",", "[!А-я0-9]" & sPrefix & ";")
		If lPosition > 0 Then
			' Both windows are capped at 25 characters. If lPosition is the boundary character,
			' sBefore ends with it and sAfter starts just past the prefix and its terminator. For
			' "ул. Ленина", sString1 is "  ул. Ленина", lPosition is 2, and sAfter is " Ленина".
			sBefore = Right(Left(sString1, lPosition), 25)
			sAfter = Left(Mid(sString1, lPosition + 2 + Len(sPrefix)), 25)

			' The branches are tried in order and the first match wins, so moving one changes
			' which reading is preferred.
			If Trim(sBefore) Like "*[(),.;]" And Not Trim(sAfter) Like "[(),.;]*" Then
				sResult = GetWordsBeforePunctMarks(sAfter)
			ElseIf sBefore Like "* " And sAfter Like "[А-Я]*" Then
				sResult = GetWordsBeforePunctMarks(sAfter)
			ElseIf LCase(sBefore) Like "*[а-я][а-я][а-я] " And Not EndsWith(Trim(sBefore), "угол", False) Then
				sResult = GetWordsBeforePunctMarksRev(sBefore)

				' A backward result that does not start with a capital is kept only if it has some
				' capital letter or ends in "ий" or "ая".
				If Not sResult Like "[А-Я]*" Then
					If RusCapitalCount(sResult) = 0 And Not LikesAny(sResult, False, "*ий", "*ая") Then
						sResult = ""
					End If
				Else
					' A capitalised backward result is dropped when the text before it ends in a
					' stand-alone "м." abbreviation.
					If LikesAny(BeforeSubstr(sBefore, sResult, False, 1, True, True, False, 0), False, "*[!а-я]м.") Then
						sResult = ""
					End If
				End If
			ElseIf LCase(sBefore) Like "*[а-я][а-я][а-я][а-я]." Then
				sResult = GetWordsBeforePunctMarksRev(sBefore)
			ElseIf LCase(sBefore) Like "*[а-я][а-я][а-я][а-я]. " Then
				sResult = GetWordsBeforePunctMarksRev(sBefore)

			ElseIf LikesAny(Trim(sAfter), True, "[А-Я][А-я.][А-я ][А-я]*", "#я [А-Я][А-я]*", "##я [А-Я][А-я]*", "# [А-Я][А-я]*") Then
				If Not EndsWith(sBefore, " м.", False) Then
					sResult = GetWordsBeforePunctMarks(sAfter)
				End If
			ElseIf LCase(sBefore) Like "*[а-я][а-я][а-я] " And RusCapitalCount(sString) = 0 Then
				sResult = GetWordsBeforePunctMarksRev(sBefore)
			ElseIf LikesAny(Trim(sAfter), True, "[а-я][а-я]*") And RusCapitalCount(sString) = 0 Then
				If Not EndsWith(sBefore, " м.", False) Then
					sResult = GetWordsBeforePunctMarks(sAfter)
				End If

			ElseIf LikesAny(sBefore, False, "*[а-я][а-я][а-я] #-й ", "*[а-я][а-я][а-я] ##-й ") Then
				' The last four characters of the trimmed text, " 3-й" or "15-й", are cut off. The
				' name before them is read backwards, and the ordinal is added back after it.
				' "Парковая 15-й " gives "Парковая 15-й".
				sResult = Trim(sBefore)
				sResult = Trim(Left(sResult, Len(sResult) - 4))
				sResult = GetWordsBeforePunctMarksRev(sResult) & " " & Trim(Right(Trim(sBefore), 4))
			ElseIf LikesAny(sBefore, False, "*[а-я][а-я][а-я] #я ", "*[а-я][а-я][а-я] ##я ") Then
				' Same for ordinals written without a hyphen, taking three characters: "Парковая
				' 3я " gives "Парковая 3я".
				sResult = Trim(sBefore)
				sResult = Trim(Left(sResult, Len(sResult) - 3))
				sResult = GetWordsBeforePunctMarksRev(sResult) & " " & Trim(Right(Trim(sBefore), 3))

			ElseIf Trim(sAfter) Like "#-го [А-Я][А-я][А-я]*" Then
				sResult = BeforeAnySubstr(sAfter, True, ",", ".", ";", ":")
				' The "-го" suffix is removed wherever it occurs in the result.
				sResult = Replace(sResult, "-го", "")
			ElseIf Trim(sAfter) Like "#-? [А-Я][А-я][А-я]*" Then
				sResult = BeforeAnySubstr(sAfter, True, ",", ".", ";", ":")
				sResult = Left(sResult, 1) & " " & Mid(sResult, 5)
			ElseIf Trim(sAfter) Like "##-? [А-Я][А-я][А-я]*" Then
				sResult = BeforeAnySubstr(sAfter, True, ",", ".", ";", ":")
				sResult = Left(sResult, 2) & " " & Mid(sResult, 6)
			ElseIf Trim(sAfter) Like "#-ая [А-Я][а-я][а-я]*" Then
				sResult = BeforeNearestPattern(Trim(sAfter), True, ",", ".", ";", ":", "######")
			ElseIf LikesAny(Trim(sAfter), True, "## ??? [А-Я][А-я]*", "##??? [А-Я][А-я]*", "##???? [А-Я][А-я]*") Then
				sResult = Trim(BeforeAnySubstr(sAfter, True, ",", ".", ";", ":"))
				sResult = Trim(BeforePattern(sResult, " #", False, 0, 1, True, False))

			ElseIf LikesAny(Trim(sAfter), True, "800-летия Москвы*") Then
				sResult = "800-летия Москвы"
			ElseIf Trim(sAfter) Like "26 Бакинских Комиссаров*" Then
				sResult = "26 Бакинских Комиссаров"
			ElseIf LikesAny(Trim(sAfter), True, "16 Парковая*") Then
				sResult = "16 Парковая"
			ElseIf LikesAny(Trim(sAfter), True, "1905 года *") Then
				sResult = Trim(Left(sAfter, 9))
			ElseIf LikesAny(Trim(sAfter), True, "[А-Я][а-я][а-я]. [А-Я][а-я][а-я]*", _
								"[А-Я][а-я]. [А-Я][а-я][а-я]*") Then
				sResult = BeforeAnySubstr(Trim(sAfter), True, ",", ".", ";", ":")
			End If

			' Results shorter than three characters are discarded, which also sends the search on
			' to the next occurrence below.
			If Len(sResult) < 3 Then
				sResult = ""
			End If

			sResult = MyProperCase(sResult)
			If bAddPrefixToEnd And sResult > "" Then
				' Any trailing dot is stripped from the prefix and one dot is added back, so "ул"
				' and "ул." give the same ending.
				sResult = AddEnding(sResult, " " & AddEnding(RemoveEndSubstr(sPrefix, ".", False, True), "."))
			End If
		End If

		If sResult = "" And lPosition > 0 Then
			' When this occurrence yields nothing, the search restarts on the text after it, so
			' each occurrence of the prefix is tried in turn. It ends when no further occurrence
			' is found. Mid reads sString, not sString1. Because of the two-space offset, and if
			' lPosition is the boundary character, it starts just past the prefix's terminator.
			sResult = FindStreetByPrefix(Mid(sString, lPosition + Len(sPrefix)), sPrefix, bAddPrefixToEnd)
		End If

		FindStreetByPrefix = sResult
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	BeforeAndAfterColon
	' Created:		10.03.2012
	' Purpose:		Если _*sString*_ содержит текст до двоеточия и после двоеточия
	'				и текст после двоеточия начинается с текста до двоеточия -
	'				возвращает текст после двоеточия, в котором двоеточие ставится
	'				после повторенного текста
	' In:			*_sString* - исходная строка
	'Procedure Calls: InStr(), Left(), Mid(), Trim(), StartsWith(), Replace(), IsChar()
	'-------------------------------------------------------------------------------
	Public Function BeforeAndAfterColon(ByVal sString As String) As String
		Dim lPosition As Integer
		BeforeAndAfterColon = sString

		lPosition = InStr(BeforeAndAfterColon, ": ")
		' Works only when ": " occurs within the first 24 characters.
		If lPosition > 0 And lPosition < 25 Then
			Dim i As Integer, sBefore As String, sAfter As String, sTempChar As String
			sBefore = Left(BeforeAndAfterColon, lPosition - 1)
			sAfter = Trim(Mid(BeforeAndAfterColon, lPosition + 1))
			' After the colon, the repeated label may have its spaces written as hyphens.
			If StartsWith(sAfter, sBefore, False) Or StartsWith(sAfter, Replace(sBefore, " ", "-"), False) Then
				' The scan starts right after the repeated label and stops at the first character
				' that IsChar rejects and that is not a hyphen. If nothing stops it, i ends at
				' Len(sAfter) + 1 and the colon goes at the end.
				For i = Len(sBefore) + 1 To Len(sAfter)
					sTempChar = Mid(sAfter, i, 1)
					If Not IsChar(sTempChar, True, "", "", "") And sTempChar <> "-" Then Exit For
				Next
				BeforeAndAfterColon = Left(sAfter, i - 1) & ":" & Mid(sAfter, i)
				' If the label part now contains a hyphen, only the first hyphen in the string is
				' turned back into a space (Count is 1).
				If InStr(Left(BeforeAndAfterColon, lPosition), "-") > 0 Then
					BeforeAndAfterColon = Replace(BeforeAndAfterColon, "-", " ", , 1)
				End If
			End If
		End If
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	GetNumberBeforeOrAfterWord
	' Created:		27.06.2016
	' Purpose:		Возвращает число до или после слова, затем удаляет части строки
	'				после числа , содержащиеся в массиве (_a_sEndCharsToRemove_) 
	'				окончаний
	' In:			*_sString* - исходная строка
	'				*_sWord* - искомое слово
	'               _bMatchCase_ = False
	'				_a_sEndCharsToRemove_ - массив подстрок-окончаний строки, которые 
	'				удаляются из строки (строка должна оканчиваться на число)
	'Procedure Calls: GetPatternIn(), RemoveStartSubstrs(), GetFirstNumber(), 
	'				GetEndNumber(), Replace()
	'-------------------------------------------------------------------------------
	Public Function GetNumberBeforeOrAfterWord(ByVal sString As String, ByVal sWord As String, _
									ByVal bMatchCase As Boolean, _
									ParamArray a_sEndCharsToRemove() As String) As String
		Dim lPosition As Integer, sBefore As String, sAfter As String
		Dim sResult As String = ""

		' The word needs a character on each side that is not in а-я, so it is not found at the
		' very start or end of sString.
		lPosition = GetPatternIn(sString, "[!а-я]" & sWord & "[!а-я]", bMatchCase, 1)
		If lPosition > 0 Then
			sBefore = Trim(Right(Trim(Left(sString, lPosition)), 20))
			sAfter = Trim(Mid(sString, lPosition + Len(sWord) + 1, 20))
			sAfter = Trim(RemoveStartSubstrs(sAfter, True, "-", "."))
			' A number right after the word is preferred over one ending the text before it.
			If sAfter Like "#*" Then
				sResult = GetFirstNumber(sAfter)
			ElseIf sBefore Like "*#" Then
				sResult = GetEndNumber(sBefore)
			Else
				Dim lIterator As Integer
				' Each end string is removed everywhere in sBefore, not only at its end, before
				' the end is checked again for a number.
				For lIterator = 0 To UBound(a_sEndCharsToRemove)
					sBefore = Replace(sBefore, a_sEndCharsToRemove(lIterator), "", , , _
															IIf(bMatchCase, vbBinaryCompare, vbTextCompare))
				Next
				If Trim(sBefore) Like "*#" Then
					sResult = GetEndNumber(sBefore)
				End If

				' Last resort: the text after the word, with leading dots removed.
				If sResult = "" Then
					sAfter = Trim(RemoveStartSubstrs(sAfter, True, "."))
					If sAfter Like "#*" Then
						sResult = GetFirstNumber(sAfter)
					End If
				End If
			End If
		End If

		GetNumberBeforeOrAfterWord = sResult
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:		DoProperCase
	' Purpose:			Применяет функцию "proper case" (начальные буквы слов - 
	'					заглавные) для текста строки записи грида
	' In:				_grdA_ - грид таблиц
	'					*_sField* - поле таблицы
	' Notes:			Применяется только к полям персон (Patient, Contact, Person, *FIO)
	' Procedure Calls:	LikesAny(), StrConv()
	'-------------------------------------------------------------------------------
	Public Sub DoProperCase(ByRef grdA As Object, ByVal sField As String)
		' grdA is late-bound. Any error, such as a missing column, is skipped.
		On Error Resume Next
		Dim sString As String
		sString = grdA.Columns(sField).Text
		' Only fields named "Patient", "Contact" or "Person", or ending in "FIO", are changed.
		If LikesAny(sField, False, "Patient", "Contact", "Person", "*FIO") Then
			sString = StrConv(sString, vbProperCase)
			' The cell is written only when the text changes.
			If sString <> grdA.Columns(sField).Text Then
				grdA.Columns(sField).Text = sString
			End If
		End If
	End Sub

	'-------------------------------------------------------------------------------
	' Procedure:	MyProperCase
	' Created:		24.02.2007
	' Purpose:		Возвращает _*sString*_, в которой первые буквы слов - заглавные
	'				аналог StrConv(*sString*, vbProperCase), но учитывает инициалы,
	'				префиксы "г. ", "п. " и слова через дефис
	' In:			*_sString* - исходная строка
	'Procedure Calls: StrConv(), StartsWithAny(), Contains(), GetPatternIn()
	'-------------------------------------------------------------------------------
	Public Function MyProperCase(ByVal sString As String) As String
		On Error Resume Next
		Dim lCount As Integer

		MyProperCase = sString
		' Initials as in "А.Иванов": the first two characters stay and the rest is proper-cased.
		If Left(MyProperCase, 4) Like "[А-Я].[А-Я][а-я]" Then
			MyProperCase = Left(MyProperCase, 2) & StrConv(Mid(MyProperCase, 3), vbProperCase, 1049)
		ElseIf Left(MyProperCase, 4) Like "[А-Я].[А-Я]." Then
			MyProperCase = Left(MyProperCase, 4) & StrConv(Mid(MyProperCase, 5), vbProperCase, 1049)
		ElseIf Right(MyProperCase, 4) Like "[А-Я].[А-Я]." Then
			MyProperCase = StrConv(Left(MyProperCase, Len(MyProperCase) - 4), vbProperCase, 1049) & _
				Right(MyProperCase, 4)
		ElseIf StartsWithAny(MyProperCase, "г. ", "п. ") Then
			' The lowercase "г. " or "п. " prefix, three characters, is kept.
			MyProperCase = Left(MyProperCase, 3) & StrConv(Mid(MyProperCase, 4), vbProperCase, 1049)
		ElseIf StartsWithAny(MyProperCase, "Ленобласть г. ", "Ленобласть п. ") Then
			' "Ленобласть г. " is 14 characters.
			MyProperCase = Left(MyProperCase, 14) & StrConv(Mid(MyProperCase, 15), vbProperCase, 1049)

		ElseIf Contains(MyProperCase, "линия", False, 0) Then
			' Text containing "линия" is returned as it came in.
			Exit Function
		Else
			' StrConv proper case also lowers the rest of each word, so an all-capital
			' abbreviation loses its capitals. 1049 is passed as the LocaleID argument.
			MyProperCase = StrConv(MyProperCase, vbProperCase, 1049)

			' Only the first letter-hyphen-four-letters match is fixed. If lCount is the letter
			' before the hyphen, lCount + 2 is the letter after it, which is raised to upper case.
			lCount = GetPatternIn(MyProperCase, "[а-я]-[а-я][а-я][а-я][а-я]", True, 1)
			If lCount > 0 Then
				MyProperCase = Left(MyProperCase, lCount + 1) & _
				   UCase(Mid(MyProperCase, lCount + 2, 1)) & Mid(MyProperCase, lCount + 3)
			End If
		End If
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:		SpellNumber
	' Created:			22.05.2009
	' Purpose:			Возвращает сумму прописью
	' In:				_sAmount_ - сумма числом
	'					_bShowZeroKopecks_ - выводить "00 коп."
	'					_bShowCurrency_ - выводить название валюты
	'					_sCurrencyLevel1_ - формы названия единицы валюты
	'					_sCurrencyLevel2_ - формы названия доли единицы валюты
	'					_bWithParenthesis_ - выводить скобки вокруг суммы
	' Procedure Calls:	MyCDbl(), InStr(), Mid(), Val(), Parse(), Declension(), 
	'					FirstCharToCapital()
	'-------------------------------------------------------------------------------
	Public Function SpellNumber( _
		ByVal sAmount As String, _
		Optional ByVal bShowZeroKopecks As Boolean = True, _
		Optional ByVal bShowCurrency As Boolean = True, _
		Optional ByVal sCurrencyLevel1 As String = "рубль,рубля,рублей", _
		Optional ByVal sCurrencyLevel2 As String = "копейка,копейки,копеек", _
		Optional ByVal bWithParenthesis As Boolean = False) As String

		On Error Resume Next
		Dim aBytChar() As Byte, i As Integer
		Dim psaSemantic() As String, psaChange() As String
		Dim psaBillions() As String, psaMillions() As String, psaThousands() As String
		Dim sPart1 As String, sPart2 As String, sPart3 As String, sPart4 As String
		Dim sRubles As String, sKopecks As String, sResult As String, sCurrency As String

		' Text that already contains "руб" followed later by "коп" is taken as spelled and
		' returned unchanged.
		If sAmount Like "*руб*коп*" Then
			SpellNumber = sAmount
			Exit Function
		End If

		' The amount goes through MyCDbl and back to text, so the separator search below sees a
		' normalised number. CStr writes the decimal separator of the current culture, which is
		' why both "." and "," are searched for.
		sAmount = CStr(MyCDbl(sAmount, ""))

		' Indices 1 to 12 hold the ruble digits and 13 to 14 the kopeck digits; index 0 is never
		' used. Parse and Declension read lShift + 1 to lShift + 3. Offsets 0, 3, 6 and 9 pick
		' billions, millions, thousands and units, and offset 11 lands on the two kopeck digits.
		ReDim aBytChar(14)	'--9(000'000'000'000.00) - максимальная сумма 15 знаков
		psaSemantic = Split(sCurrencyLevel1, ",")
		psaChange = Split(sCurrencyLevel2, ",")
		psaBillions = Split("миллиард,миллиарда,миллиардов", ",")
		psaMillions = Split("миллион,миллиона,миллионов", ",")
		psaThousands = Split("тысяча,тысячи,тысяч", ",")
		sResult = ""

		'-- Находим часть, содержащую только рубли
		i = InStr(sAmount, "=") + InStr(sAmount, "-") + InStr(sAmount, ".") + InStr(sAmount, ",")
		If i = 0 Then
			'-- sAmount - не содержит копеек
			sKopecks = "00"
			i = Len(sAmount) + 1
		Else
			'-- sAmount - содержит копейки
			sKopecks = Left(Mid(sAmount, i + 1, 2) & "00", 2)
        End If

		' The ruble part is always a 12-character string padded with zeros on the left, so
		' character k of sRubles matches element k of aBytChar.
		sRubles = Right("000000000000" & Mid(sAmount, 1, i - 1), 12)

		If Val(sRubles) < 0 Or Val(sRubles) > 999999999999.99# Then
			SpellNumber = "Cумма выходит за границы допустимого диапазона (0-999999999999.99)."
			Exit Function
		End If

		'--Заполняем массив aBytChar
		For i = 1 To 12
			aBytChar(i) = CByte(Val(Mid(sRubles, i, 1)))
		Next
		For i = 13 To 14
			aBytChar(i) = CByte(Val(Mid(sKopecks, i - 12, 1)))
		Next

		' Worked number: 2021 splits into groups 000, 000, 002 and 021. The thousands group reads
		' "две" and takes form 1, "тысячи". The units group reads "двадцать один" and takes form
		' 0, "рубль". Before FirstCharToCapital the words are "две тысячи двадцать один", followed
		' by "рубль" and "00 копеек".
		sPart1 = Parse(0, aBytChar, sRubles)
		If sPart1 > "" Then
			sPart1 = sPart1 & " " & psaBillions(Declension(0, aBytChar))
		End If
		sPart2 = Parse(3, aBytChar, sRubles)
		If sPart2 > "" Then sPart2 = sPart2 & " " & psaMillions(Declension(3, aBytChar))
		sPart3 = Parse(6, aBytChar, sRubles)
		If sPart3 > "" Then
			sPart3 = sPart3 & " " & psaThousands(Declension(6, aBytChar))
		End If
		sPart4 = Parse(9, aBytChar, sRubles)

		sResult = Trim(sPart1 & " " & sPart2 & " " & sPart3 & " " & sPart4)
		' An amount whose twelve ruble digits are all zero spells as "Ноль". Kopecks are still
		' added below.
		If sResult = "" Then
			sResult = "Ноль"
		End If

		sResult = FirstCharToCapital(Trim(sResult))
		' The parentheses wrap only the spelled words. The currency name and kopecks follow
		' outside them.
		If bWithParenthesis Then sResult = Chr(40) & sResult & Chr(41)

		If bShowCurrency Then
			' Declension(9) reads the last two ruble digits, so 11 to 14 rubles take the "рублей"
			' form while 21 takes "рубль".
			sCurrency = psaSemantic(Declension(9, aBytChar))
			sResult = Trim(sResult & " " & sCurrency)
		End If

		' Kopecks are always written as two digits, never spelled. With bShowZeroKopecks False
		' they are left out only when they are "00".
		If Not bShowZeroKopecks And sKopecks = "00" Then
			'Nothing
		Else
			sKopecks = Trim(sKopecks & " " & psaChange(Declension(11, aBytChar)))
			sResult = Trim(sResult & " " & sKopecks)
		End If
		SpellNumber = sResult
	End Function
	'-------------------------------------------------------------------------------
	' Procedure:		Parse
	' Created:			22.05.2009
	' Purpose:			Преобразует часть суммы (три разряда) в строку
	' In:				_lShift_ - смещение разряда (0 - миллиарды, 3 - миллионы,
	'					6 - тысячи, 9 - единицы)
	'					_a_bytChar_ - массив из 15 байт для хранения суммы
	'Procedure Calls:	Mid(), Val()
	'-------------------------------------------------------------------------------
	Private Function Parse( _
	   ByVal lShift As Integer, _
	   ByVal a_bytChar() As Byte, ByVal sNumber As String) As String
		Dim sTemp As String
		Dim psaUnits() As String, psaTwoUnits() As String, psaTeens() As String, psaTens() As String
		Dim psaHundreds() As String
		Dim sHundreds As String

		Parse = ""

		' Index 0 of the units, tens and hundreds lists is empty, so a zero digit adds no word.
		' The Trim calls below close the gaps this leaves.
		psaUnits = Split(",один,два,три,четыре,пять,шесть,семь,восемь,девять", ",")
		psaTwoUnits = Split(",одна,две,три,четыре,пять,шесть,семь,восемь,девять", ",")
		psaTeens = Split("десять,одиннадцать,двенадцать,тринадцать,четырнадцать,пятнадцать,шестнадцать,семнадцать,восемнадцать,девятнадцать", ",")
		psaTens = Split(",десять,двадцать,тридцать,сорок,пятьдесят,шестьдесят,семьдесят,восемьдесят,девяносто", ",")
		psaHundreds = Split(",сто,двести,триста,четыреста,пятьсот,шестьсот,семьсот,восемьсот,девятьсот", ",")


		' A group of three zeros returns an empty string, so SpellNumber adds no scale word for
		' it.
		If Val(Mid(sNumber, 1 + lShift, 3)) <> 0 Then
			sHundreds = psaHundreds(a_bytChar(1 + lShift))
			' A tens digit of 1 selects a teen word indexed by the units digit, so 13 gives
			' psaTeens(3), "тринадцать". psaTens(1) is therefore never used.
			If a_bytChar(2 + lShift) = 1 Then
				sTemp = psaTeens(a_bytChar(3 + lShift))
			Else
				' The feminine forms "одна" and "две" are used only for the thousands group
				' (lShift = 6), to agree with "тысяча". Every other group, rubles included, uses
				' the masculine list.
				sTemp = Trim(psaTens(a_bytChar(2 + lShift)) & " " & _
				IIf(lShift = 6, psaTwoUnits(a_bytChar(3 + lShift)), psaUnits(a_bytChar(3 + lShift))))
			End If

			Parse = Trim(sHundreds) & " " & Trim(sTemp)

		End If

		Parse = Trim(Parse)
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:		Declension
	' Created:			22.05.2009
	' Purpose:			Выбирает форму наименования разряда в зависимости от цифры
	' In:				_lShift_ - смещение разряда (0 - миллиарды, 3 - миллионы,
	'					6 - тысячи, 9 - единицы, 11 - копейки)
	'					_a_bytChar_ - массив из 15 байт для хранения суммы
	' Out:				Функция - индекс формы наименования:
	'						0: рубль, тысяча, миллион, миллиард
	'						1: рубля, тысячи, миллиона, миллиарда
	'						2: рублей, тысяч, миллионов, миллиардов
	'-------------------------------------------------------------------------------
	Private Function Declension( _
		ByVal lShift As Integer, _
			ByVal a_bytChar() As Byte) As Integer

		' A tens digit of 1 (11 to 19) always takes form 2. Otherwise the last digit decides: 1
		' gives form 0, 2 to 4 give form 1, and anything else, including 0, gives form 2.
		' Examples: 21 gives "рубль", 12 gives "рублей", 34 gives "рубля".
		If a_bytChar(2 + lShift) = 1 Then
			Declension = 2
		Else
			Select Case a_bytChar(3 + lShift)
				Case 1
					Declension = 0
				Case 2, 3, 4
					Declension = 1
				Case Else
					Declension = 2
			End Select
		End If
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	FindDate
	' Created:		08.09.2010
	' Purpose:		Находим дату в строке (в некоторых полях отправителей попадает)
	' In:			sText - текст (обычно - поле запроса/исходящего источника)
	'				sText2 = "" - дополнительный текст (обычно - поле Адресат запроса)
	'				sCharToSplitBy = " " - строка распадается на слова по пробелам
	'Procedure Calls: ReplaceCRs(), Split(), LikesAny(), GetMonthNumberByName(), 
	'				RemoveNonNumbers(), AbsDateFormat(), AbsDateTimeFormat()
	'-------------------------------------------------------------------------------
	Public Function FindDate(ByVal sText As String, Optional ByVal sText2 As String = "", _
						Optional ByVal sCharToSplitBy As String = " ") As String
		On Error Resume Next
		Const lDATE_LEN As Integer = 10
		Dim a_sWord() As String, lIterator As Integer, lFirstNumber As Integer, lSecondNumber As Integer
		FindDate = ""
		Dim sText_Local As String = sText
		' Unless the separator is itself a line break, line breaks are first replaced with spaces.
		If Not sCharToSplitBy = vbCr And Not sCharToSplitBy = vbLf And _
					  Not sCharToSplitBy = vbCrLf Then sText_Local = ReplaceCRs(sText_Local, " ", True)
		If sCharToSplitBy > "" Then
			a_sWord = Split(sText_Local, sCharToSplitBy)
		Else
			' An empty separator treats the whole text as a single word.
			ReDim a_sWord(0)
			a_sWord(0) = sText_Local
		End If

		If FindDate = "" Then
			For lIterator = 0 To UBound(a_sWord)
				' Words of 20 or more characters are skipped. The loop never exits early, so a
				' later match overwrites an earlier one and the last date-like word wins.
				If Len(a_sWord(lIterator)) < 20 Then
					' These patterns contain spaces, so they can match only when sCharToSplitBy is
					' not a space, for example when splitting on commas. The month name is read
					' from the third character on, and the day from the first two characters,
					' trimmed. The result is day/month/year.
					If LikesAny(a_sWord(lIterator), True, "# ?*? 20##", "## ?*? 20##") Then
						FindDate = Trim(Left(a_sWord(lIterator), 2)) & "/" & _
									GetMonthNumberByName(Mid(a_sWord(lIterator), 3)) & "/" & Right(a_sWord(lIterator), 4)
					ElseIf LikesAny(a_sWord(lIterator), True, "##.##.20##", "#.##.20##", "##-##-20##", "#-##-20##") Then
						lFirstNumber = CInt(RemoveNonNumbers(Left(a_sWord(lIterator), 2), "", "", "", "", "", ""))
						lSecondNumber = CInt(RemoveNonNumbers(Mid(a_sWord(lIterator), 3, 3), "", "", "", "", "", ""))
						' The first number comes from the first two characters and the second from
						' characters 3 to 5, with separators dropped. A value over 12 can only be
						' the day, which settles the order. When neither is over 12, the text is
						' read as day then month. Examples: "25.12.2023" gives "25/12/2023",
						' "12.25.2023" gives "25/12/2023", and "03.04.2024" gives "3/4/2024".
						If lFirstNumber > 12 And lFirstNumber <= 31 And lSecondNumber > 0 And lSecondNumber <= 12 Then
							FindDate = lFirstNumber & "/" & lSecondNumber & "/" & Right(a_sWord(lIterator), 4)
						ElseIf lSecondNumber > 12 And lSecondNumber <= 31 And lFirstNumber > 0 And lFirstNumber <= 12 Then
							FindDate = lSecondNumber & "/" & lFirstNumber & "/" & Right(a_sWord(lIterator), 4)
						Else
							FindDate = lFirstNumber & "/" & lSecondNumber & "/" & Right(a_sWord(lIterator), 4)
						End If
					ElseIf LikesAny(a_sWord(lIterator), True, "##:##") Then
						' A bare "hh:mm" word is taken as a time on today's date.
						FindDate = AbsDateFormat(Now, "", False, True, False) & " " & a_sWord(lIterator)
					End If
				End If
			Next
		End If
		If FindDate > "" Then
			' Results of up to 10 characters are plain dates. Longer ones carry the time added
			' above and are formatted as date and time.
			If Len(FindDate) <= lDATE_LEN Then
				FindDate = AbsDateFormat(FindDate, "", True, True, False)
			Else
				FindDate = AbsDateTimeFormat(FindDate, "", True, True, True, False)
			End If
		ElseIf sText2 > "" Then
			' sText2 is searched only when nothing was found in sText, and it is always split on
			' spaces.
			FindDate = FindDate(sText2, "", " ")
		End If
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	RemoveSpacesInNumbers
	' Purpose:		Удаляет пробелы как разделители тысяч, миллионов и т.д. в числах,
	'				содержащихся в тексте строки(см. описание входных и выходных аргументов)
	' In:			'*_sString*' - исходная строка
	'				*_bConsiderWholeWord* = True - относительно каждого числа,
	'					содержащегося в строке учитывается факт вхождения числа в
	'					полное слово
	' Out:			RemoveSpacesInNumbers - преобразованная строка
	'-------------------------------------------------------------------------------
	Public Function RemoveSpacesInNumbers(ByVal sString As String, _
										Optional ByVal bConsiderWholeWord As Boolean = True) As String
		Dim lSpace As Integer, sWholeWord As String
		RemoveSpacesInNumbers = sString

		' Each pass joins one digit-space-digit gap. With bConsiderWholeWord, the surrounding word
		' must be 1 to 3 digits, a space and 3 digits, and the first gap that is not ends the
		' whole loop. "цена 1 500 руб" gives "цена 1500 руб".
		Do While RemoveSpacesInNumbers Like "*# #*"
			lSpace = GetPatternIn(RemoveSpacesInNumbers, "# #", True, 1)
			If bConsiderWholeWord Then
				sWholeWord = GetWholeWord(RemoveSpacesInNumbers, Mid(RemoveSpacesInNumbers, lSpace, 3))
				If LikesAny(sWholeWord, True, "# ###", "## ###", "### ###") Then
					' Left keeps the digit before the space, and Mid resumes at the digit after
					' it.
					RemoveSpacesInNumbers = Left(RemoveSpacesInNumbers, lSpace) & _
						 Mid(RemoveSpacesInNumbers, lSpace + 2)
				Else
					Exit Do
				End If
			Else
				' Without the check, every digit-space-digit gap is closed, so "2 3" becomes "23".
				RemoveSpacesInNumbers = Left(RemoveSpacesInNumbers, lSpace) & _
										Mid(RemoveSpacesInNumbers, lSpace + 2)
			End If
		Loop
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	GetEndingNumber
	' Purpose:		Возвращает число, которым заканчивается строка-выражение,
	'				иначе - "0"
	' In:			sString - исходная строка
	' Procedure Calls: IsNumeric(), RemoveAllEndSubstrs(), LikesAny(), 
	'				RemoveAllEndNonNumbers(), RemoveAllStartSubstrs(), MyCDbl(), 
	'				ReplaceEndSubstrs()
	'-------------------------------------------------------------------------------
	Public Function GetEndingNumber(ByVal sString As String, _
							  Optional ByVal dblMultiplyBy As Double = 0) As String
		Dim lCount As Integer, sNumber As String, bStop As Boolean, sOne As String
		GetEndingNumber = ""

		' Fully numeric input is returned as given, without trimming or multiplying.
		If IsNumeric(sString) Then
			GetEndingNumber = sString
			Exit Function
		End If

		' Only the last 16 characters are examined.
		Dim sString_Trim_Right16 As String = Trim(Right(Trim(sString), 16))
		sNumber = RemoveAllEndSubstrs(sString_Trim_Right16, False, ".", ",", _
						  "/", "руб", "rur", "$", "usd", "eur", "у.е", _
						  "м.кв", "м. кв")
		' A trailing digit needs no stripping. "тыс" and "т" set the multiplier to 1000, and "млн"
		' sets it to 1000000. One or two trailing letters are dropped.
		If sNumber Like "*#" Then
		ElseIf LikesAny(sNumber, False, "*#тыс", "*# тыс", "*# тыс?", "*# тысяч", "*#т", "*# т") Then
			sNumber = RemoveAllEndNonNumbers(sNumber)
			dblMultiplyBy = 1000
		ElseIf LikesAny(sNumber, False, "*#млн", "*# млн") Then
			sNumber = RemoveAllEndNonNumbers(sNumber)
			dblMultiplyBy = 1000000
		ElseIf sNumber Like "*#[а-я]" Then
			Debug.Assert(sNumber Like "*#к")
			sNumber = Left(sNumber, Len(sNumber) - 1)
		ElseIf sNumber Like "*#[а-я][а-я]" Then
			Debug.Assert(sNumber Like "*#км")
			sNumber = Left(sNumber, Len(sNumber) - 2)
		Else
			' Anything else returns "0", not an empty string.
			GetEndingNumber = "0"
			Exit Function
		End If

		For lCount = Len(sNumber) To 1 Step -1
			sOne = Mid(sNumber, lCount, 1)
			If IsNumeric(sOne) Then
				GetEndingNumber = sOne & GetEndingNumber
			ElseIf sOne = "." Or sOne = "," Then
				' Only one separator is taken, and only while at most three digits have been
				' collected after it. Otherwise the scan stops.
				If bStop Then Exit For
				If Len(GetEndingNumber) > 3 Then Exit For
				If GetEndingNumber > "" Then
					GetEndingNumber = sOne & GetEndingNumber
					bStop = True
				End If
			ElseIf sOne = " " And GetEndingNumber = "000" Then
				GetEndingNumber = sOne & GetEndingNumber
			Else
				Exit For
			End If
		Next
		' A separator left at the front is removed.
		GetEndingNumber = RemoveAllStartSubstrs(GetEndingNumber, True, ".", ",")

		If dblMultiplyBy > 0 Then GetEndingNumber = CStr(MyCDbl(GetEndingNumber, "") * dblMultiplyBy)

		GetEndingNumber = CStr(MyCDbl(GetEndingNumber, ""))
		If GetEndingNumber Like "*[,.]*" Then
			' A zero fraction, ",00" or ".00", is removed from the end.
			GetEndingNumber = ReplaceEndSubstrs(GetEndingNumber, True, "", _
											",00", ".00")
		End If
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	GetStartingNumber
	' Version:		1.0.01
	' Purpose:		Возвращает число, с которого начинается строка-выражение, иначе - ""
	' In:			*_sString* - исходное выражение
	'				_bTisMentioned = False
	'Procedure Calls: Trim(), IsNumeric(), Mid(), Left(), ContainsAny(), MyCDbl(), LikesAny()
	'-------------------------------------------------------------------------------
	Public Function GetStartingNumber(ByVal sString As String, Optional ByVal bTisMentioned As Boolean = False) As String
		If sString = "" Then
			GetStartingNumber = ""
			Exit Function
		End If

		If IsNumeric(sString) Then
			GetStartingNumber = Trim(sString)
		Else
			Debug.Assert(Not Left(sString, 12) Like "*# #*")
			Dim lCount As Integer, sOne As String, sNumber As String = "", sString_Trim_L12 As String = Trim(Left(sString, 12))

			'--Допускаем в строке вначале перед числом два символа
			If sString_Trim_L12 Like "#*" Then
			ElseIf sString_Trim_L12 Like "?#*" Then
				' Up to two leading characters before the number are skipped, as in "№5" or "N 5".
				' Only the first 12 characters are looked at.
				sString_Trim_L12 = Mid(sString_Trim_L12, 2)
			ElseIf sString_Trim_L12 Like "??#*" Then
				sString_Trim_L12 = Mid(sString_Trim_L12, 3)
			Else
				GetStartingNumber = ""
				Exit Function
			End If

            For lCount = 1 To Len(sString_Trim_L12)
                sOne = Mid(sString_Trim_L12, lCount, 1)
                ' The number ends at the first character that is not a digit, dot or comma. A
                ' separator at its end is dropped.
                If Not IsNumeric(sOne) And Not sOne = "." And Not sOne = "," Then
                    sNumber = Left(sString_Trim_L12, lCount - 1)

                    If Right(sNumber, 1) = "." Or Right(sNumber, 1) = "," Then
                        sNumber = Left(sNumber, Len(sNumber) - 1)
                    End If

                    If ContainsAny(sNumber, False, ",", ".") Then
                        sNumber = CStr(MyCDbl(sNumber, ""))
                    End If

                    Dim sFollowChars As String = Trim(Mid(sString_Trim_L12, lCount))
                    '--Определяем, что за слово идет после числа
                    If LikesAny(sFollowChars, False, "тысяч[!А-я]*", "тыс[!А-я]*", "т[!А-я]*") Then
                        bTisMentioned = True
                    End If

                    If bTisMentioned Then
                        If IsNumeric(sNumber) Then
                            ' In thousands mode, a fractional number is multiplied by 1000, so 1.5
                            ' gives 1500.
                            If CDbl(sNumber) <> Int(CDbl(sNumber)) Then
                                sNumber = CDbl(sNumber) * 1000
                                Exit For
                            Else
                                ' Integers of up to four digits get "000" appended, so "15 тыс"
                                ' gives "15000". Longer integers are taken as already being in
                                ' units.
                                If Len(sNumber) >= 1 And Len(sNumber) <= 4 Then
                                    sNumber = sNumber & "000"
                                    Exit For
                                ElseIf Len(sNumber) > 4 And Len(sNumber) <= 6 Then
                                    sNumber = CLng(sNumber)
                                    Exit For
                                Else
                                    sNumber = CLng(sNumber)
                                    Exit For
                                End If
                            End If
                        End If

                    ElseIf Len(sNumber) >= 4 And Len(sNumber) <= 6 Then
                        sNumber = CDbl(sNumber)
                        Exit For
                    ElseIf CDbl(sNumber) = Int(CDbl(sNumber)) Then
                        sNumber = CLng(sNumber)
                        Exit For
                    Else
                        Exit For
                    End If
                End If
            Next

			GetStartingNumber = sNumber
		End If
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:		GetStartingDate
	' Created:			08.09.2011
	' Purpose:			Возвращает начальный фрагмент строки из символов, допустимых
	'					в дате; если это дата с точками-разделителями, не распознаваемая
	'					как дата, точки заменяются на "/"
	' In:				*_sString* - опробуемая строка
	' Procedure Calls:	Trim(), RemoveStartSubstrs(), IsChar(), IsDate()
	'-------------------------------------------------------------------------------
	Public Function GetStartingDate(ByVal sString As String) As String
		Dim lCount As Integer, sOne As String, sBeginString As String
		'--Удаляем возможные в выражении символы ",:-" в начале выражения
		sBeginString = Trim(RemoveStartSubstrs(Trim(sString), True, ":", "-", ",", "."))
		'--Сохраняем только символы допустимые для отрезка вначале строки "28-ое февраля,"
		For lCount = 1 To 32766
			' Characters IsChar accepts, with "." and "/" as extras, are kept from the start.
			sOne = Mid(sBeginString, lCount, 1)
			If Not IsChar(sOne, True, ".", "/", "") Then Exit For
		Next
		sBeginString = Left(sBeginString, lCount - 1)
		' A dd.mm.yyyy date followed by three or more characters is cut to its first 10:
		' "01.02.2023года" gives "01.02.2023".
		If sBeginString Like "##.##.####???*" Then sBeginString = Left(sBeginString, 10)

		' IsDate reads with the current culture. When the dotted form fails, the slashed form is
		' tried and returned.
		If IsDate(sBeginString) Then
			'--Строка начинается с даты
		ElseIf IsDate(Replace(sBeginString, ".", "/")) Then
			sBeginString = Replace(sBeginString, ".", "/")
		ElseIf Len(sBeginString) > 0 Then
			Debug.Assert(Not sBeginString Like "*#*")
		End If
		GetStartingDate = sBeginString
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	GetStartingFieldInExp
	' Purpose:		Возвращает поле, которым начинается строка, иначе - ""
	' In:			*_sExp* - строка
	'				*_bOnlyInBrachets* = False - обнаруживать поле только внутри [...]
	'Procedure Calls: StartsWith(), Trim(), Mid(), BeforeSubstr(), BeforePattern()
	'-------------------------------------------------------------------------------
	Public Function GetStartingFieldInExp(ByVal sExp As String, _
								  Optional ByVal bOnlyInBrachets As Boolean = False) As String
		On Error Resume Next
		GetStartingFieldInExp = ""
		' A bracketed name returns its content up to "]".
		If StartsWith(Trim(sExp), "[", True) Then
			GetStartingFieldInExp = Mid(Trim(sExp), 2)
            GetStartingFieldInExp = BeforeSubstr(GetStartingFieldInExp, "]", False, 1, True, True, False, 0)
        ElseIf Trim(sExp) Like "[A-zА-я]*" And Not bOnlyInBrachets Then
			GetStartingFieldInExp = BeforePattern(Trim(sExp), "[!A-zА-я0-9_]", False, 0, 1, True, False)
		End If
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	GetEndingFieldInExp
	' Purpose:		Возвращает поле, которым заканчивается строка, иначе - ""
	' In:			*_sExp* - строка
	'				*_bOnlyInBrachets* = False - обнаруживать поле только внутри [...]
	'Procedure Calls: EndsWith(), Trim(), Left(), Mid(), AfterSubstrRev(), AfterPatternRev()
	'-------------------------------------------------------------------------------
	Public Function GetEndingFieldInExp(ByVal sExp As String, _
								  Optional ByVal bOnlyInBrachets As Boolean = False) As String
		On Error Resume Next
		GetEndingFieldInExp = ""
		' A bracketed name at the end returns its content after the last "[".
		If EndsWith(Trim(sExp), "]", True) Then
			GetEndingFieldInExp = Left(Trim(sExp), Len(Trim(sExp)) - 1)
			GetEndingFieldInExp = AfterSubstrRev(GetEndingFieldInExp, "[", True, False, False, -1, 0)
		ElseIf Trim(sExp) Like "*[A-zА-я]" And Not bOnlyInBrachets Then
			GetEndingFieldInExp = Mid(AfterPatternRev(Trim(sExp), "[!A-zА-я0-9_]", False, True, True), 2)
		End If
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	GetNearbyField
	' Created:		24.01.2014
	' Purpose:		Возвращает первое поле в строке: содержимое [...] в начале строки
	'				или первое слово до пробела
	' In:			*_sString* - текст, подлежащий анализу
	'-------------------------------------------------------------------------------
	Public Function GetNearbyField(ByVal sString As String) As String
		Dim lPosition As Integer
		GetNearbyField = Trim(sString)
		' A leading "." is removed first, so ".[Name]" and ".Name" give the same field.
		GetNearbyField = RemoveStartSubstr(GetNearbyField, ".", True, False)
		If Left(GetNearbyField, 1) = "[" Then
			lPosition = InStr(GetNearbyField, "]")
			GetNearbyField = Mid(GetNearbyField, 2, lPosition - 2)
		Else
			GetNearbyField = BeforeSubstr(GetNearbyField, " ", True, 1, True, True, False, 0)
		End If
	End Function
	'-------------------------------------------------------------------------------
	' Procedure:	SpellNumberEx
	' Purpose:		Используется для преобразования числа _sAmount_ в строку
	' In:			_sAmount_ - число для преобразования
	'				_sSpellType_ - тип возвращаемой строки
	'Procedure Calls: LCase(), RemoveStartSubstr(), SpellNumber(), SpellDate()
	'-------------------------------------------------------------------------------
	Public Function SpellNumberEx(ByVal sAmount As String, Optional ByVal sSpellType As String = "") As String
		On Error Resume Next
		Dim sCurrencyLevel1 As String, sCurrencyLevel2 As String
		SpellNumberEx = ""

		'--Определяем тип возвращаемой строки
		Select Case LCase(RemoveStartSubstr(sSpellType, "_", False, False))
			Case "прописью", "spell"
				sCurrencyLevel1 = "рубль,рубля,рублей"
				sCurrencyLevel2 = "копейка,копейки,копеек"
				SpellNumberEx = SpellNumber(sAmount, True, True, sCurrencyLevel1, sCurrencyLevel2, False)
			Case "spellmoney"
				sCurrencyLevel1 = "рубль,рубля,рублей"
				sCurrencyLevel2 = "копейка,копейки,копеек"
				' Same currency forms as "spell", but with parentheses around the spelled words.
				SpellNumberEx = SpellNumber(sAmount, True, True, sCurrencyLevel1, sCurrencyLevel2, True)

            Case "spellnumber"
                ' Each ",," list splits into three empty forms, so Declension can still index
                ' them. The unit names come out empty, and Trim removes the spaces they leave.
                SpellNumberEx = SpellNumber(sAmount, False, False, ",,", ",,", False)

            Case "spellmeter", "spellmeters"
				SpellNumberEx = SpellNumber(sAmount, False, True, _
			  "метр,метра,метров", ",,", False)

			Case "spellsquaremeter", "spellsquaremeters"
				SpellNumberEx = SpellNumber(sAmount, False, True, _
			  "квадратный метр,квадратных метра,квадратных метров", ",,", False)

			Case "spellcubicmeter", "spellcubicalmeter", "spellcubicmeters", "spellcubicalmeters"
				SpellNumberEx = SpellNumber(sAmount, False, True, _
			  "кубический метр,кубических метра,кубических метров", ",,", False)

			Case "spelldate", "spelldatefull"
                ' CDate reads sAmount with the current culture. A value it cannot read raises an
                ' error, which On Error Resume Next skips, leaving the empty result.
                SpellNumberEx = SpellDate(CDate(sAmount), False)
            Case "spelldateshort"
                SpellNumberEx = SpellDate(CDate(sAmount), True)
        End Select
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	GetFirstFieldInExp
	' Created:		10.09.2009
	' Purpose:		Возвращает первое элементарное выражение (имя поля) в выражении
	' Out:			GetFirstFieldInExp = "" - элементарное выражение не обнаружено
	' In:			*_sExp* - выражение, подлежащее анализу
	' In/Out:		Возвращает 'lStartIn_out'* - начальная позиция найденного выражения
	'				Возвращает 'lEndIn_out'* - индекс следующего символа за элементарным 
	'				выражением в исходном выражении
	'Procedure Calls: Len(), Mid(), IsEngChar(), IsNumChar()
	'-------------------------------------------------------------------------------
    Public Function GetFirstFieldInExp(ByVal sExp As String, _
									Optional ByRef lStartIn_out As Integer = 0, _
									Optional ByRef lEndIn_out As Integer = 0) As String
		On Error Resume Next
		Dim bDoAccept As Boolean, lCount As Integer, sOne As String
		Dim sToReturn As String = "", sProduct As String = ""
        For lCount = 1 To Len(sExp)
			bDoAccept = False
			sOne = ""
			sOne = Mid(sExp, lCount, 1)
			If sToReturn = "" Then
				' A name starts only at an English letter. Digits and "_" are accepted only after
				' that.
				If IsEngChar(sOne) Then
					bDoAccept = True
					lStartIn_out = lCount
				End If
			Else
				If IsEngChar(sOne) Or IsNumChar(sOne) Or sOne = "_" Then
                    bDoAccept = True
                Else
                    sProduct = sToReturn
                    sToReturn = ""
                    If sProduct > "" Then
                        ' lEndIn_out is the position just after the name.
                        lEndIn_out = lCount
                        Exit For
                    End If
                End If
            End If

			If bDoAccept Then sToReturn = sToReturn & sOne
		Next

        ' When the name runs to the end, the loop leaves lCount at Len(sExp) + 1, and that is
        ' returned.
        If sProduct = "" And sToReturn > "" Then
            sProduct = sToReturn
            lEndIn_out = lCount
        End If
        ' When no name is found, both position arguments keep the caller's values.
        Return (sProduct)
    End Function

    '-------------------------------------------------------------------------------
    ' Procedure:	GetStartingExpressionInQuotes
    ' Created:		24.11.2010
    ' Purpose:		Возвращает выражение, ограниченное апострофами, если строка 
    '				начинается с этого выражения
    ' In:			_sSqlOrExp_ - выражение, подлежащее анализу
    ' Procedure Calls: Trim(), Left(), InStr()
    '-------------------------------------------------------------------------------
    Public Function GetStartingExpressionInQuotes(ByVal sSqlOrExp As String) As String
		On Error Resume Next
		Dim lPosition As Integer

		GetStartingExpressionInQuotes = Trim(sSqlOrExp)
		If Left(GetStartingExpressionInQuotes, 1) = Chr(39) Then
			' Returns the text from the opening apostrophe to the next one, both included. Without
			' a closing apostrophe, the whole trimmed string is returned.
			lPosition = InStr(2, GetStartingExpressionInQuotes, Chr(39))
			If lPosition > 0 Then
				GetStartingExpressionInQuotes = Left(GetStartingExpressionInQuotes, lPosition)
			End If
		Else
			GetStartingExpressionInQuotes = ""
		End If
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	IsFieldOrTableName
	' Created:		07.04.2007
	' Purpose:		Возвращает True, если выражение - поле или таблица
	' In:			*_sExp* - проверяемое выражение
	'				_sTableOfField_out - таблица или псевдоним таблицы в поле
	'				_sField_out - поле
	'Procedure Calls: Len(), Trim(), IsInBrackets(), RemoveBrackets(), Mid(), IsChar(),
	'				SubstringCount(), BeforeSubstr(), AfterSubstr()
	'-------------------------------------------------------------------------------
	Public Function IsFieldOrTableName(ByVal sExp As String, _
								Optional ByVal sTableOfField_out As String = "", _
								Optional ByVal sField_out As String = "") As Boolean
		On Error Resume Next
		Dim lIterator As Integer, sOne As String
		' Empty and one-character expressions are rejected, as are those starting with a digit.
		If Len(Trim(sExp)) <= 1 Then
			IsFieldOrTableName = False
			Exit Function
		End If
		If sExp Like "#*" Then
			IsFieldOrTableName = False
			Exit Function
		End If

		sTableOfField_out = ""
		sField_out = ""
		' Brackets around the whole expression are removed before the character check.
		If IsInBrackets(sExp, "[", "]", True) Then
			sExp = RemoveBrackets(sExp, "[", "]")
		End If
		For lIterator = 1 To Len(sExp)
			sOne = Mid(sExp, lIterator, 1)
			If Not IsChar(sOne, True, "_", ".", "") Then
				'--В выражение содержится символ отличный от допустимых
				IsFieldOrTableName = False
				Exit Function
			End If
		Next

		' Exactly one dot is allowed. The part before it is the table or alias and the part after
		' it the field. More dots are rejected.
		If sExp Like "*.*" Then
            '-- Ожидается fieldname или dbo.fieldname
            If SubstringCount(sExp, ".", False, Nothing) = 1 Then
                sTableOfField_out = BeforeSubstr(sExp, ".", False, 1, True, True, False, 0)
                sField_out = AfterSubstr(sExp, ".", False, 1, False, False, 1, 0)
            Else
                IsFieldOrTableName = False
                Exit Function
            End If
		End If
		IsFieldOrTableName = True
		If sField_out = "" Then
			sField_out = sExp
		End If
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	IsFieldName
	' Created:		09.01.2003
	' Purpose:		Возвращает True, если выражение - поле (название поля)
	' In:			*_sExp* - проверяемое выражение
	'Procedure Calls: Trim(), InStr()
	'-------------------------------------------------------------------------------
	Public Function IsFieldName(ByVal sExp As String) As Boolean
		On Error Resume Next
		If Trim(sExp) > "" Then
			If Not sExp Like "#*" Then
				' Names whose first three letters fit [tq][bd][lf] are left to IsTableName and are
				' never field names here.
				If Not sExp Like "[tq][bd][lf]*" Then
					If InStr(sExp, " ") = 0 Then
						If Not sExp Like "*[!A-zА-я0-9_]*" Then
							IsFieldName = True
						End If
					End If
				End If
			End If
		End If
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	IsTableName
	' Created:		08.04.2007
	' Purpose:		Возвращает True, если выражение - таблица
	' In:			*_sExp* - проверяемое выражение
	'Procedure Calls: Trim()
	'-------------------------------------------------------------------------------
	Public Function IsTableName(ByVal sExp As String) As Boolean
		On Error Resume Next
		If Trim(sExp) > "" Then
			If Not sExp Like "#*" Then
				'-- Обходим запись SELECT * FROM tblSomeTable (sName)
				If sExp Like "[tq][bd][lf]*" Then
					If Not sExp Like "*[!A-zА-я0-9_]*" Then
						IsTableName = True
					End If
				End If
			End If
		End If
	End Function

	'-------------------------------------------------------------------------------
	'Procedure:   IsName
    'Created:     01.05.2020
	'Purpose:     Возвращает True, если выражение - допустимое имя
	'In:          _sExp_ - проверяемое выражение
	'Procedure calls: Trim()
	'-------------------------------------------------------------------------------
	Public Function IsName(ByVal sExp As String) As Boolean
		On Error Resume Next
		If Trim(sExp) > "" Then
			If Not sExp Like "#*" Then
				' The first character must fall in the A-z range or be "_". Cyrillic letters are
				' allowed only after it.
				If Not sExp Like "[!0-9A-z_]*" Then	'-- Обходим запись select * from table (sname) 
					If Not sExp Like "*[!A-zА-я0-9_]*" Then
						IsName = True
					End If
				End If
			End If
		End If
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	RemoveRecordsCountInfo
	' Created:		27.11.2019
	' Purpose:		Удаляет в заголовке страницы перечня сущностей информацию
    '               о количестве записей вида " (27#/180#)" в конце заголовка
    ' In:			sCaption - текст заголовка
    ' Procedure Calls:	Trim(), BeforeSubstrRev()
    '-------------------------------------------------------------------------------
    Public Function RemoveRecordsCountInfo(ByVal sCaption As String) As String
        On Error Resume Next
        Dim sProduct As String = sCaption
        ' Only a title ending in " (" and ")" with digits around a slash is cut. The result is
        ' trimmed either way.
        If sProduct Like "* (*#/#*)" Then
            sProduct = BeforeSubstrRev(sProduct, " (", True, True)
        End If
        Return (Trim(sProduct))
    End Function

    '-------------------------------------------------------------------------------
    'Procedure:	Translit
    'Parameters:
    '	In:
    '	_sRussianText_ - исходный текст
    '	_bRemoveSpaces_ = False - убирать пробелы в строке
    '	Out:
    '	Translit - возвращает текст, в котором буквы русского алфавита заменены
    '	на соответствующие латинские символы
    'Purpose:  Translate Russian text to latin
    ' Procedure calls: Split(), Mid(), Replace()
    '-------------------------------------------------------------------------------
    Public Function Translit(ByVal sRussianText As String, Optional ByVal bRemoveSpaces As Boolean = False) As String
        Dim lCount As Integer, lIterator As Integer, sOne As String, a_sRus() As String, a_sEng() As String

        Dim bOne As Boolean
		Dim sTranslit As String = "", sNew As String = ""

		'--The replacement text for kyrillic chars
		a_sRus = Split("а|б|в|г|д|е|ё|ж|з|и|й|к|л|м|н|о|п|р|с|т|у|ф|х|ц|ч|ш|щ|ъ|ы|ь|э|ю|я" & _
							   "|А|Б|В|Г|Д|Е|Ё|Ж|З|И|Й|К|Л|М|Н|О|П|Р|С|Т|У|Ф|Х|Ц|Ч|Ш|Щ|Ъ|Ы|Ь|Э|Ю|Я", "|")
		' The two lists pair by index: 33 lowercase then 33 uppercase letters, 66 entries in all,
		' matching the loop bound of 65. Both lists must keep the same length and order. "ъ" gives
		' two apostrophes and "ь" one. Uppercase multi-letter results are all capitals, so "Ёлка"
		' gives "JOlka" and "Щука" gives "SCHuka".
		a_sEng = Split("a|b|v|g|d|e|jo|zh|z|i|j|k|l|m|n|o|p|r|s|t|u|f|kh|ts|ch|sh|sch|''|y|'|e|yu|ya" & _
							   "|A|B|V|G|D|E|JO|ZH|Z|I|J|K|L|M|N|O|P|R|S|T|U|F|KH|TS|CH|SH|SCH|''|Y|'|E|YU|YA", "|")

		For lCount = 1 To Len(sRussianText)
			bOne = False
			sOne = Mid(sRussianText, lCount, 1)
			For lIterator = 0 To 65
				If a_sRus(lIterator) = sOne Then
					sNew = a_sEng(lIterator)
					bOne = True
					Exit For
				End If
			Next
			If bOne Then
				sTranslit = sTranslit & sNew
			Else
				' Characters not in the list pass through unchanged.
				sTranslit = sTranslit & sOne
			End If
		Next

        If bRemoveSpaces Then
			sTranslit = Replace(sTranslit, " ", "")
		End If

		Return sTranslit
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:	GetStartingDbTableInExp
	' Purpose:		Возвращает таблицу базы данных, которой начинается выражение
	' In:			*_sExp* - исходное выражение
	'				*_bOnlyInBrachets* = False - искать таблицу только в скобках []
	'Procedure Calls: Trim(), BeforeSubstr(), Mid(), StartsWith(), BeforePattern()
	'-------------------------------------------------------------------------------
	Public Function GetStartingDbTableInExp(ByVal sExp As String, _
									  Optional ByVal bOnlyInBrachets As Boolean = False) As String
		On Error Resume Next
		Dim bFoundTable As Boolean, lPosition As Integer
		Dim sAbbreviation As String

		GetStartingDbTableInExp = Trim(sExp)
		sAbbreviation = BeforeSubstr(GetStartingDbTableInExp, ".", False, 1, True, True, False, lPosition)
		' "dbo", or a prefix of under 16 word characters before the dot, is treated as a schema or
		' alias and removed along with the dot.
		If sAbbreviation = "dbo" Then
			bFoundTable = True
		ElseIf Len(sAbbreviation) < 16 Then
			If sAbbreviation Like "*[!A-zА-я0-9_]*" Then
				Debug.Assert(True)
			Else
				'--Найдена таблица с таким псевдонимом => фильтруем по таблице
				bFoundTable = True
			End If
		End If
		If bFoundTable Then
			GetStartingDbTableInExp = Mid(GetStartingDbTableInExp, lPosition + 1)
		End If

		' What remains must be bracketed or start with a [tq][bd][lf] prefix; anything else
		' returns "".
		If StartsWith(GetStartingDbTableInExp, "[", True) Then
			GetStartingDbTableInExp = Mid(GetStartingDbTableInExp, 2)
			GetStartingDbTableInExp = BeforeSubstr(GetStartingDbTableInExp, "]", False, 1, True, True, False, 0)
		ElseIf GetStartingDbTableInExp Like "[tq][bd][lf]*" And Not bOnlyInBrachets Then
			GetStartingDbTableInExp = BeforePattern(GetStartingDbTableInExp, "[!A-zА-я0-9_]", False, 0, 1, True, False)
		Else
			GetStartingDbTableInExp = ""
		End If
	End Function

	'-------------------------------------------------------------------------------
	' Procedure:		IsCorrectFieldName
	' Created:			20.11.2013
	' Purpose:			Проверят является ли выражение допустимым именем поля в таблице
	'					или допустимым псевдонимом выражения в запросе
	' In:				*_sExp* - проверяемое выражение
    'Procedure Calls:	Trim(), LikesAny(), EqualsAny(), IsEngChar(), Len(), 
    '               	IsNumeric(), Mid(), MNumbers.CBoolPS()
    '-------------------------------------------------------------------------------
    Public Function IsCorrectFieldName(ByVal sExp As String) As Boolean
        On Error Resume Next
        Dim lIterator As Integer, sOne As String, sTemp As String

        If Trim(sExp) = "" Then
            Return False
        End If

        ' Date-format tokens "yyyy", "mm", "dd", "hh" and "ss" are rejected.
        If LikesAny(sExp, False, "yyyy", "mm", "dd", "hh", "ss") Then
            Return False
        End If

        If EqualsAny(sExp, "#", "''", """""") Then
            Return False
        End If

        sTemp = ""
        If Trim(sExp) > "" Then
            If Not sExp Like "#*" Then    '-- Обходим запись select * from table (sname)
                If Not sExp Like "[tq][bd][lf]*" Then
                    '-- Исключаем выражения, содержащие скобки, точку, запятую и т.д.
                    For lIterator = 1 To Len(sExp)
                        sOne = Mid(sExp, lIterator, 1)
                        If IsEngChar(sOne) Then
                            Debug.Assert(True)
                        ElseIf IsNumeric(sOne) Then
                            Debug.Assert(True)
                        Else
                            sTemp = "0"
                            Exit For
                        End If
                    Next
                    If sTemp = "" Then
                        sTemp = "1"
                    End If
                End If
            End If
        End If

        ' sTemp is "1" when the checked characters are all English letters or digits and "0" when
        ' one is not. It stays "" for names starting with a digit or with a [tq][bd][lf] prefix.
        ' CBoolPS turns it into the result.
        Return (CBoolPS(sTemp))
    End Function

    '-------------------------------------------------------------------------------
    ' Procedure:	IsCorrectVariableName
    ' Created:		02.08.2015
    ' Purpose:		Проверят является ли выражение допустимым именем
    '				переменной в выражении VBA
    ' In:			*_sExp* - проверяемое выражение
    'Procedure Calls:	Trim(), IsCorrectFieldName()
    '-------------------------------------------------------------------------------
    Public Function IsCorrectVariableName(ByVal sExp As String) As Boolean
        On Error Resume Next
        If Trim(sExp) > "" Then
            ' Accepts a lowercase letter followed by an uppercase one, as in "sName", and names
            ' with the "dt" prefix.
            If sExp Like "[a-z][A-Z]*" Then
                Return (True)
            ElseIf sExp Like "dt[A-Z]*" Then
                ' В WEP этой нотации соответствуют DateTime
                Return (True)
            Else
                ' Anything else must pass IsCorrectFieldName. A blank expression returns False.
                Return (IsCorrectFieldName(sExp))
            End If
        End If
    End Function
End Module
