' Builds client-side JavaScript as VB strings, one block of function definitions per call, with
' each statement ended by vbCr, for pages to emit as script. The generated functions call one
' another across blocks: ReadTag and WriteTag need AfterSubstr, BeforeSubstr, InStr and Right;
' CheckEditMask needs Mid; the highlight row handler needs WriteTag; and the sub-table onload
' handler calls a SetTrClick it does not define. Callers must therefore emit every block whose
' functions are used. The scripts also expect page elements with fixed ids such as hidTag,
' hidCurrentRow, hidCommon, hidSubTableTab and hidPicFieldsTab.
Imports GarvaNor.MStrings

Public Module MJavaScript
    ''' <summary>
    ''' Each flag appends one helper, and AfterAndBeforeSubstr and AfterSubstrRev are added only
    ''' when both bBeforeSubstr and bAfterSubstr are set; with every flag False the result is an
    ''' empty string. ReadTag and WriteTag call other helpers, so their flags must be requested
    ''' together with bAfterSubstr, bBeforeSubstr, bInStr and bRight.
    ''' </summary>
    Public Function GetCommonFunctions(Optional bLeft As Boolean = False, Optional bRight As Boolean = False, Optional bMid As Boolean = False, _
                                       Optional bInStr As Boolean = False, Optional bBeforeSubstr As Boolean = False, _
                                       Optional bAfterSubstr As Boolean = False, Optional bReadTag As Boolean = False, _
                                       Optional bWriteTag As Boolean = False, Optional bEditMask As Boolean = False) As String
        Dim sJs As String
        sJs = ""
        If bLeft Then
            ' Zero-based JavaScript substr from position 0, so Left('abcdef', 2) gives 'ab'.
            sJs = sJs & "function Left(sString, i) { return sString.substr(0, i); }" & vbCr
        End If

        If bRight Then
            ' Right('abcdef', 2) gives substr(4) = 'ef'. Called with one argument, as WriteTag
            ' does, length minus undefined is NaN, which substr treats as 0, so the whole string
            ' comes back.
            sJs = sJs & "function Right(sString, i) {return sString.substr((sString.length - i)); }" & vbCr
        End If

        If bMid Then
            ' Positions are one-based as in VB, hence iStart - 1; a missing or zero iLength takes
            ' the rest of the string. Mid('abcdef', 3, 2) gives 'cd', and Mid(w, 14) drops the
            ' first 13 characters.
            sJs = sJs & "function Mid(sString, iStart, iLength) { return sString.substr(iStart - 1, (iLength) ? iLength : sString.length); }" & vbCr
        End If

        If bInStr Then
            ' Mimics VB InStr: a one-based result, with 0 for not found because indexOf's -1 plus
            ' 1 is 0. InStr(1, 'abc', 'c') gives indexOf('c', 0) + 1 = 3.
            sJs = sJs & "function InStr(iStart, sString1, sString2) { return sString1.indexOf(sString2, (iStart) ? iStart - 1 : 0) + 1; }" & vbCr
        End If

        If bBeforeSubstr Then
            ' Returns the text before the first occurrence of sSubstr, or the whole string when it
            ' is absent.
            sJs = sJs & "function BeforeSubstr(sString, sSubstr) {" & vbCr
            sJs = sJs & "var iIn, sResult;" & vbCr
            sJs = sJs & "iIn = sString.indexOf(sSubstr);" & vbCr
            sJs = sJs & "if (iIn >= 0) {" & vbCr
            sJs = sJs & "    sResult = sString.substr(0, iIn);" & vbCr
            sJs = sJs & "} else {" & vbCr
            sJs = sJs & "    sResult = sString;" & vbCr
            sJs = sJs & "}" & vbCr
            sJs = sJs & "return sResult;" & vbCr
            sJs = sJs & "}" & vbCr
        End If

        If bAfterSubstr Then
            ' Returns the text after the first occurrence, but an empty string when it is absent,
            ' the opposite fallback to BeforeSubstr; ReadTag relies on this to yield '' for a
            ' missing key.
            sJs = sJs & "function AfterSubstr(sString, sSubstr) {" & vbCr
            sJs = sJs & "var iIn, sResult;" & vbCr
            sJs = sJs & "iIn = sString.indexOf(sSubstr);" & vbCr
            sJs = sJs & "if (iIn >= 0) {" & vbCr
            sJs = sJs & "    sResult = sString.substring(iIn + sSubstr.length);" & vbCr
            sJs = sJs & "} else {" & vbCr
            sJs = sJs & "    sResult = '';" & vbCr
            sJs = sJs & "}" & vbCr
            sJs = sJs & "return sResult;" & vbCr
            sJs = sJs & "}" & vbCr
        End If

        If bBeforeSubstr And bAfterSubstr Then

            ' Returns the text between the first sAfter and the next sBefore after it: ('a[b]c',
            ' '[', ']') gives 'b'. A missing sAfter gives '', and a missing sBefore gives
            ' everything after sAfter.
            sJs = sJs & "function AfterAndBeforeSubstr(sString, sAfter, sBefore) {" & vbCr
            sJs = sJs & "var iIn, sResult = '';" & vbCr
            sJs = sJs & "iIn = sString.indexOf(sAfter);" & vbCr
            sJs = sJs & "if (iIn >= 0) {" & vbCr
            sJs = sJs & "    sResult = sString.substring(iIn + sAfter.length);" & vbCr
            sJs = sJs & "    iIn = sResult.indexOf(sBefore);" & vbCr
            sJs = sJs & "    if (iIn >= 0) {" & vbCr
            sJs = sJs & "        sResult = sResult.substr(0, iIn);" & vbCr
            sJs = sJs & "    }" & vbCr
            sJs = sJs & "}" & vbCr
            sJs = sJs & "return sResult;" & vbCr
            sJs = sJs & "}" & vbCr

            ' Skips exactly one character past the last match, so it returns the text after the
            ' last sAfter only when sAfter is one character: ('a/b/c', '/') gives 'c'.
            sJs = sJs & "function AfterSubstrRev(sString, sAfter) {" & vbCr
            sJs = sJs & "var iIn, res = '';" & vbCr
            sJs = sJs & "iIn = sString.lastIndexOf(sAfter);" & vbCr
            sJs = sJs & "if (iIn >= 0) res = sString.substr(iIn + 1);" & vbCr
            sJs = sJs & "return res;" & vbCr
            sJs = sJs & "}" & vbCr
        End If

        If bReadTag Then
            ' hidTag holds entries like 'a:1~b:2'. Prefixing both the tag and the key with '~'
            ' anchors the match at an entry start, so key 'ID' cannot match inside 'XID:'.
            ' ReadTag('b') gives AfterSubstr('~a:1~b:2', '~b:') = '2', then cuts at the next '~'.
            ' A missing key gives ''; a missing hidTag returns undefined.
            sJs = sJs & "function ReadTag(sKey) {" & vbCr
            sJs = sJs & "var hidTag, sTag, sResult = '';" & vbCr
            sJs = sJs & "hidTag = document.getElementById('hidTag');" & vbCr
            sJs = sJs & "if (!hidTag) { return; }" & vbCr
            sJs = sJs & "sTag = hidTag.value;" & vbCr
            sJs = sJs & "if (sTag > '') {" & vbCr
            sJs = sJs & "    sResult = AfterSubstr('~' + sTag, '~' + sKey + ':');" & vbCr
            sJs = sJs & "    sResult = BeforeSubstr(sResult, '~');" & vbCr
            sJs = sJs & "}" & vbCr
            sJs = sJs & "return sResult;" & vbCr
            sJs = sJs & "}" & vbCr
        End If

        If bWriteTag Then
            ' Replaces the value of an existing key or appends a new entry, and stores the result
            ' only when sKey is non-empty. A value containing '~' would be split on the next read.
            sJs = sJs & "function WriteTag(sKey, sValue) {" & vbCr
            sJs = sJs & "var hidTag, sTag, iIn, sOldValue, sNewValue;" & vbCr
            sJs = sJs & "hidTag = document.getElementById('hidTag');" & vbCr
            sJs = sJs & "if (!hidTag) { return; }" & vbCr
            sJs = sJs & "if (sKey > '') {" & vbCr
            sJs = sJs & "    sTag = hidTag.value;" & vbCr
            ' Uses the same '~' anchoring as ReadTag, so the presence test and the later replace
            ' agree on which entry is meant.
            sJs = sJs & "    iIn = InStr(1, '~' + sTag, '~' + sKey + ':');" & vbCr
            sJs = sJs & "    if (iIn > 0) {" & vbCr
            sJs = sJs & "        sOldValue = AfterSubstr('~' + sTag, '~' + sKey + ':');" & vbCr
            sJs = sJs & "        sOldValue = BeforeSubstr(sOldValue, '~');" & vbCr
            sJs = sJs & "        if (Right(sOldValue) == '~') {" & vbCr
            sJs = sJs & "            sNewValue = sKey + ':' + sValue + '~';" & vbCr
            sJs = sJs & "        } else {" & vbCr
            sJs = sJs & "            sNewValue = sKey + ':' + sValue;" & vbCr
            sJs = sJs & "        }" & vbCr
            ' String replace changes only the first match, and the added leading '~' is removed
            ' again by substring(1). With 'a:1~b:2', WriteTag('a', '5') turns '~a:1~b:2' into
            ' '~a:5~b:2' and stores 'a:5~b:2'.
            sJs = sJs & "        sTag = ('~' + sTag).replace('~' + sKey + ':' + sOldValue, '~' + sNewValue).substring(1);" & vbCr
            sJs = sJs & "    } else {" & vbCr
            ' A '~' separator is added only when the tag already has content, so the stored tag
            ' never starts with '~'.
            sJs = sJs & "        if (sTag > '') {" & vbCr
            sJs = sJs & "            sTag = sTag + '~' + sKey + ':' + sValue;" & vbCr
            sJs = sJs & "        } else {" & vbCr
            sJs = sJs & "            sTag = sKey + ':' + sValue;" & vbCr
            sJs = sJs & "        }" & vbCr
            sJs = sJs & "    }" & vbCr
            sJs = sJs & "    hidTag.value = sTag;" & vbCr
            sJs = sJs & "}" & vbCr
            sJs = sJs & "}" & vbCr
        End If

        If bEditMask Then
            ' The mask comes from the field's title after its first 13 characters. An empty title
            ' or an empty value returns undefined without any check. Anchoring with ^ and $ makes
            ' the whole value match the mask. On failure the user is alerted, the text turns red
            ' and false is returned; on success it turns black and true is returned.
            sJs = sJs & "function CheckEditMask(o) {" & vbCr
            sJs = sJs & "w = o.title;" & vbCr
            sJs = sJs & "if (w.length > 0) {" & vbCr
            sJs = sJs & "  v = o.value;" & vbCr
            sJs = sJs & "  if (v.length > 0) {" & vbCr
            sJs = sJs & "    w = Mid(w, 14);" & vbCr
            sJs = sJs & "    e = WildcardToRegexp(w);" & vbCr
            sJs = sJs & "    var exp = new RegExp('^' + e + '$');" & vbCr
            sJs = sJs & "    bRes = exp.test(v);" & vbCr
            sJs = sJs & "    if (!bRes) {" & vbCr
            sJs = sJs & "      alert('Введенное значение ' + v + ' не соответствует маске ввода, заданной для этого поля: ' + w);" & vbCr
            sJs = sJs & "      o.style.color = 'Red';" & vbCr
            sJs = sJs & "      return false;" & vbCr
            sJs = sJs & "    } else {" & vbCr
            sJs = sJs & "      o.style.color = 'Black';" & vbCr
            sJs = sJs & "      return true;" & vbCr
            sJs = sJs & "    }" & vbCr
            sJs = sJs & "  }" & vbCr
            sJs = sJs & "}" & vbCr
            sJs = sJs & "}" & vbCr

            ' Converts an input mask into a regex body: '*' becomes any run of characters, '#' one
            ' digit, '?' one character, and the other listed metacharacters are escaped so they
            ' match literally. '(###)' becomes '\(\d\d\d\)'. The doubled backslashes in the VB
            ' literals become single backslashes in the JavaScript string value.
            sJs = sJs & "function WildcardToRegexp(wildcard) {" & vbCr
            sJs = sJs & "s = new String('');" & vbCr
            sJs = sJs & "for (i = 0; i < wildcard.length; i++) {" & vbCr
            sJs = sJs & "  c = wildcard.charAt(i);" & vbCr
            sJs = sJs & "  switch (c) {" & vbCr
            sJs = sJs & "    case '*':" & vbCr
            sJs = sJs & "      s = s + '.*';" & vbCr
            sJs = sJs & "      break;" & vbCr
            sJs = sJs & "    case '#':" & vbCr
            sJs = sJs & "      s = s + '\\d';" & vbCr
            sJs = sJs & "      break;" & vbCr
            sJs = sJs & "    case '?':" & vbCr
            sJs = sJs & "      s = s + '.';" & vbCr
            sJs = sJs & "      break;" & vbCr
            sJs = sJs & "    case '(':" & vbCr
            sJs = sJs & "      s = s + '\\(';" & vbCr
            sJs = sJs & "      break;" & vbCr
            sJs = sJs & "    case ')':" & vbCr
            sJs = sJs & "      s = s + '\\)';" & vbCr
            sJs = sJs & "      break;" & vbCr
            sJs = sJs & "    case '[': case ']': case '$': case '^': case '.': case '{': case '}': case '|': case '+':" & vbCr
            sJs = sJs & "    case '\\':" & vbCr
            sJs = sJs & "      s = s + '\\';" & vbCr
            sJs = sJs & "      s = s + c;" & vbCr
            sJs = sJs & "      break;" & vbCr
            sJs = sJs & "    default:" & vbCr
            sJs = sJs & "      s = s + c;" & vbCr
            sJs = sJs & "      break;" & vbCr
            sJs = sJs & "}" & vbCr
            sJs = sJs & "}" & vbCr
            sJs = sJs & "s.replace('[!', '[^')" & vbCr
            sJs = sJs & "return s;" & vbCr
            sJs = sJs & "}" & vbCr
        End If

        Return sJs
    End Function

    ''' <summary>
    ''' sGridName is an Object concatenated with &amp;, so its string form is used as the element
    ''' id. The onload assignment replaces any handler set earlier.
    ''' </summary>
    Function GetSelectCurrentRowFunctions(Optional ByVal sGridName As Object = "grdMain") As String
        Dim sJs As String

        sJs = ""

        sJs = sJs & "window.onload = WindowOnload;" & vbCr
        sJs = sJs & "function WindowOnload() {" & vbCr
        sJs += "SetTrClick(document.getElementById('" & sGridName & "'));" & vbCr
        sJs = sJs & "}" & vbCr

        ' Attaches TrClick to every row, including the header row at index 0.
        sJs = sJs & "function SetTrClick(tbl) {" & vbCr
        sJs = sJs & "if (!tbl) { return; }" & vbCr
        sJs = sJs & "for (var i = 0; i < tbl.rows.length; i++) {" & vbCr
        sJs = sJs & "    tbl.rows[i].onclick = TrClick;" & vbCr
        sJs = sJs & "}" & vbCr
        sJs = sJs & "}" & vbCr

        ' Clears only the first row found with CSelectedRow, which assumes at most one is
        ' selected. The clicked row is then marked, and rowIndex - 1 goes into hidCurrentRow:
        ' clicking rowIndex 3 stores 2, and the header stores -1.
        sJs = sJs & "function TrClick() {" & vbCr
        sJs += "var tbl = document.getElementById('" & sGridName & "');" & vbCr
        sJs = sJs & "for (var i = 0; i < tbl.rows.length; i++) {" & vbCr
        sJs = sJs & "    if (tbl.rows[i].className == 'CSelectedRow') {" & vbCr
        sJs = sJs & "        tbl.rows[i].className = '';" & vbCr
        sJs = sJs & "        break;" & vbCr
        sJs = sJs & "    }" & vbCr
        sJs = sJs & "}" & vbCr
        sJs = sJs & "this.className = 'CSelectedRow';" & vbCr
        sJs = sJs & "var hid = document.getElementById('hidCurrentRow');" & vbCr
        sJs = sJs & "if (hid) hid.value = this.rowIndex - 1;" & vbCr
        sJs = sJs & "}" & vbCr

        Return sJs
    End Function

    ''' <summary>
    ''' Acts only on a row already marked CSelectedRow by a prior click. parentNode twice goes from
    ''' the row through its section to the table. For a CSubGrid table, the table's tabIndex picks
    ''' the button, so tabIndex 2 clicks btnSubTable2Edit; for other table classes nothing happens.
    ''' </summary>
    Function GetTrDblClickFunction() As String
        Dim sJs As String
        sJs = ""

        sJs = sJs & "function TrDblClick(tr) {" & vbCr
        sJs = sJs & "if (tr.className == 'CSelectedRow') {" & vbCr
        sJs = sJs & "    tbl = tr.parentNode.parentNode;" & vbCr
        sJs = sJs & "    sClass = tbl.className;" & vbCr
        sJs = sJs & "    if (sClass=='CSubGrid') {" & vbCr
        sJs = sJs & "        tabIndex = tbl.tabIndex;" & vbCr
        sJs = sJs & "        btnEdit = document.getElementById('btnSubTable' + tabIndex + 'Edit');" & vbCr
        sJs = sJs & "        if (btnEdit) btnEdit.click();" & vbCr
        sJs = sJs & "    } else {" & vbCr
        sJs = sJs & "    }" & vbCr
        sJs = sJs & "}" & vbCr
        sJs = sJs & "}" & vbCr

        Return sJs
    End Function

    ''' <summary>
    ''' sListID and sPromptMsg are inserted verbatim inside single-quoted JavaScript, so they must
    ''' not contain a single quote or line break. Cancel returns null and an empty entry is skipped.
    ''' Otherwise the input becomes both the text and the value of a new option, which is selected
    ''' and scrolled into view.
    ''' </summary>
    Function GetAddItemJsCode(Optional ByVal sListID As String = "lstFiles", _
                                 Optional sPromptMsg As String = "Введите значение, которое нужно добавить в список") As String
        ' Добавляет значение из prompt-диалога в список.
        Dim sJs As String

        sJs = ""
        sJs = sJs & "function AddItem() {" & vbCr
        sJs = sJs & "var oLst = document.getElementById('" & sListID & "');" & vbCr
        sJs = sJs & "if (!oLst) return false;" & vbCr
        sJs = sJs & "var s = prompt('" & sPromptMsg & "', '');" & vbCr
        sJs = sJs & "if (s) {" & vbCr
        sJs = sJs & "    if (s.length > 0) {" & vbCr
        sJs = sJs & "        var oOpt = document.createElement('OPTION');" & vbCr
        sJs = sJs & "        oOpt.innerHTML = s;" & vbCr
        sJs = sJs & "        oOpt.setAttribute('value', s, 0);" & vbCr
        sJs = sJs & "        oLst.appendChild(oOpt);" & vbCr
        sJs = sJs & "        oLst.selectedIndex = oLst.options.length - 1;" & vbCr
        sJs = sJs & "        oLst.scrollIntoView();" & vbCr
        sJs = sJs & "    }" & vbCr
        sJs = sJs & "}" & vbCr
        sJs = sJs & "}" & vbCr

        Return sJs
    End Function

    ''' <summary>
    ''' Without a selection the user is alerted and false is returned. The prompt is prefilled with
    ''' the option's value, not its text, and the new input replaces both. Cancel or an empty entry
    ''' leaves the option unchanged.
    ''' </summary>
    Function GetEditItemJsCode(Optional ByVal sListID As String = "lstFiles", _
                                 Optional sPromptMsg As String = "Измените значение") As String
        ' Изменяет значение выделенного элемента списка
        Dim sJs As String

        sJs = ""
        sJs = sJs & "function EditItem() {" & vbCr
        sJs = sJs & "var oLst = document.getElementById('" & sListID & "');" & vbCr
        sJs = sJs & "if (!oLst) return false;" & vbCr
        sJs = sJs & "var i = oLst.selectedIndex;" & vbCr
        sJs = sJs & "var sCur;" & vbCr
        sJs = sJs & "if (i < 0) {" & vbCr
        sJs = sJs & "    alert('Выберите элемент списка для изменения.');" & vbCr
        sJs = sJs & "    return false;" & vbCr
        sJs = sJs & "} else {" & vbCr
        sJs = sJs & "    sCur = oLst.options[i].value;" & vbCr
        sJs = sJs & "}" & vbCr
        sJs = sJs & "var s = prompt('" & sPromptMsg & "', sCur);" & vbCr
        sJs = sJs & "if (s) {" & vbCr
        sJs = sJs & "    if (s.length > 0) {" & vbCr
        sJs = sJs & "        var oOpt = oLst.options[i];" & vbCr
        sJs = sJs & "        oOpt.innerHTML = s; oOpt.setAttribute('value', s, 0);" & vbCr
        sJs = sJs & "    }" & vbCr
        sJs = sJs & "}" & vbCr
        sJs = sJs & "}" & vbCr

        Return sJs
    End Function

    ''' <summary>
    ''' After a confirmed removal, the selection stays at the same index, which now holds the next
    ''' item, or moves to the new last item. Deleting index 2 of three options selects index 1.
    ''' Deleting the only option leaves selectedIndex -1.
    ''' </summary>
    Function GetDeleteItemJsCode(Optional ByVal sListID As String = "lstFiles", _
                                Optional sPromptMsg As String = "Удалить текущий элемент списка?") As String
        Dim sJs As String

        sJs = ""
        sJs = sJs & "function DeleteItem() {" & vbCr
        sJs = sJs & "var oLst = document.getElementById('" & sListID & "');" & vbCr
        sJs = sJs & "if (!oLst) return false;" & vbCr
        sJs = sJs & "var i = oLst.selectedIndex;" & vbCr
        sJs = sJs & "if (i < 0) {" & vbCr
        sJs = sJs & "    alert('Выберите элемент списка для его удаления.');" & vbCr
        sJs = sJs & "    return false;" & vbCr
        sJs = sJs & "}" & vbCr
        sJs = sJs & "if (confirm('" & sPromptMsg & "')) {" & vbCr
        sJs = sJs & "    oLst.remove(i);" & vbCr
        sJs = sJs & "    if ((i > 0) && (i < oLst.options.length)) oLst.selectedIndex = i;" & vbCr
        sJs = sJs & "    if (i >= oLst.options.length) {" & vbCr
        sJs = sJs & "        oLst.selectedIndex = oLst.options.length - 1;" & vbCr
        sJs = sJs & "    } else {" & vbCr
        sJs = sJs & "        oLst.selectedIndex = i;" & vbCr
        sJs = sJs & "    }" & vbCr
        sJs = sJs & "}" & vbCr
        sJs = sJs & "}" & vbCr

        Return sJs
    End Function

    Function GetClearItems(Optional ByVal sListID As String = "lstFiles", _
            Optional sPromptMsg As String = "Очистить список?") As String
        Dim sJs As String

        sJs = ""
        sJs = sJs & "function ClearItems() {" & vbCr
        sJs = sJs & "var oLst = document.getElementById('" & sListID & "');" & vbCr
        sJs = sJs & "if (!oLst) return false;" & vbCr
        sJs = sJs & "if (confirm('" & sPromptMsg & "')) {" & vbCr
        ' Always removes index 0 because each removal shifts the remaining options down.
        sJs = sJs & "    while (oLst.options.length) oLst.remove(0);" & vbCr
        ' The marker is appended only when the user confirmed. The page must have an element
        ' with id hidCommon.
        sJs = sJs & "    hidCommon.value += '|ClearItems';" & vbCr
        sJs = sJs & "}" & vbCr
        sJs = sJs & "}" & vbCr

        Return sJs
    End Function

    Function GetMoveUpItemJsCode(Optional ByVal sListID As String = "lstFiles") As String
        Dim sJs As String
        sJs = ""

        ' Moves the selection by swapping the text and value of two adjacent options rather than
        ' moving nodes. Without a selected option nothing happens.
        sJs = sJs & "function MoveUpItem() {" & vbCr
        sJs = sJs & "var oLst, i, sCurValue, sCurText, sPrevValue, sPrevText, oOpt;" & vbCr
        sJs = sJs & "oLst = document.getElementById('" & sListID & "');" & vbCr
        ' Unlike the add, edit and delete scripts, the list lookup is not checked for null, so the
        ' element must exist.
        sJs = sJs & "i = oLst.selectedIndex;" & vbCr
        sJs = sJs & "if (i < 0) return;" & vbCr
        sJs = sJs & "sCurValue = oLst.options[i].value;" & vbCr
        sJs = sJs & "sCurText = oLst.options[i].innerHTML;" & vbCr
        ' On the first option nothing changes.
        sJs = sJs & "if (i > 0) {" & vbCr
        sJs = sJs & "    sPrevValue = oLst.options[i - 1].value;" & vbCr
        sJs = sJs & "    sPrevText = oLst.options[i - 1].innerHTML;" & vbCr
        sJs = sJs & "    oOpt = oLst.options[i - 1];" & vbCr
        sJs = sJs & "    oOpt.innerHTML = sCurText; oOpt.setAttribute('value', sCurValue, 0);" & vbCr
        sJs = sJs & "    oOpt = oLst.options[i];" & vbCr
        sJs = sJs & "    oOpt.innerHTML = sPrevText; oOpt.setAttribute('value', sPrevValue, 0);" & vbCr
        ' Selection follows the moved item to its new position.
        sJs = sJs & "    oLst.selectedIndex = i - 1;" & vbCr
        sJs = sJs & "}" & vbCr
        sJs = sJs & "}" & vbCr

        Return sJs
    End Function

    Function GetMoveDownItemJsCode(Optional ByVal sListID As String = "lstFiles") As String
        Dim sJs As String
        sJs = ""

        ' Mirror of MoveUpItem. With [a, b, c] and b selected, the text and value pairs are
        ' swapped to give [a, c, b], and index 2 is selected; the last option cannot move.
        sJs = sJs & "function MoveDownItem() {" & vbCr
        sJs = sJs & "var oLst, i, sCurValue, sCurText, sNextValue, sNextText, oOpt;" & vbCr
        sJs = sJs & "oLst = document.getElementById('" & sListID & "');" & vbCr
        sJs = sJs & "i = oLst.selectedIndex;" & vbCr
        sJs = sJs & "if (i < 0) return;" & vbCr
        sJs = sJs & "sCurValue = oLst.options[i].value;" & vbCr
        sJs = sJs & "sCurText = oLst.options[i].innerHTML;" & vbCr
        sJs = sJs & "if (i < oLst.options.length - 1) {" & vbCr
        sJs = sJs & "    sNextValue = oLst.options[i + 1].value;" & vbCr
        sJs = sJs & "    sNextText = oLst.options[i + 1].innerHTML;" & vbCr
        sJs = sJs & "    oOpt = oLst.options[i + 1];" & vbCr
        sJs = sJs & "    oOpt.innerHTML = sCurText; oOpt.setAttribute('value', sCurValue, 0);" & vbCr
        sJs = sJs & "    oOpt = oLst.options[i];" & vbCr
        sJs = sJs & "    oOpt.innerHTML = sNextText; oOpt.setAttribute('value', sNextValue, 0);" & vbCr
        sJs = sJs & "    oLst.selectedIndex = i + 1;" & vbCr
        sJs = sJs & "}" & vbCr
        sJs = sJs & "}" & vbCr

        Return sJs
    End Function

    ''' <summary>
    ''' Checkboxes must have ids of the prefix plus 0, 1, 2 and so on. The loop stops at the first
    ''' missing id, so a gap hides the ones after it, and it never goes past 9999.
    ''' </summary>
    Function GetCheckUncheckItems(Optional ByVal sCheckBoxIdStarts As String = "lstClearTables_") As String
        Dim sJs As String

        sJs = ""
        sJs = sJs & "function CheckUncheckItems(bVal) {" & vbCr
        sJs = sJs & "for (i = 0; i < 9999; i = i + 1) {" & vbCr
        sJs = sJs & "    var chk = document.getElementById('" & sCheckBoxIdStarts & "' + i);" & vbCr
        sJs = sJs & "    if (chk) {" & vbCr
        sJs = sJs & "        chk.checked = bVal;" & vbCr
        sJs = sJs & "    } else {" & vbCr
        sJs = sJs & "        break;" & vbCr
        sJs = sJs & "    }" & vbCr
        sJs = sJs & "}" & vbCr
        sJs = sJs & "}" & vbCr

        Return sJs
    End Function

    Function GetSubTablesFunctions(ByVal sSubTables As String, Optional ByVal sMainGridID As String = "grdMain") As String
        Dim i As Integer
        Dim sJs As String
        Dim sSubTable() As String

        sJs = ""
        ' Each '~'-separated entry is passed to BeforeSubstr with '|' and the result is used as a
        ' table id.
        sSubTable = Split(sSubTables, "~")

        ' SetTrClick is not defined here and must come from another generated block.
        ' GetSelectCurrentRowFunctions also declares WindowOnload, and when both blocks are on one
        ' page the later declaration wins.
        sJs = sJs & "window.onload = WindowOnload;" & vbCr
        sJs = sJs & "function WindowOnload() {" & vbCr
        ' Splitting an empty string still yields one empty element, so the > "" guard avoids
        ' emitting a lookup for an empty id.
        If sSubTables > "" Then
            For i = 0 To UBound(sSubTable)
                Dim sID As String = sSubTable(i)
                sJs = sJs & "SetTrClick(document.getElementById('" & BeforeSubstr(sID, "|", False, 1, True, True, False, 0) & "'));" & vbCr
            Next
        End If
        sJs = sJs & "}" & vbCr

        If sSubTables > "" Then
            ' The loop runs from the last row to the first, so with several selected rows the
            ' lowest-indexed one wins. Because '' == 0 and '0' == 0 in JavaScript, an empty or
            ' zero first cell also counts as no selection. sParam 'Orders' with ID 15 posts
            ' 'SubTableEdit_Orders|15' to the main grid.
            sJs = sJs & "function SubTableEdit(sSubTable, sParam) {" & vbCr
            sJs = sJs & "var tbl = document.getElementById(sSubTable);" & vbCr
            sJs = sJs & "var sID = 0;" & vbCr
            sJs = sJs & "for (var i = tbl.rows.length - 1; i >= 0; i--) {" & vbCr
            sJs = sJs & "    if (tbl.rows[i].className == 'CSelectedRow') sID = tbl.rows[i].cells[0].innerHTML;" & vbCr
            sJs = sJs & "}" & vbCr
            sJs = sJs & "if (sID == 0) { alert('Выделите запись для изменения.'); return; }" & vbCr
            sJs = sJs & "__doPostBack('" & sMainGridID & "', 'SubTableEdit_' + sParam + '|' + sID);" & vbCr
            sJs = sJs & "}" & vbCr

            ' The postback carries the table element id, while the caption appears only in the
            ' confirm text. The doubled quotes in VB become double quotes around the caption in
            ' JavaScript. Table grdSub with ID 7 posts 'SubTableDelete_grdSub|7'.
            sJs = sJs & "function SubTableDelete(sSubTable, sTableCaption) {" & vbCr
            sJs = sJs & "var tbl = document.getElementById(sSubTable);" & vbCr
            sJs = sJs & "var sID = 0;" & vbCr
            sJs = sJs & "for (var i = tbl.rows.length - 1; i >= 0; i--) {" & vbCr
            sJs = sJs & "    if (tbl.rows[i].className == 'CSelectedRow') sID = tbl.rows[i].cells[0].innerHTML;" & vbCr
            sJs = sJs & "}" & vbCr
            sJs = sJs & "if (sID == 0) { alert('Выделите запись для удаления.'); return; }" & vbCr
            sJs = sJs & "if (confirm('Удалить текущую запись (ID=' + sID + ') в подчиненной таблице ""' + sTableCaption + '""?')) {" & vbCr
            sJs = sJs & "__doPostBack('" & sMainGridID & "','SubTableDelete_' + sSubTable + '|' + sID);" & vbCr
            sJs = sJs & "} else { return false; }" & vbCr
            sJs = sJs & "}" & vbCr

            ' Tabs are numbered from 1 and stop at the first missing Content element or at 99, and
            ' each ContentN needs a matching TabN. The chosen index is written to hidSubTableTab.
            ' Add buttons are numbered from 0, so tab 1 focuses btnSubTable0Add.
            sJs = sJs & "function SetTab(iTab) {" & vbCr
            sJs = sJs & "document.getElementById('hidSubTableTab').value = iTab;" & vbCr
            sJs = sJs & "for (i = 1; i <= 99; i++) {" & vbCr
            sJs = sJs & "    var oCont = document.getElementById('Content' + i);" & vbCr
            sJs = sJs & "    var oTab = document.getElementById('Tab' + i);" & vbCr
            sJs = sJs & "    if (oCont) {" & vbCr
            sJs = sJs & "        oCont.style.display = i == iTab ? 'block' : 'none';" & vbCr
            sJs = sJs & "        oTab.className = i == iTab ? 'active' : '';" & vbCr
            sJs = sJs & "    } else {" & vbCr
            sJs = sJs & "        break;" & vbCr
            sJs = sJs & "    }" & vbCr
            sJs = sJs & "}" & vbCr
            sJs = sJs & "var btnAdd = document.getElementById('btnSubTable' + (iTab - 1) + 'Add');" & vbCr
            sJs = sJs & "if (btnAdd) btnAdd.focus();" & vbCr
            sJs = sJs & "}" & vbCr
        End If

        ' Emitted even when there are no sub-tables; it uses the same numbering and stopping rule
        ' with PicFieldContent, PicFieldTab and hidPicFieldsTab.
        sJs = sJs & "function SetPicFieldsTab(iTab) {" & vbCr
        sJs = sJs & "document.getElementById('hidPicFieldsTab').value = iTab;" & vbCr
        sJs = sJs & "for (i = 1; i <= 99; i++) {" & vbCr
        sJs = sJs & "    var oCont = document.getElementById('PicFieldContent' + i);" & vbCr
        sJs = sJs & "    var oTab = document.getElementById('PicFieldTab' + i);" & vbCr
        sJs = sJs & "    if (oCont) {" & vbCr
        sJs = sJs & "        oCont.style.display = i == iTab ? 'block' : 'none';" & vbCr
        sJs = sJs & "        oTab.className = i == iTab ? 'active' : '';" & vbCr
        sJs = sJs & "    } else {" & vbCr
        sJs = sJs & "        break;" & vbCr
        sJs = sJs & "    }" & vbCr
        sJs = sJs & "}" & vbCr
        sJs = sJs & "}" & vbCr

        Return sJs
    End Function

    ''' <summary>
    ''' TrClick is nested inside SetTrClick so that it closes over tbl. Both loops start at 1, which
    ''' skips the header row. The handler calls WriteTag, so the common block with bWriteTag and its
    ''' helpers must be on the page.
    ''' </summary>
    Function GetTableHighlightRowFunctions(Optional ByVal sGridID As String = "grdMain") As String
        Dim sJs As String

        sJs = ""
        sJs = sJs & "function SetTrClick(tbl) {" & vbCr
        sJs = sJs & "if (!tbl) { return; }" & vbCr
        sJs = sJs & "for (var i = 1; i < tbl.rows.length; i++) {" & vbCr
        sJs = sJs & "    tbl.rows[i].onclick = TrClick;" & vbCr
        sJs = sJs & "}" & vbCr
        sJs = sJs & "function TrClick() {" & vbCr
        sJs = sJs & "for (var i = 1; i < tbl.rows.length; i++) {" & vbCr
        sJs = sJs & "    if (tbl.rows[i] != this && tbl.rows[i].className != 'CPager') tbl.rows[i].className = '';" & vbCr
        sJs = sJs & "}" & vbCr
        ' Clicking a selected row deselects it, yet the tag is still written with that row's ID.
        ' Other rows are cleared except those with class CPager.
        sJs = sJs & "this.className = this.className == 'CSelectedRow' ? '' : 'CSelectedRow';" & vbCr
        sJs = sJs & "    var sKeyInfo = 'ID=' + this.cells[0].innerText;" & vbCr
        sJs = sJs & "WriteTag(tbl.id + 'SelectedRow', sKeyInfo);" & vbCr
        sJs = sJs & "}" & vbCr
        sJs = sJs & "}" & vbCr

        ' Clears every non-pager row first, so the target row always ends up as CSelectedRow.
        sJs = sJs & "function SelectTr(sKeyInfo, iSelectedIndex) {" & vbCr
        sJs = sJs & "var tbl, oTR;" & vbCr
        sJs = sJs & "tbl = document.getElementById('" & sGridID & "');" & vbCr
        sJs = sJs & "for (var i = 1; i < tbl.rows.length; i++) {" & vbCr
        sJs = sJs & "    if (tbl.rows[i].className != 'CPager') {" & vbCr
        sJs = sJs & "      tbl.rows[i].className = '';" & vbCr
        sJs = sJs & "    }" & vbCr
        sJs = sJs & "}" & vbCr
        sJs = sJs & "oTR = tbl.rows[iSelectedIndex];" & vbCr
        sJs = sJs & "oTR.className = oTR.className == 'CSelectedRow' ? '' : 'CSelectedRow';" & vbCr
        ' An empty sKeyInfo is read from the id of the first cell's first child, from 'ID='
        ' onward: 'lnk_ID=42' gives 'ID=42'. An id without 'ID=' gives substring(-1), the whole
        ' id, and a missing id returns without writing the tag.
        sJs = sJs & "if (sKeyInfo == '') {" & vbCr
        sJs = sJs & "    sKeyInfo = oTR.cells[0].childNodes[0].id;" & vbCr
        sJs = sJs & "    if (!sKeyInfo) return;" & vbCr
        sJs = sJs & "    sKeyInfo = sKeyInfo.substring(sKeyInfo.indexOf('ID='));" & vbCr
        sJs = sJs & "}" & vbCr
        ' The key is sGridID plus 'SelectedRow', which matches what TrClick writes via tbl.id for
        ' the same grid.
        sJs = sJs & "WriteTag('" & sGridID & "SelectedRow', sKeyInfo);" & vbCr
        sJs = sJs & "return false;" & vbCr
        sJs = sJs & "}" & vbCr

        Return sJs
    End Function

End Module
