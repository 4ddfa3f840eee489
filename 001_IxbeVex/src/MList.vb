Option Infer Off
Option Explicit On

Imports System.Drawing
Imports System.Web.UI.WebControls

''' <summary>
''' Some helpers take Object and call its members late bound, so a wrong control type fails only at
''' run time.
''' </summary>
Public Module MList

 ''' <summary>
 ''' Заполняет выпадающий список ddlA из оДатаТэйбл
 ''' </summary>
 ''' <param name="sDataMember">Имя члена в DataSet Устанавливать ТОЛЬКО если передается NameTable</param>
 ''' <param name="sDataValueField">Значение в DataTable для поля Value в коллекции Items List (не обязательно)</param>
 ''' <remarks>Обрабатывает случаи когда в ddlA передается DdlList или компонент CSP из состава pro.ext.csp либо другой подобный</remarks>
 Public Function FillDropDownOrList(ByRef ddlA As Object, ByRef oDataSourceOrDataTable As Object, _
                     Optional ByVal sDataMember As String = "", Optional ByVal sDataTextField As String = "", _
                     Optional ByVal sDataValueField As String = "", Optional ByVal bKeepCurrentText As Boolean = True, _
                     Optional ByVal bAddEmptyItem As Boolean = False, Optional ByVal sSelectedText As String = "", _
                     Optional ByVal sSelectedValue As String = "") As Integer
  ' Members are called late bound on Object. Any failing call is skipped and execution goes on, so
  ' the count is returned even if binding fails.
  On Error Resume Next
  Dim iItemsCountBefore As Integer, iItemsCountAfter As Integer, iSelectIndexResult As Integer
  ' TypeName gives the exact runtime class name. A typed DataSet or DataTable subclass does not
  ' match these cases and leaves sDataMember and sDataTextField as passed.
  Dim sTypeName As String = TypeName(oDataSourceOrDataTable)
  ' This is read before DataBind, which rebuilds the items and drops the selection.
  Dim sTextBefore As String = ddlA.Text

  ' Without an explicit member, the first table and its first column are the defaults.
  If sDataMember = "" Then
   If sTypeName = "DataSet" Then
    sDataMember = oDataSourceOrDataTable.Tables(0).TableName
    If sDataTextField = "" Then sDataTextField = oDataSourceOrDataTable.Tables(0).Columns(0).ColumnName
   ElseIf sTypeName = "DataTable" Then
    sDataMember = oDataSourceOrDataTable.TableName
    If sDataTextField = "" Then sDataTextField = oDataSourceOrDataTable.Columns(0).ColumnName
   End If
  End If

  ddlA.DataMember = sDataMember
  ddlA.DataTextField = sDataTextField
  ' With no value field given, Value repeats the text column.
  ddlA.DataValueField = IIf(sDataValueField > "", sDataValueField, sDataTextField)
  ddlA.DataSource = oDataSourceOrDataTable

  ddlA.DataBind()

  ' The empty item is inserted after DataBind, which rebuilds the items unless
  ' AppendDataBoundItems is set. It also comes before the selection below, so found indexes
  ' already count it.
  If bAddEmptyItem Then ddlA.Items.Insert(0, "")

  iItemsCountBefore = ddlA.Items.Count
  If iItemsCountBefore = 0 Then Debug.Assert(True)

  On Error Resume Next

  ' Priority is explicit text first, then value, then the text held before binding.
  If sSelectedText > "" Then
   ' For a ListControl, Text is the selected value, so this matches item values. Values equal the
   ' texts unless sDataValueField was given.
   ddlA.Text = sSelectedText
  ElseIf sSelectedValue > "" Then
   iSelectIndexResult = ddlA.Items.IndexOf(ddlA.Items.FindByValue(sSelectedValue))
   ' This is -1 when no item has the value.
   ddlA.SelectedIndex = iSelectIndexResult
  ElseIf bKeepCurrentText And sTextBefore > "" Then
   ddlA.Text = sTextBefore
  End If

  iItemsCountAfter = ddlA.Items.Count

  ' The count includes the empty item when one was added.
  Return iItemsCountAfter
 End Function

 ''' <summary>
 ''' Заполняет выпадающий список ddlP из коллекции соответствующих элементов коллекции коллекций oCollection
 ''' </summary>
 ''' <param name="sDataValueField">Поле/свойство Value в коллекции Items List (не обязательно)</param>
 ''' <remarks>Специализированный аналог FillDropDownOrList()</remarks>
 Public Sub FillDropDownOrList(ByRef ddlA As System.Web.UI.WebControls.DropDownList, _
               ByVal oItemsCollection As ListItemCollection, ByVal sDataTextField As String, _
               Optional ByVal sDataValueField As String = "", Optional ByVal bKeepCurrentText As Boolean = True, _
               Optional ByVal bAddEmptyItem As Boolean = False)
  Dim oX As Object, sText As String
  Dim sTextBefore As String = ddlA.Text

  Select Case TypeName(oItemsCollection)
   Case "ListItemCollection"
    For Each oX In oItemsCollection
     sText = oX.Text
     ' Items are appended without clearing. Add(String) gives an item whose Value equals its Text.
     ddlA.Items.Add(sText)
    Next
   Case "DataRowCollection"
    For Each oX In oItemsCollection
     sText = oX(sDataTextField)
     ddlA.Items.Add(sText)
    Next
   Case Else
    Debug.Assert(False, "ДОРАБОТАТЬ")
  End Select

  If bAddEmptyItem Then ddlA.Items.Insert(0, "")

  ' Text sets the selected value, so it has to be among the items. An absent value raises an error
  ' that is not trapped here.
  If bKeepCurrentText And sTextBefore > "" Then ddlA.Text = sTextBefore
 End Sub

 ''' <summary>
 ''' Заполняет выпадающий список ddlP из коллекции соответствующих строк коллекции строк таблицы oCol
 ''' </summary>
 ''' <param name="sDataValueField">Поле/свойство Value в коллекции Items List (не обязательно)</param>
 ''' <remarks>Специализированный аналог FillDropDownOrList()</remarks>
 Public Sub FillDropDownOrList(ByRef ddlA As System.Web.UI.WebControls.DropDownList, _
               ByVal oItemsCollection As DataRowCollection, ByVal sDataTextField As String, _
               Optional ByVal sDataValueField As String = "", Optional ByVal bKeepCurrentText As Boolean = True, _
               Optional ByVal bAddEmptyItem As Boolean = False)
  Dim oX As Object, sText As String
  Dim sTextBefore As String = ddlA.Text

  Select Case TypeName(oItemsCollection)
   Case "ListItemCollection"
    For Each oX In oItemsCollection
     sText = oX.Text
     ddlA.Items.Add(sText)
    Next
   Case "DataRowCollection"
    For Each oX In oItemsCollection
     sText = oX(sDataTextField).ToString
     ddlA.Items.Add(sText)
    Next
   Case Else
    Debug.Assert(False, "ДОРАБОТАТЬ")
  End Select

  If bAddEmptyItem Then ddlA.Items.Insert(0, "")

  If bKeepCurrentText And sTextBefore > "" Then ddlA.Text = sTextBefore
 End Sub

 ''' <summary>
 ''' Заполняет список элементов Items списка заданного как ListBox или DropDownList набором строковых значений a_sValues
 ''' </summary>
 Public Sub FillItemsInList(ByRef lstA As DropDownList, ByVal ParamArray a_sValues() As String)

  lstA.Items.Clear()

  Dim iI As Integer

  ' An empty ParamArray gives UBound -1, so the list is only cleared.
  For iI = 0 To UBound(a_sValues)
   lstA.Items.Add(a_sValues(iI))
  Next
 End Sub

 ''' <summary>
 ''' Заполняет список lstP строками из строки sFullString
 ''' </summary>
 ''' <param name="sFullString">Исходная строка</param>
 ''' <param name="sDelim">Разделитель элементов исходной строки</param>
 ''' <returns>Количество элементов в lstP </returns>
 Public Function FillListBoxByFullString(ByRef lstA As Object, ByVal sFullString As String, _
                                        Optional ByVal sDelim As String = "~") As Integer

  lstA.Items.Clear()
  Dim arrItemValuePairs() As String = Split(sFullString, sDelim)

  Dim iI As Integer, iResult As Integer
  Dim bCheck As Boolean
  Dim sPair As String

  For iI = 0 To UBound(arrItemValuePairs)
   sPair = ""
   bCheck = False

   sPair = arrItemValuePairs(iI)
   ' Entries ending in |1 are added with the flag cut off, and entries ending in |0 are skipped.
   ' Entries with no flag are always added. For example, "A|1~B|0~C" adds A and C and returns 2.
   If sPair Like "*|[01]" Then
    If sPair Like "*|1" Then
     bCheck = True
     sPair = Left(sPair, Len(sPair) - 2)
    End If
   Else
    bCheck = True
   End If

   If bCheck Then
    Dim sText As String, sValue As String, iPosAfterSeparator As Integer

    If Contains(sPair, "|", False, iPosAfterSeparator) Then
     sText = Left(sPair, iPosAfterSeparator - 1)
     sValue = Mid(sPair, iPosAfterSeparator + 1)
     ' Only the part after the separator is added; the text part is dropped.
     sPair = sValue
    End If

    lstA.Items.Add(sPair)

    ' The list was cleared, so this equals the final item count.
    iResult = iResult + 1
   End If
  Next

  FillListBoxByFullString = iResult
 End Function

 ''' <summary>
 ''' Заполняет список ddlX строками из строки sFullString. Элементы списка, если надо,
 ''' содержит только элемент (например для ComboBox.Text=144)
 ''' </summary>
 ''' <param name="sFullString">Исходная строка</param>
 ''' <param name="sDelim">Разделитель элементов исходной строки</param>
 Public Sub FillDropDownByFullString(ByRef ddlA As System.Web.UI.WebControls.DropDownList, _
                                     ByVal sFullString As String, _
                                     Optional ByVal sDelim As String = "~", _
                                     Optional ByVal bConsiderCurrentValueInTip As Boolean = False, _
                                     Optional ByVal bAddEmptyItem As Boolean = False)
  ddlA.Items.Clear()

  Dim arrItemValuePairs() As String = Split(sFullString, sDelim)

  Dim iI As Integer
  For iI = 0 To UBound(arrItemValuePairs)
   ' Entries are added as they are; no |flag or text|value parsing happens here.
   ddlA.Items.Add(arrItemValuePairs(iI))
  Next

  ' По ИСХОДНОЙ задаче, нужно ставить выбранной емкость, соответствующую строке в Tooltip
  If bConsiderCurrentValueInTip Then
   If ddlA.ToolTip Like "Text:*" Then
    Dim sText As String, iIndex As Integer
    ' The text must be read before the tooltip is rewritten on the next line.
    sText = AfterSubstr(ddlA.ToolTip, "Text:", True, 1, False, False, 1, 0)
    ddlA.ToolTip = BeforeSubstr(ddlA.ToolTip, "Text:", True, 1, True, True, False, 0)
    iIndex = GetListIndexByText(ddlA, sText)
    ' A text with no match by text or value leaves the selection as it was.
    If iIndex > -1 Then ddlA.SelectedIndex = iIndex
   End If
  End If

  ' Selection is stored on the item, so inserting the empty item here keeps the same item
  ' selected, now one index higher.
  If bAddEmptyItem Then ddlA.Items.Insert(0, "")
 End Sub

 ''' <summary>
 ''' Возвращает строку, включающую все цвета, определенные датой sDelim
 ''' </summary>
 ''' <param name="iUsualSystemOrBoth">Определяет, какого типа цвета включать (обычные/системные)</param>
 Public Function GetColors(Optional ByVal sDelim As String = ";", Optional ByVal iUsualSystemOrBoth As Integer = 0) As String
  'iUsualSystemOrBoth:
  ' 0 - все
  ' 1 - обычные
  ' 2 - системные

  Dim sResult As String = ""

  For Each sColor As String In KnownColor.GetNames(GetType(KnownColor))
   Dim oColor As KnownColor
   Dim bAdd As Boolean

   oColor = DirectCast([Enum].Parse(GetType(KnownColor), sColor), KnownColor)
   ' Usual colours are kept for 0 or 1, system colours (Color.IsSystemColor) for 0 or 2.
   If Not Color.FromKnownColor(oColor).IsSystemColor Then
    bAdd = iUsualSystemOrBoth = 0 Or iUsualSystemOrBoth = 1
   Else
    bAdd = iUsualSystemOrBoth = 0 Or iUsualSystemOrBoth = 2
   End If

   ' The delimiter goes only between names; no match gives "".
   If bAdd Then sResult = IIf(sResult > "", sResult + sDelim, "") + sColor
  Next
  GetColors = sResult
 End Function




#Region "============================= ПРОЦЕДУРЫ ДЛЯ ВЫПАДАЮЩИХ СПИСКОВ (dropdown list) =========================="
 ''' <summary>
 ''' Заполняет ddlP парами строк из массива пар, получается из строк разделенных |
 ''' </summary>
 Public Sub FillItemsByPairs(ByRef ddlA As DropDownList, ByVal ParamArray a_sPairs() As String)
  Dim iPrevItemsCount As Integer = ddlA.Items.Count

  ddlA.Items.Clear()

  Dim iI As Integer, sPair As String, sText As String, sValue As String, oItemToAdd As ListItem

  For iI = 0 To UBound(a_sPairs)
   sPair = ""
   sPair = ""
   sPair = a_sPairs(iI)
   Dim iPosAfterSeparator As Integer

   ' An entry without | becomes an item whose Value equals its Text. An entry with | is split into
   ' separate text and value.
   If Contains(sPair, "|", False, iPosAfterSeparator) Then
    sText = AfterSubstr(sPair, "|", False, 1, False, False, 1, 0)
    sValue = BeforeSubstr(sPair, "|", False, 1, True, True, False, 0)
    oItemToAdd = New ListItem(sText, sValue)
   Else
    oItemToAdd = New ListItem(sPair)
   End If

   ddlA.Items.Add(oItemToAdd)
  Next
 End Sub

 ''' <summary>
 ''' Заполняет список элементов Items списка ddlX строками из строки sFullString
 ''' </summary>
 ''' <param name="sFullString">Исходная строка</param>
 ''' <param name="sDelim">Разделитель элементов исходной строки</param>
 ''' <returns>Количество элементов в ddlX </returns>
 ''' <remarks>
 ''' Элементы из sFullString могут иметь вид "" или ""|[01]
 ''' В последнем случае элемент получает отметку в соответствии с этим значением
 ''' </remarks>
 Public Function FillComboByFullString(ByRef ComboOrListBox As ListControl, _
                ByVal sFullString As String, Optional ByVal sDelim As String = "", _
                Optional ByVal sDoNotAddPattern1 As String = "", _
                Optional ByVal sDoNotAddPattern2 As String = "", Optional ByVal bSorted As Boolean = False, _
                Optional ByVal bCheckAll As Boolean = False) As Integer
  Dim iI As Integer, iPosAfterSeparator As Integer, sDelimToUseHere As String, oX As ListItem, sText As String, sValue As String
  Dim iCountAfter As Integer, iSelectedIndexBefore As Integer, iItemsCountBefore As Integer
  Dim arrItemValuePairs() As String
  Dim sStatus As String, sXMLObjectName As String

  ' This returns before Items.Clear, so an empty source leaves the existing items and selection
  ' untouched.
  If sFullString = "" Then Return 0
  sXMLObjectName = TypeName(ComboOrListBox)

  ' The previous index is kept so it can be restored once the items are rebuilt.
  iSelectedIndexBefore = ComboOrListBox.SelectedIndex
  iItemsCountBefore = ComboOrListBox.Items.Count

  ComboOrListBox.Items.Clear()
  If sDelim = "" Then
   sDelimToUseHere = GetDelim(sFullString, "~")
  Else
   sDelimToUseHere = sDelim
  End If

  arrItemValuePairs = Split(sFullString, sDelimToUseHere)

  For iI = 0 To UBound(arrItemValuePairs)
   Dim sTextForTip As String

   sTextForTip = ""
   sText = ""
   sStatus = ""
   sTextForTip = arrItemValuePairs(iI)
   ' Entries matching either Like pattern are skipped and not counted.
   If sDoNotAddPattern1 > "" And sTextForTip Like sDoNotAddPattern1 Then
    Debug.Assert(True)
    GoTo next_item
   End If
   If sDoNotAddPattern2 > "" And sTextForTip Like sDoNotAddPattern2 Then
    Debug.Assert(True)
    GoTo next_item
   End If

   ' The check flag is stripped before the text|value split, so "Red|r|1" becomes the checked pair
   ' "Red|r".
   If sTextForTip Like "*|[10]" Then
    sStatus = Right(sTextForTip, 1)
    sTextForTip = Left(sTextForTip, Len(sTextForTip) - 2)
   End If

   If Contains(sTextForTip, "|", False, iPosAfterSeparator) Then
    sText = AfterSubstr(sTextForTip, "|", False, 1, False, False, 1, 0)
    sValue = BeforeSubstr(sTextForTip, "|", False, 1, True, True, False, 0)
    oX = New ListItem(sText, sValue)
   Else
    oX = New ListItem(sTextForTip)
   End If

   ComboOrListBox.Items.Add(oX)
   ' The flag is a string: "1" converts to True and "0" to False.
   If sStatus > "" Then ComboOrListBox.Items(ComboOrListBox.Items.Count - 1).Selected = sStatus
   ' This runs after the flag, so bCheckAll overrides a |0 flag.
   If bCheckAll Then ComboOrListBox.Items(ComboOrListBox.Items.Count - 1).Selected = True
   iCountAfter = iCountAfter + 1
next_item:
  Next

  ' Setting SelectedIndex clears every other selection. A CheckBoxList is skipped so that the
  ' checks set from the |1 flags and from bCheckAll are kept.
  If sXMLObjectName <> "CheckBoxList" Then
   If ComboOrListBox.SelectedIndex <> iSelectedIndexBefore Then ComboOrListBox.SelectedIndex = iSelectedIndexBefore
  End If

  ' This counts added items only; skipped entries are left out.
  Return iCountAfter
 End Function

 ''' <summary>
 ''' Заполняет список ddlX Items условными (операторами). Не разделяет группы управляющими элементами.
 ''' </summary>
 Public Sub FillOperators(ByRef ddlA As DropDownList, Optional ByVal bAddEmptyItem As Boolean = False)
  ' The six symbols have text equal to value; the word operators are pairs.
  FillItemsByPairs(ddlA, "=", "<>", ">", ">=", "<", "<=", _
           "Contains|Содержит", "Not contains|Не содержит", _
           "Starts with|Начинается с", "Not starts with|Не начинается с", _
           "Ends with|Кончается на", "Not ends with|Не кончается на", _
           "LIKE", "NOT LIKE")

  ' This is inserted after FillItemsByPairs, which clears the list.
  If bAddEmptyItem Then ddlA.Items.Insert(0, "")
 End Sub

#End Region
#Region "============================= ПРОЦЕДУРЫ ДЛЯ СПИСКОВ ================================="
 ''' <summary>
 ''' Возвращает строку, в котороый заменяет в строке sValue знаки ' на последовательность ку в JS 
 ''' </summary>
 Public Function ReplaceSingleQuotesJS(ByVal sValue As String) As String
  ' This is for use inside a single-quoted JS literal. "it's" becomes
  ' it'+String.fromCharCode(39)+'s, so the quote ends one literal, is added as a character, and a
  ' new literal starts.
  Return Replace(sValue, "'", "'+String.fromCharCode(39)+'", , , vbBinaryCompare)
 End Function
#End Region

#Region "Подпрограммы для выпадающих спиоск-таблиц CheckBoxListTable ВЫСТАВЛЯЮТ ВТОРИЧНЫЕ ЗНАЧЕНИЯ ОБЪЕКТОВ (дата)."

 ''' <summary>
 ''' Устанавливает текущий выбранный элемент в ddlP в точном соответствии с аргументом sSoughtText,
 ''' и, если sSeletText не задан, в точном соответствии аргументом sSoughtValue
 ''' </summary>
 ''' <param name="lstA">Выпадающий список</param>
 ''' <param name="sSoughtText">Искомый текст</param>
 ''' <remarks>Если точное значение не найдено и bIfNotFoundSelectLast не задан, выбора не производится</remarks>
 Public Function SetDropDownCurrentItem(ByRef lstA As DropDownList, Optional ByVal sSoughtText As String = "", Optional ByVal sSoughtValue As String = "", Optional ByVal bIfNotFoundSelectLast As Boolean = False) As Boolean

  Dim bRetVal As Boolean
  Dim oItem As ListItem = Nothing

  ' Дополнительная проверка
  If sSoughtText > "" Then
   oItem = lstA.Items.FindByText(sSoughtText)
  ElseIf sSoughtValue > "" Then
   oItem = lstA.Items.FindByValue(sSoughtValue)
  End If

  If oItem IsNot Nothing Then
   ' A DropDownList cannot render with two selected items, so the old selection is cleared before
   ' the found item is marked.
   lstA.ClearSelection()
   oItem.Selected = True
   bRetVal = True
  ElseIf bIfNotFoundSelectLast Then
   ' On an empty list this sets -1. The result stays False here; only an exact match returns True.
   lstA.SelectedIndex = lstA.Items.Count - 1
  End If

  Return bRetVal
 End Function


 ''' <summary>
 ''' Возвращает строку, включающую текст всех отмеченных элементов списка lstP в исходном порядке,
 ''' дополнительно разделенных sDelim
 ''' </summary>
 ''' <param name="sDelim">Разделитель элементов в строке</param>
 ''' <param name="sAddEnding">Добавляется в конце каждого элементаы</param>
 Public Function GetChecked(ByRef lstA As CheckBoxList, Optional ByVal sDelim As String = ";", Optional ByVal sAddEnding As String = "") As String
  Dim sResult As String = "", iI As Integer, sText As String
  For iI = 0 To lstA.Items.Count - 1
   If lstA.Items(iI).Selected Then
    sText = lstA.Items(iI).Text
    ' A text holding the delimiter would be split in two when read back by SetChecked.
    Debug.Assert(Not Contains(sText, sDelim, False, 0))
    ' The delimiter goes between items and sAddEnding after every item. Checked A and B with ";"
    ' and "*" give "A*;B*".
    sResult = IIf(sResult > "", sResult + sDelim, "") + sText + sAddEnding
   End If
  Next
  Return sResult
 End Function

 ''' <summary>
 ''' Выставляет в списке CheckBoxListTable lstP элементы, соответствующие значений в sString,
 ''' разделенных sDelim, отвечающих значениям Text или Value, в зависимости от состяния bCompareValue 
 ''' Для остальных элементов снимает выставление
 ''' </summary>
 ''' <param name="sDelim">Разделитель</param>
 ''' <param name="bExitIfEmptyString">Если sString  пустая строка, просто снимает выставления с всех элементов
 '''  и выходит из процедуры</param>
 Public Sub SetChecked(ByRef lstA As CheckBoxList, ByVal sString As String, Optional ByVal sDelim As String = "", Optional ByVal bExitIfEmptyString As Boolean = False, Optional ByVal bCompareValue As Boolean = False)

  ' Whitespace-only input counts as empty. SelectedIndex -1 clears every check.
  If Trim(sString) = "" And bExitIfEmptyString Then
   lstA.SelectedIndex = -1
   Exit Sub
  End If

  ' Every item is cleared first, so after the call only the listed entries are checked.
  If lstA.Items.Count > 0 Then UncheckAllItems(lstA, False)

  If sDelim = "" Then sDelim = GetColDelim(sString, ";")

  Dim iI As Integer, sText As String, sValue As String
  For iI = 0 To lstA.Items.Count - 1
   sText = lstA.Items(iI).Text
   sValue = lstA.Items(iI).Value
   If bCompareValue Then
    ' Both sides are wrapped in the delimiter so that only whole entries match. With "a;bc", item
    ' "bc" is checked but "b" is not. Like wildcards (*, ?, #, [) inside an item still act as
    ' patterns.
    If sDelim + sString + sDelim Like "*" + sDelim + sValue + sDelim + "*" Then
     lstA.Items(iI).Selected = True
    End If
   Else
    If sDelim + sString + sDelim Like "*" + sDelim + sText + sDelim + "*" Then
     lstA.Items(iI).Selected = True
    End If
   End If
  Next
 End Sub

 Public Sub CheckAllItems(ByRef lstA As CheckBoxList)
  ' A disabled list is left as it is.
  If lstA.Enabled = False Then Exit Sub
  Dim iI As Integer
  For iI = 0 To lstA.Items.Count - 1
   lstA.Items(iI).Selected = True
  Next
 End Sub

 Public Sub UncheckAllItems(ByRef lstA As CheckBoxList, Optional ByVal bKeepCurrentItem As Boolean = False)
  On Error Resume Next
  Dim iI As Integer, iSelectedIndex As Integer
  iSelectedIndex = lstA.SelectedIndex
  For iI = 0 To lstA.Items.Count - 1
   lstA.Items(iI).Selected = False
  Next
  If bKeepCurrentItem Then
   ' Setting SelectedIndex clears all checks and marks one item. With bKeepCurrentItem, only the
   ' lowest previously checked item stays checked.
   lstA.SelectedIndex = iSelectedIndex
  Else
   lstA.SelectedIndex = -1
  End If
 End Sub

 Public Function GetListIndexByText(ByRef oComboOrListBox As Object, ByVal oText As Object) As Integer
  Dim iResult As Integer = -1, sText As String

  sText = GetValid(oText, "", False)
  Dim iI As Integer, iListIndex As Integer

  ' The first match wins.
  For iI = 0 To oComboOrListBox.Items.Count - 1
   If oComboOrListBox.Items(iI).Text = sText Then
    iResult = iI
    Exit For
   End If
  Next

  ' This falls back to a value match, so an item can be found by its value when no text equals the
  ' string.
  If iResult = -1 Then
   iListIndex = oComboOrListBox.Items.IndexOf(oComboOrListBox.Items.FindByValue(sText))
   If iListIndex > -1 Then iResult = iListIndex
  End If

  Return iResult
 End Function

 Public Function GetListIndexByValue(ByRef oComboOrListBox As System.Web.UI.WebControls.DropDownList, _
                                     ByVal oValue As Object) As Integer
  Dim iResult As Integer = -1, sValue As String

  sValue = GetValid(oValue, "", False)

  Dim iI As Integer

  For iI = 0 To oComboOrListBox.Items.Count - 1
   If oComboOrListBox.Items(iI).Value = sValue Then
    iResult = iI
    Exit For
   End If
  Next

  Return iResult
 End Function

 Public Function GetListIndexByPattern(ByVal oComboOrListBox As Object, ByVal sPattern As String, Optional ByVal bMatchCase As Boolean = False) As Integer
  Dim iResult As Integer = -1

  Dim iI As Integer
  For iI = 0 To oComboOrListBox.Items.Count - 1
   If bMatchCase Then
    If oComboOrListBox.Items(iI).Text Like sPattern Then
     iResult = iI
     Exit For
    End If
   Else
    ' Matching is case-insensitive because both sides are lowered; the pattern keeps its Like
    ' wildcards.
    If LCase(oComboOrListBox.Items(iI).Text) Like LCase(sPattern) Then
     iResult = iI
     Exit For
    End If
   End If
  Next

  Return iResult
 End Function

 Public Function GetCheckBoxListFullString(ByVal lstA As CheckBoxList, _
                                           Optional ByVal sRowDelim As String = vbCr, _
                                           Optional ByVal sColDelim As String = "|", _
                                           Optional ByVal bAddSelected As Boolean = True, _
                                           Optional ByVal bTakeTextOrValue As Boolean = False) As String
  Dim iI As Integer, oItem As ListItem, sValue As String, sResult As String, sCurrentString As String

  sResult = ""
  For iI = 0 To lstA.Items.Count - 1
   oItem = Nothing
   sCurrentString = ""
   sValue = ""
   oItem = lstA.Items(iI)
   ' True takes the Text, False the Value.
   If bTakeTextOrValue Then
    sCurrentString = oItem.Text
   Else
    sCurrentString = oItem.Value
   End If
   Debug.Assert(oItem.Text >= "")
   Debug.Assert(oItem.Value >= "")
   If bAddSelected Then
    ' CInt(True) is -1, so Abs gives 1 for checked and 0 for unchecked. A checked item with value
    ' v yields "v|1" with the default delimiter.
    sValue = Math.Abs(CInt(oItem.Selected))
    sCurrentString = sCurrentString + sColDelim + sValue
   End If
   ' Rows are separated by vbCr by default. Such "value|1" rows can be read back by
   ' FillComboByFullString with the same row delimiter.
   sResult = IIf(sResult > "", sResult + sRowDelim, "") + sCurrentString
  Next
  Return sResult
 End Function

 Public Function GetListFullString(ByVal lstA As ListBox, Optional ByVal sDelim As String = "|") As String
  Dim iI As Integer, sText As String, sResult As String = ""
  For iI = 0 To lstA.Items.Count - 1
   sText = ""
   sText = lstA.Items(iI).Text
   sResult = IIf(sResult > "", sResult + sDelim, "") + sText
  Next
  Return sResult
 End Function

 Public Sub UncheckByPattern(ByVal lstA As CheckBoxList, ByVal sPattern As String, Optional ByVal bMatchCase As Boolean = True)
  ' A missing list is ignored. Matching items are only unchecked, never checked.
  If lstA Is Nothing Then Exit Sub
  Dim iI As Integer
  For iI = 0 To lstA.Items.Count - 1
   If bMatchCase Then
    If lstA.Items(iI).Text Like sPattern Then
     lstA.Items(iI).Selected = False
    End If
   Else
    If UCase(lstA.Items(iI).Text) Like UCase(sPattern) Then
     lstA.Items(iI).Selected = False
    End If
   End If
  Next
 End Sub

 ''' <param name="iListIndex">Номер текущей выставленной строки</param>
 ''' <param name="bEnforceIfLessItems">заполняет элементы укороченного списка пустыми строками, чтбы соответствовать текущему списку</param>
 ''' <param name="bSorted">сортировать список</param>
 ''' <param name="bNotEmpty">Если True, добавляет в список только непустые элементы</param>
 Public Sub FillComboByDataTable(ByVal oComboOrListBox As Object, ByVal dtA As DataTable, Optional ByVal sSelectedText As String = "", Optional ByVal iListIndex As Integer = -1, Optional ByVal bEnforceIfLessItems As Boolean = False, Optional ByVal bSorted As Boolean = False, Optional ByVal sField As String = "", Optional ByVal sItemDataField As String = "", Optional ByVal bNotEmpty As Boolean = False, Optional ByVal bCheckAll As Boolean = False, Optional ByVal bAddEmptyItem As Boolean = False, Optional bOnlyNumeric As Boolean = False)
  Dim iI As Integer, iCountBefore As Integer, sTextRead As String, bNumericType As Boolean
  iCountBefore = oComboOrListBox.Items.Count
  ' The list is cleared before the table checks, so a missing or empty table leaves it empty.
  If iCountBefore > 0 Then oComboOrListBox.Items.Clear()

  If dtA Is Nothing Then Exit Sub
  If dtA.Rows.Count = 0 Then Exit Sub
  ' The empty item is added only when the table has rows.
  If bAddEmptyItem Then oComboOrListBox.Items.Add("")

  If sField = "" Then sField = dtA.Columns(0).ColumnName
  ' Sorting sets DefaultView.Sort on the caller's table, and it stays in effect after return. The
  ' loop reads the view, so items follow that order.
  If bSorted Then dtA.DefaultView.Sort = (sField) + " ASC"
  For iI = 0 To dtA.DefaultView.Count - 1
   sTextRead = GetValid(dtA.DefaultView(iI).Item(sField).ToString, "", False)
   If sTextRead = "" And bNotEmpty Then Continue For

   If bOnlyNumeric Then
    Dim sColumnName As String = ""
    ' Numeric filtering uses each row's FieldType value when that column is reported, otherwise
    ' the data type name of sField's column.
    If FieldExistsInDataTable(dtA, "FieldType", sColumnName, "") Then
     bNumericType = NumericFieldType(dtA.DefaultView(iI).Item("FieldType").ToString, False, False, False)
    Else
     bNumericType = NumericFieldType(dtA.Columns(sField).DataType.Name, False, False, False)
    End If
   Else
    bNumericType = True
   End If

   If bNumericType Then
    oComboOrListBox.Items.Add(sTextRead)
    If bCheckAll Then
     oComboOrListBox.Items(oComboOrListBox.Items.Count - 1).Selected = True
    End If
   End If
  Next

  If bEnforceIfLessItems Then
   'ВЫРАВНИВАЕМ по количеству строк предыдущий отброр по умолчанию
   If oComboOrListBox.Items.Count < iCountBefore And oComboOrListBox.Items.Count < 8 Then
    For iI = 1 To iCountBefore - oComboOrListBox.Items.Count
     oComboOrListBox.Items.Add("")
    Next
   End If
  End If

  If sSelectedText > "" Then
   ' Text sets the selected value; items were added as strings, so value and text agree.
   ' iListIndex counts the empty item when one was added.
   oComboOrListBox.Text = sSelectedText
  ElseIf iListIndex > -1 Then
   oComboOrListBox.SelectedIndex = iListIndex
  End If
 End Sub


#End Region
End Module
