''' <summary>
''' Generates browser JavaScript as VB strings: each public function returns a block of script
''' function definitions joined by carriage returns, with no script tags, for a page to embed. The
''' blocks depend on each other at run time. ReadTag and WriteTag call the string helpers from
''' GetCommonFunctions, and the highlight block calls WriteTag, so they must be emitted onto the
''' same page. The blocks share state through elements looked up by id, such as hidTag,
''' hidCurrentRow and hidSubTableTab. Grid ids and prompt texts are pasted straight into
''' single-quoted JavaScript literals, so callers must pass values without single quotes or line
''' breaks.
''' </summary>
Public Module MJavaScript

    ''' <summary>
    ''' Each flag appends one or more JavaScript functions, and all flags false returns an empty
    ''' string. Dependencies are not added automatically: ReadTag needs BeforeSubstr and
    ''' AfterSubstr, WriteTag also needs InStr and Right, and CheckEditMask needs Mid. The caller
    ''' must set those flags as well. Order inside the string does not matter, because JavaScript
    ''' hoists function declarations within one script block.
    ''' </summary>
    Public Function GetCommonFunctions( _
        Optional ByVal bLeft As Boolean = False, _
        Optional ByVal bRight As Boolean = False, _
        Optional ByVal bMid As Boolean = False, _
        Optional ByVal bInStr As Boolean = False, _
        Optional ByVal bBeforeSubstr As Boolean = False, _
        Optional ByVal bAfterSubstr As Boolean = False, _
        Optional ByVal bReadTag As Boolean = False, _
        Optional ByVal bWriteTag As Boolean = False, _
        Optional ByVal bEditMask As Boolean = False) As String
        'Функции для замены родных VB функций
        'Строковые
        Dim s As String = ""
        ' Left takes the first i characters, and an i larger than the length returns the whole
        ' string.
        If bLeft Then s &= _
            "function Left(sString, i) { return sString.substr(0, i); }" & vbCr
        ' Right takes characters counted from the end: Right('abcdef', 2) computes substr(6 - 2) =
        ' substr(4), giving 'ef'.
        If bRight Then s &= _
            "function Right(sString, i) {" & _
            "return sString.substr((sString.length - i)); }" & vbCr
        ' Mid is 1-based like VB: Mid('abcdef', 2, 3) becomes substr(1, 3) = 'bcd'. An omitted or
        ' zero length falls back to the full length, which returns the rest of the string.
        If bMid Then s &= _
            "function Mid(sString, iStart, iLength) {" & _
                " return sString.substr(iStart - 1, (iLength) ? iLength : sString.length); }" & vbCr
        ' InStr returns a 1-based position, or 0 when the text is not found (indexOf gives -1,
        ' plus 1). For example, InStr(1, 'abcabc', 'c') gives indexOf('c', 0) = 2, so the result
        ' is 3.
        If bInStr Then s &= _
            "function InStr(iStart, sString1, sString2) {" & _
            " return sString1.indexOf(sString2, (iStart) ? iStart - 1 : 0) + 1; }" & vbCr
        ' BeforeSubstr returns the text before the first match, or the whole string when there is
        ' no match.
        If bBeforeSubstr Then s &= _
            "function BeforeSubstr(sString, sSubstr) {" & vbCr & _
            "var iIn, sResult;" & vbCr & _
            "iIn = sString.indexOf(sSubstr);" & vbCr & _
            "if (iIn >= 0) {" & vbCr & _
            "    sResult = sString.substr(0, iIn);" & vbCr & _
            "} else {" & vbCr & _
            "    sResult = sString;" & vbCr & _
            "}" & vbCr & _
            "return sResult;" & vbCr & _
            "}" & vbCr
        ' AfterSubstr returns the text after the first match, or an empty string when there is no
        ' match. The tag readers rely on this: a missing key yields ''.
        If bAfterSubstr Then s &= _
            "function AfterSubstr(sString, sSubstr) {" & vbCr & _
            "var iIn, sResult;" & vbCr & _
            "iIn = sString.indexOf(sSubstr);" & vbCr & _
            "if (iIn >= 0) {" & vbCr & _
            "    sResult = sString.substring(iIn + sSubstr.length);" & vbCr & _
            "} else {" & vbCr & _
            "    sResult = '';" & vbCr & _
            "}" & vbCr & _
            "return sResult;" & vbCr & _
            "}" & vbCr
        ' These two helpers are emitted only when both flags are set. AfterAndBeforeSubstr returns
        ' the text between sAfter and the next sBefore: everything after sAfter if sBefore is
        ' absent, and '' if sAfter is absent. AfterSubstrRev skips exactly one character past the
        ' last match, so 'a/b/c' with '/' gives 'c', while a multi-character sAfter leaves its
        ' remaining characters in the result.
        If bBeforeSubstr And bAfterSubstr Then s &= _
            "function AfterAndBeforeSubstr(sString, sAfter, sBefore) {" & vbCr & _
            "var iIn, sResult = '';" & vbCr & _
            "iIn = sString.indexOf(sAfter);" & vbCr & _
            "if (iIn >= 0) {" & vbCr & _
            "    sResult = sString.substring(iIn + sAfter.length);" & vbCr & _
            "    iIn = sResult.indexOf(sBefore);" & vbCr & _
            "    if (iIn >= 0) {" & vbCr & _
            "        sResult = sResult.substr(0, iIn);" & vbCr & _
            "    }" & vbCr & _
            "}" & vbCr & _
            "return sResult;" & vbCr & _
            "}" & vbCr & _
            "function AfterSubstrRev(sString, sAfter) {" & vbCr & _
            "var iIn, res = '';" & vbCr & _
            "iIn = sString.lastIndexOf(sAfter);" & vbCr & _
            "if (iIn >= 0) res = sString.substr(iIn + 1);" & vbCr & _
            "return res;" & vbCr & _
            "}" & vbCr
        'Функции для работы с тегом hidTag и контейнерами в GridView
        If bReadTag Then s &= _
            "function ReadTag(sKey) {" & vbCr & _
            "var hidTag, sTag, sResult = '';" & vbCr & _
            "hidTag = document.getElementById('hidTag');" & vbCr & _
            "if (!hidTag) { return; }" & vbCr & _
            "sTag = hidTag.value;" & vbCr & _
            "if (sTag > '') {" & vbCr & _
            "    sResult = AfterSubstr('~' + sTag, '~' + sKey + ':');" & vbCr & _
            "    sResult = BeforeSubstr(sResult, '~');" & vbCr & _
            "}" & vbCr & _
            "return sResult;" & vbCr & _
            "}" & vbCr
        ' hidTag holds key:value pairs joined by '~', such as 'a:1~b:2'. ReadTag and WriteTag
        ' prepend '~' so the first key matches like the others, and so key 'b' cannot match inside
        ' 'ab:'. For example, WriteTag('a', '9') finds '~a:', reads old value '1', replaces '~a:1'
        ' with '~a:9' and strips the added '~', giving 'a:9~b:2'. A new key 'c' is appended as
        ' 'a:1~b:2~c:3'. An empty key or a missing hidTag changes nothing. Values must not contain
        ' '~' or ':'.
        If bWriteTag Then s &= _
            "function WriteTag(sKey, sValue) {" & vbCr & _
            "var hidTag, sTag, iIn, sOldValue, sNewValue;" & vbCr & _
            "hidTag = document.getElementById('hidTag');" & vbCr & _
            "if (!hidTag) { return; }" & vbCr & _
            "if (sKey > '') {" & vbCr & _
            "    sTag = hidTag.value;" & vbCr & _
            "    iIn = InStr(1, '~' + sTag, '~' + sKey + ':');" & vbCr & _
            "    if (iIn > 0) {" & vbCr & _
            "        sOldValue = AfterSubstr('~' + sTag, '~' + sKey + ':');" & vbCr & _
            "        sOldValue = BeforeSubstr(sOldValue, '~');" & vbCr & _
            "        if (Right(sOldValue) == '~') {" & vbCr & _
            "            sNewValue = sKey + ':' + sValue + '~';" & vbCr & _
            "        } else {" & vbCr & _
            "            sNewValue = sKey + ':' + sValue;" & vbCr & _
            "        }" & vbCr & _
            "        sTag = ('~' + sTag).replace('~' + sKey + ':' + sOldValue, '~' + sNewValue).substring(1);" & vbCr & _
            "    } else {" & vbCr & _
            "        if (sTag > '') {" & vbCr & _
            "            sTag = sTag + '~' + sKey + ':' + sValue;" & vbCr & _
            "        } else {" & vbCr & _
            "            sTag = sKey + ':' + sValue;" & vbCr & _
            "        }" & vbCr & _
            "    }" & vbCr & _
            "    hidTag.value = sTag;" & vbCr & _
            "}" & vbCr & _
            "}" & vbCr
        'Функции для проверки данных перед записью в БД
        If bEditMask Then s &= _
            "function CheckEditMask(o) {" & vbCr & _
            "w = o.title;" & vbCr & _
            "if (w.length > 0) {" & vbCr & _
            "  v = o.value;" & vbCr & _
            "  if (v.length > 0) {" & vbCr & _
            "    w = Mid(w, 14);" & vbCr & _
            "    e = WildcardToRegexp(w);" & vbCr & _
            "    var exp = new RegExp('^' + e + '$');" & vbCr & _
            "    bRes = exp.test(v);" & vbCr & _
            "    if (!bRes) {" & vbCr & _
            "      alert('Введенное значение ' + v + ' не соответствует маске ввода, заданной для этого поля: ' + w);" & vbCr & _
            "      o.style.color = 'Red';" & vbCr & _
            "      return false;" & vbCr & _
            "    } else {" & vbCr & _
            "      o.style.color = 'Black';" & vbCr & _
            "      return true;" & vbCr & _
            "    }" & vbCr & _
            "  }" & vbCr & _
            "}" & vbCr & _
            "}" & vbCr & _
            "function WildcardToRegexp(wildcard) {" & vbCr & _
            "s = new String('');" & vbCr & _
            "for (i = 0; i < wildcard.length; i++) {" & vbCr & _
            "  c = wildcard.charAt(i);" & vbCr & _
            "  switch (c) {" & vbCr & _
            "    case '*':" & vbCr & _
            "      s = s + '.*';" & vbCr & _
            "      break;" & vbCr & _
            "    case '#':" & vbCr & _
            "      s = s + '\\d';" & vbCr & _
            "      break;" & vbCr & _
            "    case '?':" & vbCr & _
            "      s = s + '.';" & vbCr & _
            "      break;" & vbCr & _
            "    case '(':" & vbCr & _
            "      s = s + '\\(';" & vbCr & _
            "      break;" & vbCr & _
            "    case ')':" & vbCr & _
            "      s = s + '\\)';" & vbCr & _
            "      break;" & vbCr & _
            "    case '[': case ']': case '$': case '^': case '.': case '{': case '}': case '|': case '+':" & vbCr & _
            "    case '\\':" & vbCr & _
            "      s = s + '\\';" & vbCr & _
            "      s = s + c;" & vbCr & _
            "      break;" & vbCr & _
            "    default:" & vbCr & _
            "      s = s + c;" & vbCr & _
            "      break;" & vbCr
        ' The edit-mask script is split across two If blocks. The first ends inside
        ' WildcardToRegexp's switch, and this one closes it and returns, so both blocks must stay
        ' together and in this order. The mapping turns '*' into '.*', '#' into a digit class and
        ' '?' into any character, and escapes regex metacharacters. The VB text '\\d' yields '\d'
        ' inside the JavaScript string. A mask '##-##' thus becomes '^\d\d-\d\d$' and accepts
        ' '12-34'. CheckEditMask reads the mask from the element's title starting at character 14,
        ' turns the text red and returns false on a mismatch, and returns nothing when the title
        ' or value is empty.
        If bEditMask Then s &= _
            "}" & vbCr & _
            "}" & vbCr & _
            "s.replace('[!', '[^')" & vbCr & _
            "return s;" & vbCr & _
            "}" & vbCr
        Return s
    End Function

    ''' <summary>
    ''' Attaches a click handler on load to every row of one grid, including the header row, since
    ''' the loop starts at 0. A click moves the CSelectedRow class to the clicked row and records
    ''' its position in hidCurrentRow.
    ''' </summary>
    Public Function GetSelectCurrentRowFunctions(Optional ByVal sGridName = "grdMain") As String
        Dim s As String = ""
        ' Assigning window.onload replaces any earlier handler. GetSubTablesFunctions assigns it
        ' too, so on a page with both blocks only the last assignment runs.
        s &= "window.onload = WindowOnload;" & vbCr
        s &= "function WindowOnload() {" & vbCr
        s += "SetTrClick(document.getElementById('" & sGridName & "'));" & vbCr
        s &= "}" & vbCr
        s &= "function SetTrClick(tbl) {" & vbCr
        s &= "if (!tbl) { return; }" & vbCr
        s &= "for (var i = 0; i < tbl.rows.length; i++) {" & vbCr
        s &= "    tbl.rows[i].onclick = TrClick;" & vbCr
        s &= "}" & vbCr
        s &= "}" & vbCr
        s &= "function TrClick() {" & vbCr
        ' TrClick looks the grid up by id again, because it receives no table reference; this is
        ' the clicked row.
        s += "var tbl = document.getElementById('" & sGridName & "');" & vbCr
        s &= "for (var i = 0; i < tbl.rows.length; i++) {" & vbCr
        ' The loop stops at the first selected row it clears, which assumes at most one row
        ' carries CSelectedRow at a time.
        s &= "    if (tbl.rows[i].className == 'CSelectedRow') {" & vbCr
        s &= "        tbl.rows[i].className = '';" & vbCr
        s &= "        break;" & vbCr
        s &= "    }" & vbCr
        s &= "}" & vbCr
        s &= "this.className = 'CSelectedRow';" & vbCr
        s &= "var hid = document.getElementById('hidCurrentRow');" & vbCr
        ' Subtracting 1 discounts the header row: the first data row has rowIndex 1 and stores 0,
        ' while clicking the header stores -1.
        s &= "if (hid) hid.value = this.rowIndex - 1;" & vbCr
        s &= "}" & vbCr
        Return s
    End Function

    ''' <summary>
    ''' The double-click handler acts only on a row that is already selected; the click that
    ''' precedes a double click has normally selected it through a TrClick handler.
    ''' tr.parentNode.parentNode goes from the row through the tbody to the table. Only tables of
    ''' class CSubGrid react, and for other tables the else branch does nothing.
    ''' </summary>
    Public Function GetTrDblClickFunction() As String
        Dim s As String = ""
        s &= "function TrDblClick(tr) {" & vbCr
        s &= "if (tr.className == 'CSelectedRow') {" & vbCr
        s &= "    tbl = tr.parentNode.parentNode;" & vbCr
        s &= "    sClass = tbl.className;" & vbCr
        s &= "    if (sClass=='CSubGrid') {" & vbCr
        s &= "        tabIndex = tbl.tabIndex;" & vbCr
        ' The table's tabIndex links it to its buttons, so tabIndex 2 clicks btnSubTable2Edit.
        ' This matches SetTab, which focuses btnSubTable(iTab - 1)Add.
        s &= "        btnEdit = document.getElementById('btnSubTable' + tabIndex + 'Edit');" & vbCr
        s &= "        if (btnEdit) btnEdit.click();" & vbCr
        s &= "    } else {" & vbCr
        s += "    }" & vbCr
        s &= "}" & vbCr
        s &= "}" & vbCr
        Return s
    End Function

    ''' <summary>
    ''' AddItem prompts for a value and appends an option whose text and value are both that input,
    ''' then selects it and scrolls the list into view. Cancel returns null and an empty answer is
    ''' '', and both are falsy, so nothing is added. It returns false when the list id is not found.
    ''' </summary>
    Public Function GetAddItemJsCode(Optional ByVal sListID As String = "lstFiles", _
            Optional ByVal sPromptMsg As String = "Введите значение, которое нужно добавить в список") As String
        Dim s As String = ""
        s &= "function AddItem() {" & vbCr
        s += "var oLst = document.getElementById('" & sListID & "');" & vbCr
        s &= "if (!oLst) return false;" & vbCr
        ' sPromptMsg ends up inside a single-quoted literal, so it must not contain a single
        ' quote.
        s += "var s = prompt('" & sPromptMsg & "', '');" & vbCr
        s &= "if (s) {" & vbCr
        s &= "    if (s.length > 0) {" & vbCr

        'Самый универсальный вариант (проверено в IE 5.5.6512.0 на win98se, IE7, IE8, FF Opera 10.52)
        s &= "        var oOpt = document.createElement('OPTION');" & vbCr
        s &= "        oOpt.innerHTML = s;" & vbCr
        'Без SetAttribute и оба атрибута работает только в FF
        s &= "        oOpt.setAttribute('value', s, 0);" & vbCr
        s &= "        oLst.appendChild(oOpt);" & vbCr
        ' After the append, the new option is the last one, so length - 1 selects it.
        s &= "        oLst.selectedIndex = oLst.options.length - 1;" & vbCr
        s &= "        oLst.scrollIntoView();" & vbCr
        s &= "    }" & vbCr
        s &= "}" & vbCr
        s &= "}" & vbCr
        Return s
    End Function

    ''' <summary>
    ''' EditItem requires a selected option and alerts otherwise. It prefills the prompt with the
    ''' current value and writes the answer to both the text and the value. Cancel or an empty
    ''' answer leaves the option unchanged.
    ''' </summary>
    Public Function GetEditItemJsCode(Optional ByVal sListID As String = "lstFiles", _
            Optional ByVal sPromptMsg As String = "Измените значение") As String
        Dim s As String = ""
        s &= "function EditItem() {" & vbCr
        s += "var oLst = document.getElementById('" & sListID & "');" & vbCr
        s &= "if (!oLst) return false;" & vbCr
        s &= "var i = oLst.selectedIndex;" & vbCr
        s &= "var sCur;" & vbCr
        s &= "if (i < 0) {" & vbCr
        s &= "    alert('Выберите элемент списка для изменения.');" & vbCr
        s &= "    return false;" & vbCr
        s &= "} else {" & vbCr
        s &= "    sCur = oLst.options[i].value;" & vbCr
        s &= "}" & vbCr
        ' The prompt is seeded with the option's value, not its text; the script keeps both equal.
        s += "var s = prompt('" & sPromptMsg & "', sCur);" & vbCr
        s &= "if (s) {" & vbCr
        s &= "    if (s.length > 0) {" & vbCr
        s &= "        var oOpt = oLst.options[i];" & vbCr
        s &= "        oOpt.innerHTML = s; oOpt.setAttribute('value', s, 0);" & vbCr
        s &= "    }" & vbCr
        s &= "}" & vbCr
        s &= "}" & vbCr
        Return s
    End Function

    ''' <summary>
    ''' DeleteItem alerts when nothing is selected, asks for confirmation, removes the option and
    ''' keeps a sensible selection. After the removal, the option that followed moves into index i.
    ''' </summary>
    Public Function GetDeleteItemJsCode(Optional ByVal sListID As String = "lstFiles", _
            Optional ByVal sPromptMsg As String = "Удалить текущий элемент списка?") As String
        Dim s As String = ""
        s &= "function DeleteItem() {" & vbCr
        s += "var oLst = document.getElementById('" & sListID & "');" & vbCr
        s &= "if (!oLst) return false;" & vbCr
        s &= "var i = oLst.selectedIndex;" & vbCr
        s &= "if (i < 0) {" & vbCr
        s &= "    alert('Выберите элемент списка для его удаления.');" & vbCr
        s &= "    return false;" & vbCr
        s &= "}" & vbCr
        s += "if (confirm('" & sPromptMsg & "')) {" & vbCr
        s &= "    oLst.remove(i);" & vbCr
        s &= "    if ((i > 0) && (i < oLst.options.length)) oLst.selectedIndex = i;" & vbCr
        ' The if/else picks the final selection. With 3 options, deleting index 2 leaves length 2,
        ' so index 1 (the new last option) is selected. Deleting index 0 selects the new index 0.
        ' Deleting the only option sets -1, which means no selection.
        s &= "    if (i >= oLst.options.length) {" & vbCr
        s &= "        oLst.selectedIndex = oLst.options.length - 1;" & vbCr
        s &= "    } else {" & vbCr
        s &= "        oLst.selectedIndex = i;" & vbCr
        s &= "    }" & vbCr
        s &= "}" & vbCr
        s &= "}" & vbCr
        Return s
    End Function

    ''' <summary>
    ''' ClearItems removes options from index 0 until the list is empty, after confirmation.
    ''' </summary>
    Public Function GetClearItems(Optional ByVal sListID As String = "lstFiles", _
            Optional ByVal sPromptMsg As String = "Очистить список?") As String
        Dim s As String = ""
        s &= "function ClearItems() {" & vbCr
        s += "var oLst = document.getElementById('" & sListID & "');" & vbCr
        s &= "if (!oLst) return false;" & vbCr
        s += "if (confirm('" & sPromptMsg & "')) {" & vbCr
        s &= "    while (oLst.options.length) oLst.remove(0);" & vbCr
        ' hidCommon is reached as a global name, which works because browsers expose elements with
        ' an id as window properties. Each clear appends another '|ClearItems' marker to its
        ' value.
        s &= "    hidCommon.value += '|ClearItems';" & vbCr
        s &= "}" & vbCr
        s &= "}" & vbCr
        Return s
    End Function

    ''' <summary>
    ''' MoveUpItem swaps the text and value of the selected option with the previous one, rather
    ''' than moving the elements, then moves the selection up. For example, selection 2 swaps
    ''' contents with option 1 and selects 1. The top option or no selection changes nothing.
    ''' </summary>
    Public Function GetMoveUpItemJsCode(Optional ByVal sListID As String = "lstFiles") As String
        Dim s As String = ""
        s &= "function MoveUpItem() {" & vbCr
        s &= "var oLst, i, sCurValue, sCurText, sPrevValue, sPrevText, oOpt;" & vbCr
        s += "oLst = document.getElementById('" & sListID & "');" & vbCr
        s &= "i = oLst.selectedIndex;" & vbCr
        s &= "if (i < 0) return;" & vbCr
        s &= "sCurValue = oLst.options[i].value;" & vbCr
        s &= "sCurText = oLst.options[i].innerHTML;" & vbCr
        s &= "if (i > 0) {" & vbCr
        s &= "    sPrevValue = oLst.options[i - 1].value;" & vbCr
        s &= "    sPrevText = oLst.options[i - 1].innerHTML;" & vbCr
        s &= "    oOpt = oLst.options[i - 1];" & vbCr
        ' Text and value are copied separately into each option, so both options stay consistent
        ' after the swap.
        s &= "    oOpt.innerHTML = sCurText; oOpt.setAttribute('value', sCurValue, 0);" & vbCr
        s &= "    oOpt = oLst.options[i];" & vbCr
        s &= "    oOpt.innerHTML = sPrevText; oOpt.setAttribute('value', sPrevValue, 0);" & vbCr
        s &= "    oLst.selectedIndex = i - 1;" & vbCr
        s &= "}" & vbCr
        s &= "}" & vbCr
        Return s
    End Function

    ''' <summary>
    ''' MoveDownItem mirrors MoveUpItem: it swaps contents with the next option and selects it.
    ''' </summary>
    Public Function GetMoveDownItemJsCode(Optional ByVal sListID As String = "lstFiles") As String
        Dim s As String = ""
        s &= "function MoveDownItem() {" & vbCr
        s &= "var oLst, i, sCurValue, sCurText, sNextValue, sNextText, oOpt;" & vbCr
        s += "oLst = document.getElementById('" & sListID & "');" & vbCr
        s &= "i = oLst.selectedIndex;" & vbCr
        s &= "if (i < 0) return;" & vbCr
        s &= "sCurValue = oLst.options[i].value;" & vbCr
        s &= "sCurText = oLst.options[i].innerHTML;" & vbCr
        ' The last option has no successor, so nothing happens for it.
        s &= "if (i < oLst.options.length - 1) {" & vbCr
        s &= "    sNextValue = oLst.options[i + 1].value;" & vbCr
        s &= "    sNextText = oLst.options[i + 1].innerHTML;" & vbCr
        s &= "    oOpt = oLst.options[i + 1];" & vbCr
        s &= "    oOpt.innerHTML = sCurText; oOpt.setAttribute('value', sCurValue, 0);" & vbCr
        s &= "    oOpt = oLst.options[i];" & vbCr
        s &= "    oOpt.innerHTML = sNextText; oOpt.setAttribute('value', sNextValue, 0);" & vbCr
        s &= "    oLst.selectedIndex = i + 1;" & vbCr
        s &= "}" & vbCr
        s &= "}" & vbCr
        Return s
    End Function

    ''' <summary>
    ''' Checks or unchecks the checkboxes whose ids are the prefix followed by 0, 1, 2 and so on,
    ''' according to bVal. For example, lstClearTables_0 to lstClearTables_4 covers five boxes.
    ''' </summary>
    Public Function GetCheckUncheckItems( _
            Optional ByVal sCheckBoxIdStarts As String = "lstClearTables_") As String
        Dim s As String = ""
        s &= "function CheckUncheckItems(bVal) {" & vbCr
        ' The loop stops at the first missing id, so the numbering must start at 0 with no gaps.
        ' 9999 caps the scan.
        s &= "for (i = 0; i < 9999; i = i + 1) {" & vbCr
        s += "    var chk = document.getElementById('" & sCheckBoxIdStarts & "' + i);" & vbCr
        s &= "    if (chk) {" & vbCr
        s &= "        chk.checked = bVal;" & vbCr
        s &= "    } else {" & vbCr
        s &= "        break;" & vbCr
        s &= "    }" & vbCr
        s &= "}" & vbCr
        s &= "}" & vbCr
        Return s
    End Function

    ''' <summary>
    ''' sSubTables is a '~'-separated list of entries. The part of each entry before '|' is a
    ''' sub-table id that gets row click handlers on load, so 'tblA|x~tblB|y' wires tblA and tblB.
    ''' SetTrClick is not defined here; it must come from GetSelectCurrentRowFunctions or
    ''' GetTableHighlightRowFunctions on the same page.
    ''' </summary>
    Public Function GetSubTablesFunctions(ByVal sSubTables As String, _
            Optional ByVal sMainGridID As String = "grdMain") As String
        Dim s As String = ""
        ' Splitting an empty string still gives one empty element, hence the guards on sSubTables
        ' below.
        Dim a() As String = Split(sSubTables, "~")
        Dim i As Integer
        Dim sTableID As String

        s &= "window.onload = WindowOnload;" & vbCr
        s &= "function WindowOnload() {" & vbCr
        ' An empty list yields an onload handler with an empty body and skips the sub-table
        ' functions. Only SetPicFieldsTab is then emitted after it.
        If sSubTables > "" Then
            For i = 0 To UBound(a)
                ' Only the text before the first '|' is used here as the element id.
                sTableID = BeforeSubstr(a(i), "|", False, 1, True, True, False, 0)
                s &= "SetTrClick(document.getElementById('" & sTableID & "'));" & vbCr
            Next
        End If
        s &= "}" & vbCr
        If sSubTables > "" Then
            ' SubTableEdit finds the selected row's id in its first cell and posts back to the
            ' main grid. The postback argument is 'SubTableEdit_' + sParam + '|' + id, so sParam
            ' 'Orders' with id 15 gives 'SubTableEdit_Orders|15'.
            s &= "function SubTableEdit(sSubTable, sParam) {" & vbCr
            s &= "var tbl = document.getElementById(sSubTable);" & vbCr
            s &= "var sID = 0;" & vbCr
            ' The scan runs from last to first and every match overwrites sID, so the topmost
            ' selected row wins. With no selected row, sID stays 0 and an alert is shown.
            s &= "for (var i = tbl.rows.length - 1; i >= 0; i--) {" & vbCr
            s &= "    if (tbl.rows[i].className == 'CSelectedRow') sID = tbl.rows[i].cells[0].innerHTML;" & vbCr
            s &= "}" & vbCr
            s &= "if (sID == 0) { alert('Выделите запись для изменения.'); return; }" & vbCr
            ' __doPostBack is the ASP.NET client postback function; the main grid id becomes the
            ' event target.
            s += "__doPostBack('" & sMainGridID & "', 'SubTableEdit_' + sParam + '|' + sID);" & vbCr
            s &= "}" & vbCr
            s &= "function SubTableDelete(sSubTable, sTableCaption) {" & vbCr
            s &= "var tbl = document.getElementById(sSubTable);" & vbCr
            s &= "var sID = 0;" & vbCr
            s &= "for (var i = tbl.rows.length - 1; i >= 0; i--) {" & vbCr
            s &= "    if (tbl.rows[i].className == 'CSelectedRow') sID = tbl.rows[i].cells[0].innerHTML;" & vbCr
            s &= "}" & vbCr
            s &= "if (sID == 0) { alert('Выделите запись для удаления.'); return; }" & vbCr
            ' The doubled "" in VB produces a single double quote in the JavaScript, which wraps
            ' the table caption. The delete argument uses the table id, not a parameter, for
            ' example 'SubTableDelete_tblA|15'.
            s &= "if (confirm('Удалить текущую запись (ID=' + sID + ') в подчиненной таблице ""' + sTableCaption + '""?')) {" & vbCr
            s += "__doPostBack('" & sMainGridID & "','SubTableDelete_' + sSubTable + '|' + sID);" & vbCr
            s &= "} else { return false; }" & vbCr
            s &= "}" & vbCr
            ' SetTab stores the tab number in hidSubTableTab, shows Content{iTab} and hides the
            ' others, and marks Tab{iTab} active. Tabs are numbered from 1, and the loop stops at
            ' the first missing ContentN or at 99.
            s &= "function SetTab(iTab) {" & vbCr
            s &= "document.getElementById('hidSubTableTab').value = iTab;" & vbCr
            s &= "for (i = 1; i <= 99; i++) {" & vbCr
            s &= "    var oCont = document.getElementById('Content' + i);" & vbCr
            s &= "    var oTab = document.getElementById('Tab' + i);" & vbCr
            s &= "    if (oCont) {" & vbCr
            s &= "        oCont.style.display = i == iTab ? 'block' : 'none';" & vbCr
            s &= "        oTab.className = i == iTab ? 'active' : '';" & vbCr
            s &= "    } else {" & vbCr
            s &= "        break;" & vbCr
            s &= "    }" & vbCr
            s &= "}" & vbCr
            ' Buttons are numbered from 0 while tabs start at 1, so tab 1 focuses btnSubTable0Add.
            s &= "var btnAdd = document.getElementById('btnSubTable' + (iTab - 1) + 'Add');" & vbCr
            s &= "if (btnAdd) btnAdd.focus();" & vbCr
            s &= "}" & vbCr
        End If
        ' SetPicFieldsTab is emitted always and uses the same scheme as SetTab, with the
        ' PicFieldContent and PicFieldTab ids and the hidPicFieldsTab field, but focuses no
        ' button.
        s &= "function SetPicFieldsTab(iTab) {" & vbCr
        s &= "document.getElementById('hidPicFieldsTab').value = iTab;" & vbCr
        s &= "for (i = 1; i <= 99; i++) {" & vbCr
        s &= "    var oCont = document.getElementById('PicFieldContent' + i);" & vbCr
        s &= "    var oTab = document.getElementById('PicFieldTab' + i);" & vbCr
        s &= "    if (oCont) {" & vbCr
        s &= "        oCont.style.display = i == iTab ? 'block' : 'none';" & vbCr
        s &= "        oTab.className = i == iTab ? 'active' : '';" & vbCr
        s &= "    } else {" & vbCr
        s &= "        break;" & vbCr
        s &= "    }" & vbCr
        s &= "}" & vbCr
        s &= "}" & vbCr
        Return s
    End Function

    ''' <summary>
    ''' Provides toggle-style row selection that also records the selected row's key in hidTag
    ''' through WriteTag. It therefore needs GetCommonFunctions with the tag and string helpers on
    ''' the page. For example, clicking a row of grdMain whose first cell is 42 stores
    ''' 'grdMainSelectedRow:ID=42'.
    ''' </summary>
    Public Function GetTableHighlightRowFunctions(Optional ByVal sGridID As String = "grdMain") As String
        Dim s As String = ""
        s &= "function SetTrClick(tbl) {" & vbCr
        s &= "if (!tbl) { return; }" & vbCr
        s &= "for (var i = 1; i < tbl.rows.length; i++) {" & vbCr
        s &= "    tbl.rows[i].onclick = TrClick;" & vbCr
        s &= "}" & vbCr
        ' TrClick is declared inside SetTrClick, so each handler sees the tbl passed to that call.
        ' Row loops start at 1 to skip the header.
        s &= "function TrClick() {" & vbCr
        s &= "var bSelected = this.className == 'CSelectedRow';" & vbCr
        s &= "for (var i = 1; i < tbl.rows.length; i++) {" & vbCr
        ' Rows of class CPager keep their class, while every other row is cleared before the
        ' clicked one is toggled.
        s &= "    if (tbl.rows[i].className != 'CPager') tbl.rows[i].className = '';" & vbCr
        s &= "}" & vbCr
        s &= "this.className = bSelected ? '' : 'CSelectedRow';" & vbCr
        s &= "    var sKeyInfo = 'ID=' + this.cells[0].innerText;" & vbCr
        s &= "WriteTag(tbl.id + 'SelectedRow', sKeyInfo);" & vbCr
        s &= "}" & vbCr
        s &= "}" & vbCr
        ' SelectTr selects the row at iSelectedIndex, counted among all table rows including the
        ' header, and writes its key into hidTag. Returning false lets an inline handler that
        ' returns this result cancel the default action.
        s &= "function SelectTr(sKeyInfo, iSelectedIndex) {" & vbCr
        s &= "var tbl, oTR;" & vbCr

        s += "tbl = document.getElementById('" & sGridID & "');" & vbCr
        s &= "for (var i = 1; i < tbl.rows.length; i++) {" & vbCr
        s &= "    if (tbl.rows[i].className != 'CPager') {" & vbCr
        s &= "      tbl.rows[i].className = '';" & vbCr
        s &= "    }" & vbCr

        s &= "}" & vbCr
        ' Any index outside the table's rows leaves oTR undefined, so the caller must pass a valid
        ' index.
        s &= "oTR = tbl.rows[iSelectedIndex];" & vbCr
        ' The loop has just cleared every non-pager row, so this check never sees CSelectedRow and
        ' the row always ends up selected.
        s &= "oTR.className = oTR.className == 'CSelectedRow' ? '' : 'CSelectedRow';" & vbCr

        ' With no key given, the key is taken from the id of the first child of the first cell,
        ' from 'ID=' onward, so an id 'lnk_ID=42' gives 'ID=42'. An id without 'ID=' is kept
        ' whole, because substring(-1) acts as substring(0).
        s &= "if (sKeyInfo == '') {" & vbCr
        s &= "    sKeyInfo = oTR.cells[0].childNodes[0].id;" & vbCr
        s &= "    if (!sKeyInfo) return;" & vbCr
        s &= "    sKeyInfo = sKeyInfo.substring(sKeyInfo.indexOf('ID='));" & vbCr
        s &= "}" & vbCr

        ' The key matches the one TrClick writes (tbl.id + 'SelectedRow') when the table's id
        ' equals sGridID.
        s += "WriteTag('" & sGridID & "SelectedRow', sKeyInfo);" & vbCr
        s &= "return false;" & vbCr
        s &= "}" & vbCr
        Return s
    End Function

End Module
