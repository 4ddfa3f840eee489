''' <summary>
''' Formatting and parsing helpers for the wider program. MyFormat turns a value into display text:
''' a Yes/No word for booleans, numbers with a fixed count of decimals, Russian day.month.year
''' dates, ISO dates and times. It picks its branch from the field type, or from a date-like format
''' string when no type is given. IsSimpleBooleanExpression uses GetCompareOperator to find an
''' operator and its position, and calls itself on the parts of AND/OR chains.
''' RefreshDetailsToolbarByFullString splits a settings string into lines, passes each to
''' ParseToolbarLine and applies the visibility flags to the buttons. Most routines use On Error
''' Resume Next, so a failing statement is skipped and the outputs keep their reset or partial
''' values.
''' </summary>
Public Module MMisc

    ''' <summary>
    ''' Swaps two strings in place through ByRef, using a temporary copy.
    ''' </summary>
    Public Sub ExchangeValues(ByRef sVariable1 As String, ByRef sVariable2 As String)
       Dim sTemp As String

       sTemp = sVariable1
       sVariable1 = sVariable2
       sVariable2 = sTemp
    End Sub
    

    'Returns:   formatted string if the field type is number, date, datetime
    ' 01.06.11 - corrected date to the russian date format (digit.Nth.digit)
    Public Function MyFormat(ByVal oValue As Object, _
                  ByVal sFormat As String, _
                  Optional ByVal sFieldType As String = "") As String
                  
       ' 26.06.2012
       Dim lDay As Integer
       Dim lDivisor As Integer
       Dim lMin As Integer
       Dim lHour As Integer
       Dim lIn As Integer
       Dim lSec As Integer
       Dim lMonth As Integer
       Dim lYear As Integer
       Dim sAdd As String
       Dim sAfterDot As String
       Dim sDayOftWeek As String
       Dim sOut As String
       Dim sDivisor As String
       Dim sDelim As String
       Dim sRight As String
       Dim sTime As String
       Dim sTimeFormat As String
       Dim sHHMM As String
       Dim bInteger As Boolean
       Dim sNumberFormat As String
                  
       ' A DBNull value returns an empty string before any format test, so null database fields
       ' show blank.
       If IsDBNull(oValue) Then
          Return ""
       End If
                  
       'Request 145  2/10/09   MyFormat перезаполняет правильный формат
       ' неправильный.  Пока мы делаем самые простые форматы,  те,
       ' которые легко определяются по строке формата
       sTime = ""
       ' The type is inferred only when the caller gives none. The ? in each pattern matches any
       ' one separator, so "YYYY-MM-DD hh:mm" and "DD.MM.YY" are both treated as DateTime.
       If sFieldType = "" Then
          If LikesAny(sFormat, False, "YYYY?MM?DD*", _
                                      "DD?MM?YY*") Then
             sFieldType = "DateTime"
          End If
       End If
         
       ' The Boolean field type wins over any format string. Any value not equal to True gives the
       ' "No" word.
       If sFieldType = "Boolean" Then
          sOut = IIf(oValue = True, "Да", "Нет")
       ElseIf sFormat = "" Then
         ' With no format, the value's own ToString is used, which follows the current culture.
         sOut = oValue.ToString 'CStr(Auto-Formatting)
       ElseIf sFormat = "N" Then
         ' Strings are converted with MyCDbl first, so Format applies the numeric "N" pattern to a
         ' number and not to text.
         If TypeName(oValue) = "String" Then
            oValue = MyCDbl(oValue)
         End If
         sOut = Format(oValue, sFormat)
       ElseIf DateTimeFieldType(sFieldType) Then
         'Formatting date or datetime value
         sOut = ""
         bInteger = True
         If ContainsAny(sFormat, False, "d", "M", "y", "h", "s") Then
            bInteger = True   'do not round up
         End If
       
         'make cases for the russian date format
         If LikesAny(sFormat, False, "DD?MM?YY*", _
                               "DD?MM?YYYY") Then
            If TypeName(oValue) = "String" Then
               oValue = MyCDate(oValue)
            End If
            lYear = Year(oValue)
            lMonth = Month(oValue)
            lDay = Microsoft.VisualBasic.Day(oValue)
            ' A format such as "DD.MM.YYYY HH:MM" passes the outer pattern but neither inner one,
            ' so sOut stays empty and the block below handles it.
            If UCase(sFormat) Like "DD?MM?YY" Then
               sOut = Right("0" & lDay, 2) & "." & Right("0" & lMonth, 2) & "." & _
                                      Right(lYear, 2)
            ElseIf UCase(sFormat) Like "DD?MM?YYYY" Then
               sOut = Right("0" & lDay, 2) & "." & Right("0" & lMonth, 2) & "." & _
                                      Right(lYear, 4)
            End If
            lIn = Weekday(oValue, FirstDayOfWeek.Sunday)
            sDayOftWeek = WeekdayName(lIn, False, FirstDayOfWeek.System)
         End If
            
         'Change to UCase(sFormat) to have it work with 'Day' etc
         If sOut = "" Then
            If UCase(sFormat) Like "DD?MM?YYYY*" Then
               If TypeName(oValue) = "String" Then
                  oValue = MyCDate(oValue)
               End If
               lYear = Year(oValue)
               lMonth = Month(oValue)
               lDay = Microsoft.VisualBasic.Day(oValue)
               sOut = Right("0" & lDay, 2) & "." & Right("0" & lMonth, 2) & "." & _
                                      Right(lYear, 4)
               lIn = Weekday(oValue, FirstDayOfWeek.Sunday)
               sDayOftWeek = WeekdayName(lIn, False, FirstDayOfWeek.System)
               ' Everything from character 11 onward is the part after the ten-character date. For
               ' "DD.MM.YYYY HH:MM" and a value at 14:07 on 5 March 2011, the result is
               ' "05.03.2011 14:07".
               If Mid(sFormat, 11) > "" Then
                  'May be Time
                  Debug.Assert(True)
                  sHHMM = Trim(Mid(sFormat, 11))
                  lHour = Hour(oValue)
                  lMin = Minute(oValue)
                  lSec = Second(oValue)
                  If UCase(sHHMM) = "HH:MM" Then
                     sTime = Right("0" & lHour, 2) & ":" & _
                                    Right("0" & lMin, 2)
                  ElseIf UCase(sHHMM) = "HH:MM:SS" Then
                     sTime = Right("0" & lHour, 2) & ":" & _
                                    Right("0" & lMin, 2) & ":" & _
                                    Right("0" & lSec, 2)
                  End If
                  sOut = sOut & " " & sTime
                  ' Returns at once, so the later ISO and time-only checks cannot overwrite the
                  ' combined date and time.
                  Return sOut
               End If
            End If
            ' Time-only formats use the 24-hour .NET "HH" pattern. For HH:MM the first five
            ' characters are kept, so "09:05:30" becomes "09:05".
            If UCase(sFormat) = "HH:MM:SS" Then
                ' A time-only format gives the time of oValue.
                sOut = Format(MyCDate(oValue), "HH:mm:ss")
            ElseIf UCase(sFormat) = "HH:MM" Then
                sOut = Format(MyCDate(oValue), "HH:mm:ss")
                sOut = Left(sOut, 5)
            End If
            
            ' ISO order is year-month-day with "-" between parts, for example "2011-03-05". Unlike
            ' the Russian branch it does not return early after adding the time, so the final Trim
            ' still runs.
            If UCase(sFormat) Like "YYYY?MM?DD*" Then
               If TypeName(oValue) = "String" Then
                  oValue = MyCDate(oValue)
               End If
               lYear = Year(oValue)
               lMonth = Month(oValue)
               lDay = Microsoft.VisualBasic.Day(oValue)
               sOut = lYear & "-" & Right("0" & lMonth, 2) & "-" & _
                               Right("0" & lDay, 2)
               Debug.Assert(sOut Like "####-##-##")
               lIn = Weekday(oValue, FirstDayOfWeek.Sunday)
               sDayOftWeek = WeekdayName(lIn, False, FirstDayOfWeek.System)
               
               ' The same time suffix rule as above: the text after character 10 selects HH:MM or
               ' HH:MM:SS.
               If Mid(sFormat, 11) > "" Then
                  Debug.Assert(True)
                  sHHMM = Trim(Mid(sFormat, 11))
                  lHour = Hour(oValue)
                  lMin = Minute(oValue)
                  lSec = Second(oValue)
                  If UCase(sHHMM) = "HH:MM" Then
                     sTime = Right("0" & lHour, 2) & ":" & _
                                    Right("0" & lMin, 2)
                  ElseIf UCase(sHHMM) = "HH:MM:SS" Then
                     sTime = Right("0" & lHour, 2) & ":" & _
                                    Right("0" & lMin, 2) & ":" & _
                                    Right("0" & lSec, 2)
                  End If
                  sOut = sOut & " " & sTime
               End If
            End If
            
            ' This exact lower-case comparison gives the same output as the upper-case check
            ' above.
            If sFormat = "hh:mm:ss" Then
                sOut = Format(MyCDate(oValue), "HH:mm:ss")
            ElseIf sFormat = "hh:mm" Then
                sOut = Format(MyCDate(oValue), "HH:mm:ss")
                sOut = Left(sOut, 5)
            End If
         End If
       Else
         ' Numeric path for custom formats. sOut first holds the plain MyCDbl conversion, and that
         ' is what is returned when the format part does not match "0.0*".
         sOut = MyCDbl(oValue)
         sAdd = AfterSubstr(sFormat, "0", False, 1, False, True, 1)
         If LikesAny(sAdd, True, "0.0*") Then
            sDivisor = AfterDot(sAdd)
            ' The length of the text that AfterDot returns sets the number of decimal places.
            ' Three digits make 2.5 come out as "2.500".
            lDivisor = Len(sDivisor)
            
            sOut = Format(MyCDbl(oValue), "0." & StrDup(lDivisor, "0"))
            ' The separator is read from Format's own output, trying ',' and '.', so a culture
            ' that writes a comma keeps it.
            sDelim = GetNearestSubstr(sOut, ",", ".")
            sRight = BeforeSubstr(sOut, sDelim, False, 1, True, True, False)
            sAfterDot = AfterSubstr(sOut, sDelim, False, 1, False, False, 1)
            ' The result is rebuilt from the integer part, the separator and the fraction padded
            ' with zeros, then cut to lDivisor digits. This keeps trailing zeros at exactly the
            ' requested width.
            sOut = sRight & sDelim & MyLeft(sAfterDot & "00000", lDivisor, True)
         End If
       End If
       
       ' A debug-only hook that does not change the returned value.
       If ContainsAny(sOut, False, "YY", "MM", "DD") Then
          Debug.Assert(True)
       End If
       
       ' Trim removes any leading or trailing spaces from the chosen branch.
       MyFormat = Trim(sOut)

    End Function

    
    ''' <summary>
    ''' Returns the machine name from My.Computer.Name in upper case.
    ''' </summary>
    Function GetComputerName(Optional ByVal bToUpper As Boolean = True) As String
      Dim sFQDN As String
      Dim sHostName As String
      ' 27.10.16
      sFQDN = My.Computer.Name
      sHostName = sFQDN
      GetComputerName = UCase(sHostName)
      
    End Function
    
    'Как свойство работает на 64-bit XP, но не работает на 64-bit Win7
    Function GetWorkgroupName() As String
      Dim myWorkgroup As String
      On Error Resume Next
      'get the Workgroup name
      '17.04.2010
      'Win7: "Domain_has_no_workgroup"
      myWorkgroup = CreateObject("WScript.Network").UserDomain 'CreateObject!!
      GetWorkgroupName = myWorkgroup
      Debug.Assert(InStr(myWorkgroup, "X64") = 0)
      GetWorkgroupName = myWorkgroup
    End Function


    '
    ' First receiving table name, second table name
    '
    Function IsPairTables(ByVal sTableOrQdf1 As String, ByVal sTableOrQdf2 As String) As Boolean
       On Error Resume Next
       ' Both names must be non-empty, otherwise the result stays False. Comparison starts at the
       ' fourth character, so a three-character prefix is ignored: "tblOrders" and "qdfOrders"
       ' pair.
       If sTableOrQdf1 > "" And sTableOrQdf2 > "" Then
          'tbl- qdf-
          IsPairTables = (Mid(sTableOrQdf1, 4) = Mid(sTableOrQdf2, 4))
       End If
    End Function


    ''' <summary>
    ''' Returns True when the expression is a single comparison, or a chain of simple comparisons
    ''' joined by AND/OR, and reports the operator and its trimmed operands. When both operands are
    ''' literals (numbers or quoted text), the comparison is evaluated and its own truth is returned
    ''' instead.
    ''' </summary>
    Function IsSimpleBooleanExpression(ByVal sExpression As String, _
                  Optional ByVal bOnlyIfWithBrackets As Boolean = False, _
                  Optional ByRef sOperator_out As String = "", _
                  Optional ByRef sLeft_out As String = "", _
                  Optional ByRef sRight_out As String = "") As Boolean
       'Определить что сложное логическое выражения читается как одна строка
       On Error Resume Next
       
       Dim lIn As Integer
       Dim bOk As Boolean
       Dim arr() As String
       Dim lIn_Operator As Integer
       Dim sResult As String = ""
       
       ' Outputs are cleared first so callers see empty values on every early exit.
       sOperator_out = ""
       sLeft_out = ""
       sRight_out = ""
       
       If sExpression = "" Then
          Return False
       End If
       
       'Remove all pairs of matching parentheseses in the expression
       sExpression = RemoveParentheses(sExpression, "(", ")")
    
       'Replace content of all pairs of matching parentheseses
       'in the expression into 'X'
       sExpression = ReplaceContentInParenthesesWithChars(sExpression, True, "X")
    
       ' lIn_Operator receives the position at which GetCompareOperator found its match. Operands
       ' are split around it.
       sOperator_out = GetCompareOperator(sExpression, lIn_Operator)
    
       If sOperator_out > "" Then
          'Expression contains the compare operator...
          If SubstringCount(sExpression, sOperator_out, False, Nothing) = 1 And UBound(MySplitExpressionByAndOr(ReplaceContentInQuotesWithChars(sExpression), "")) = 0 Then
             'but does not contain AND, OR, NOR, XOR, etc.
             sResult = "1"
             If lIn_Operator > 0 Then
                ' For "Qty >= 5" the left operand is "Qty" and the right is "5", with ">=" skipped
                ' by its length.
                sLeft_out = Trim(Left(sExpression, lIn_Operator - 1))
                sRight_out = Trim(Mid(sExpression, lIn_Operator + Len(sOperator_out)))
             
                If sOperator_out > "" And Not UCase(Trim(sOperator_out)) = "LIKE" Then
                   ' Number against number, quoted text against number, or quoted against quoted
                   ' are evaluated through CompareTwoValues. Quotes are removed only in the last
                   ' case.
                   If (IsNumeric(sLeft_out) And IsNumeric(sRight_out)) _
                   Or (IsInQuotes(sLeft_out, False, False) And IsNumeric(sRight_out)) Then
                      sResult = MyAbs(CompareTwoValues(sLeft_out, _
                                                 sRight_out, sOperator_out, "", False))
                   ElseIf (IsInQuotesOrInApostrophes(sLeft_out, False) And _
                    IsInQuotesOrInApostrophes(sRight_out, False)) Then
                      sResult = MyAbs(CompareTwoValues(RemoveQuotes( _
                         sLeft_out, False, False), RemoveQuotes(sRight_out, False, False), _
                         sOperator_out, "", False))
                   End If
                End If
             End If
          Else
             Debug.Assert(Day(Now) = 30)
             ' Several operators or an AND/OR chain: each part is checked recursively. The first
             ' part that is not simple gives "0", and if all parts pass the result is "1". The
             ' recursive calls use the default outputs, so this call's operator and operands are
             ' not overwritten.
             arr = MySplitExpressionByAndOr(sExpression)
             For lIn = 0 To UBound(arr)
                bOk = IsSimpleBooleanExpression(arr(lIn))
                If Not bOk Then
                   sResult = "0"
                   Exit For
                End If
             Next
             If sResult = "" Then
                sResult = "1"
             End If
          End If
       End If
    
       ' With no operator found, sResult stays empty and CBoolPS decides the result from that
       ' empty string.
       If sResult = "" Then
          If ContainsAny(sExpression, False, " LIKE ") Then
             Debug.Assert(Day(Now) = 11)
          End If
       End If
       
       IsSimpleBooleanExpression = CBoolPS(sResult)
    
    End Function

   ''' <summary>
   ''' Search order sets priority: "&gt;=" and "&lt;=" are tried before "=" so they are not reported
   ''' as a bare "=". The single-character forms need spaces around them, and for those the returned
   ''' position is the leading space. Zero means no operator was found.
   ''' </summary>
   Function GetCompareOperator(ByVal sExp As String, _
                     Optional ByRef lIn_out As Integer = 0) As String
      'Определяет вхождение в строку sExp одного
      ' из операторов сравнения, некоторого выражения
      ' 1. Вернуть первый оператор сравнения, найденный в строке
      ' поддерживаемые операторы сравнения: =, <, >, <=, >=, <>
      ' NOTE:  " > " and " < " must have spaces on each side
      
      On Error Resume Next
      
      lIn_out = 0
      Dim lIn As Integer
      Dim sOperator As String
      sOperator = ""
      
      lIn = InStr(sExp, ">=")
      If lIn > 0 Then
         sOperator = ">="
      End If
      If lIn = 0 Then
         lIn = InStr(sExp, "<=")
         If lIn > 0 Then
            sOperator = "<="
         End If
      End If
      If lIn = 0 Then
         lIn = InStr(sExp, "=")
         If lIn > 0 Then
            sOperator = "="
         End If
      End If
      If lIn = 0 Then
         lIn = InStr(sExp, "<>")
         If lIn > 0 Then
            sOperator = "<>"
         End If
      End If
      If lIn = 0 Then
         lIn = InStr(sExp, " > ")
         If lIn > 0 Then
            sOperator = ">"
         End If
      End If
      If lIn = 0 Then
         lIn = InStr(sExp, " < ")
         If lIn > 0 Then
            sOperator = "<"
         End If
      End If
      lIn_out = lIn
      GetCompareOperator = sOperator
   End Function

   ''' <summary>
   ''' A toolbar line holds nine "|"-separated fields: key, caption, tooltip, image, visible,
   ''' enabled, command, parameter, hotkey.
   ''' </summary>
   Sub ParseToolbarLine(ByVal sToolbarLine As String, _
                     Optional ByRef sKey_out As String = "", _
                     Optional ByRef sCaption_out As String = "", _
                     Optional ByRef sToolTip_out As String = "", _
                     Optional ByRef sImage_out As String = "", _
                     Optional ByRef bVisible_out As Boolean = False, _
                     Optional ByRef bEnabled_out As Boolean = False, _
                     Optional ByRef sCommand_out As String = "", _
                     Optional ByRef sParameter_out As String = "", _
                     Optional ByRef sHotKey_out As String = "")
   'Parse toolbar button line of settings
   'Returns the button properties from | delimited substrings

      On Error Resume Next
      
      ' All outputs are reset so values from a previous line never carry over to the caller's
      ' shared variables.
      sKey_out = ""
      sCaption_out = ""
      sToolTip_out = ""
      sImage_out = ""
      bVisible_out = False
      bEnabled_out = False
      sCommand_out = ""
      sParameter_out = ""
      sHotKey_out = ""
      
      If Trim(sToolbarLine) = "" Then
         Exit Sub
      End If
      
      Dim arrValues() As String

      'Extract properties/values
      'it is assumed that toolbar button line is not empty and contains correct
      'property values separated by delimeter
      arrValues = Split(sToolbarLine, "|", , vbBinaryCompare)

      'Assert we have a full list
      Debug.Assert(UBound(arrValues) = 8)
      
      ' If the line has fewer than nine fields, the out-of-range reads are skipped by On Error
      ' Resume Next. The fields that are present are filled and the rest keep their reset values.
      sKey_out = arrValues(0)
      sCaption_out = arrValues(1)
      ' Replaces this one caption with a shorter form of the same words.
      If sCaption_out = "Добавить много" Then
         sCaption_out = "Доб. много"
      End If
         
      sToolTip_out = arrValues(2)
      sImage_out = arrValues(3)
      bVisible_out = CBoolPS(arrValues(4))
      bEnabled_out = CBoolPS(arrValues(5))
      sCommand_out = arrValues(6)
      sParameter_out = arrValues(7)
      sHotKey_out = arrValues(8)
   End Sub
   
    ''' <summary>
    ''' Applies the Visible flags from a settings string to the details toolbar buttons, which are
    ''' late-bound Objects.
    ''' </summary>
    Sub RefreshDetailsToolbarByFullString(ByVal sDetailsToolbarFullString As String, _
                  ByRef btnSaveAndReturn As Object, _
                  ByRef btnSave As Object, _
                  ByRef btnReturn As Object, _
                  ByRef Reset1 As Object)
          'Korrigieren detailsToolbar values by user settings
          On Error Resume Next

          ' An empty string leaves all buttons untouched.
          If Trim(sDetailsToolbarFullString) = "" Then
             Exit Sub
          End If
          
          Dim sKey As String 'Default ""
          Dim sCaption As String 'Default ""
          Dim sToolTip As String 'Default ""
          Dim sImage As String 'Default ""
          Dim bVisible As Boolean 'Default False
          Dim bEnabled As Boolean ' Default False
          Dim sCommand As String 'Default ""
          Dim sParameter As String 'Default ""
          Dim sHotKey As String
          
          Dim sToolbarLine As String 'Variable to contain current line in the toolbar lines string
          
          Dim arrToolbar() As String
          Dim sDelim As String
          Dim i As Integer

          sKey = ""
          sCaption = ""
          sToolTip = ""
          sImage = ""
          bVisible = False
          bEnabled = False
          sCommand = ""
          sParameter = ""
          sHotKey = ""
          
          ' GetDelim is given "~" and chooses the line separator used for the split.
          sDelim = GetDelim(sDetailsToolbarFullString, "~")
          arrToolbar = Split(sDetailsToolbarFullString, sDelim, , vbBinaryCompare)
          
          For i = 0 To UBound(arrToolbar)
              sToolbarLine = ""
              sToolbarLine = arrToolbar(i)
              'Парсим строки описания панели
              ParseToolbarLine(sToolbarLine, sKey, sCaption, sToolTip, _
                     sImage, bVisible, bEnabled, sCommand, sParameter, _
                     sHotKey)
              ' Only the keys OK, Apply and Cancel have an effect, and other lines are ignored.
              ' Cancel sets both btnReturn and Reset1. If a key appears twice, the later line
              ' wins.
              If sKey = "OK" Then
                  btnSaveAndReturn.Visible = bVisible
              ElseIf sKey = "Apply" Then
                  btnSave.Visible = bVisible
              ElseIf sKey = "Cancel" Then
                  btnReturn.Visible = bVisible
                  Reset1.Visible = bVisible
              End If
          Next
      End Sub


End Module
