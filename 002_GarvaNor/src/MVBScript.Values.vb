' Stores and fetches script variables in a table that the caller owns, keyed by variable name. It
' also splits script lines into assignments, or into a member name with its parameters. ReadValue
' and AssignValue share one key scheme: an indexed name such as "a(2)" maps to an element of the
' array held under "a" when there is one, and otherwise to the full text "a(2)" as its own key.
' ConsiderCodePartsWithColon passes each "name = value" part of a colon-joined line to
' AssignValue, while ContainscEqualSign and RecognizeParameters help the caller tell assignments
' from calls and pull out their arguments. Most routines run under On Error Resume Next, so a
' failing step is skipped and its outputs keep whatever was set before it.
Partial Public Module MVBScript

    ''' <summary>
    ''' Returns the stored value, or vIfNullValue when that value is Nothing or DBNull.
    ''' sTypeName_out reports the type of the stored value before the default is applied, so it
    ''' reads "Nothing" or "DBNull" even when the default comes back.
    ''' </summary>
    Public Function ReadValue(sValiableName As String, ByRef dicVarsTable As Object,
                              Optional vIfNullValue As Object = Nothing, Optional ByRef sTypeName_out As String = "") As Object

        On Error Resume Next

        Dim lWhere As Integer
        Dim vValue_out As Object
        Dim sName As String

        sTypeName_out = ""

        ' The pattern needs a digit right after "(", so "a(3)" takes this path, while a variable
        ' index such as "a(i)" is read under the literal key "a(i)". The index variable is not
        ' resolved here the way AssignValue resolves it.
        If sValiableName Like "?*(#*)" Then
            sName = BeforeParenthesis(sValiableName, "(", "")
            lWhere = GetContentInParenthesis(sValiableName, "(", ")", False)
            ' An index like "a(3)" first reads element 3 of the array stored under "a". If that
            ' gives Nothing, it tries the whole text "a(3)" as a key, which is where AssignValue
            ' puts numerically indexed values when no array is held under "a".
            vValue_out = dicVarsTable(sName)(lWhere)
            If vValue_out Is Nothing Then
                vValue_out = dicVarsTable(sValiableName)
            End If
        Else
            vValue_out = dicVarsTable(sValiableName)
        End If

        sTypeName_out = TypeName(vValue_out)

        If IsDBNull(vValue_out) Then
            vValue_out = vIfNullValue
        End If

        If vValue_out Is Nothing Then
            vValue_out = vIfNullValue
        End If

        ' Values whose type name counts as fractional go through ReplaceCommaToDot before they are
        ' returned; values of every other type come back unchanged.
        If IsFractionalTypeName(sTypeName_out) Then
            Debug.Assert(EqualsAny(sTypeName_out, "Double", "Currency") Or Day(Now) = 5)
            ReadValue = ReplaceCommaToDot(vValue_out)
        Else
            ReadValue = vValue_out
        End If

    End Function ' ReadValue

    ''' <summary>
    ''' Writes a value into the table under sValiableName. With bDoSet the value is stored as given,
    ''' except that Nothing, or the text "Nothing", sets the entry to Nothing. Without bDoSet the
    ''' value is handled as script text and may be rewritten first. Because vVariableValue is ByRef,
    ''' those rewrites also reach the caller's variable: the removed suffix, the stripped date
    ''' sharps and a DBNull turned into Nothing.
    ''' </summary>
    Public Sub AssignValue(sValiableName As String,
                         ByRef vVariableValue As Object,
                         ByRef dicVarsTable As Object,
                         Optional bDoSet As Boolean = False,
                         Optional ByRef sTypeName_out As String = "")

        On Error Resume Next

        Dim bUseInQuotes As Boolean
        Dim lWhere As Integer
        Dim sName As String
        Dim sValueInParenthesis As String
        Dim sValue As String

        sTypeName_out = ""
        ' The type name is taken from the incoming value before any rewriting below, so it stays
        ' "String" for quoted text that is later stored without its quotes.
        sTypeName_out = TypeName(vVariableValue)

        If sTypeName_out Like "frm*" Then
            Debug.Assert(True)
        ElseIf sTypeName_out = "Null" Then
            Debug.Assert(True)
        ElseIf sTypeName_out = "String()" Then
            Debug.Assert(True)
        Else
            sValue = vVariableValue
            If sValue > "" Then
            End If
        End If

        ' A set-style assignment skips all index handling, so "a(2)" with bDoSet is stored under
        ' the literal key "a(2)" even when an array is held under "a".
        If bDoSet Then
            If sTypeName_out = "Nothing" Then
                dicVarsTable(sValiableName) = Nothing
            Else
                If sTypeName_out = "String" AndAlso CStr(vVariableValue) = "Nothing" Then
                    dicVarsTable(sValiableName) = Nothing
                Else
                    dicVarsTable(sValiableName) = vVariableValue
                End If
            End If
        Else
            If sTypeName_out = "String" Then
                If CStr(vVariableValue) Like "#,######*" Then
                    Debug.Assert(Not RemoveSubstrs(vVariableValue, True, ",", ".") Like "*[!0-9]*")
                End If
                If EndsWith(vVariableValue, " - vbEmptyString", False) Then
                    ' ?? неизвестно - почему происходит такая замена
                    ' около 2005.07.26 в INP# ожидается значение типа Long
                    vVariableValue = RemoveEndSubstr(vVariableValue, " - vbEmptyString", True, True)
                End If
            End If
            ' A numeric index writes into an array held under "a", else it is stored under the
            ' full text key, e.g. "a(2)". A variable index is first replaced by that variable's
            ' value: with i = 3, "a(i)" is stored as "a(3)". If the index variable is not in the
            ' table, the value is stored under "a(i)" by the steps below.
            If sValiableName Like "*(?*)" Then
                sName = BeforeParenthesis(sValiableName, "(", "")
                sValueInParenthesis = GetContentInParenthesis(sValiableName, "(", ")", False)
                If IsNumeric(sValueInParenthesis) Then
                    lWhere = Val(sValueInParenthesis)
                    If dicVarsTable.ContainsKey(sName) AndAlso IsArray(dicVarsTable(sName)) Then
                        Dim aList As Object = dicVarsTable(sName)
                        aList(lWhere) = vVariableValue
                    Else
                        dicVarsTable(sValiableName) = vVariableValue
                    End If
                    Exit Sub
                Else
                    If dicVarsTable.ContainsKey(sValueInParenthesis) Then
                        lWhere = dicVarsTable(sValueInParenthesis)
                        dicVarsTable(Replace(sValiableName, "(" & sValueInParenthesis & ")", "(" & lWhere & ")")) = vVariableValue
                        Exit Sub
                    End If
                End If
            End If

            ' A DBNull becomes Nothing both in the table and in the caller's variable. Arrays are
            ' stored as they are. A value written like "b(12)", with one to three digits and a
            ' prefix "b" that is a key, copies element 12 of what is held under "b" instead of
            ' storing the text.
            If IsDBNull(vVariableValue) Then
                vVariableValue = Nothing
                dicVarsTable(sValiableName) = Nothing
            ElseIf IsArray(vVariableValue) Then
                dicVarsTable(sValiableName) = vVariableValue
            ElseIf LikesAny(vVariableValue, True, "*(#)", "*(##)", "*(###)") _
            And dicVarsTable.ContainsKey(BeforeSubstr(vVariableValue, "(", False, 1, True, True, False, 0)) Then
                lWhere = GetContentInParenthesis(vVariableValue, "(", ")", False)
                dicVarsTable(sValiableName) = dicVarsTable(BeforeSubstr(vVariableValue, "(", False, 1, True, True, False, 0))(lWhere)
            Else
                ' Text wrapped in "#" that MyIsDate accepts loses its sharps and is then stored as
                ' plain text; any other sharp-wrapped text is kept whole.
                If IsInSharps(vVariableValue) Then
                    If MyIsDate(vVariableValue, Nothing, False) Then
                        vVariableValue = RemoveSharps(vVariableValue)
                    Else
                        ' ожидается числовая интерпретация даты,
                        ' пока ничего не делаем.
                    End If
                End If
                ' Quotes are removed only when the value is wrapped in a matching pair with no
                ' further quote of that kind inside. "abc" in double quotes is stored as abc,
                ' while text like "a"b" is stored as written, quotes included.
                If FirstChar(vVariableValue) = Chr(34) And LastChar(vVariableValue) = Chr(34) Then
                    If Not Contains(RemoveFirstAndEndOneChar(vVariableValue), Chr(34), False, 0) Then
                        bUseInQuotes = True
                    End If
                ElseIf FirstChar(vVariableValue) = Chr(39) And LastChar(vVariableValue) = Chr(39) Then
                    If Not Contains(RemoveFirstAndEndOneChar(vVariableValue), Chr(39), False, 0) Then
                        bUseInQuotes = True
                    End If
                End If
                ' Unquoted values such as numbers or True are stored exactly as received; no type
                ' conversion happens here.
                If bUseInQuotes Then
                    ' Присвоение строки.
                    dicVarsTable(sValiableName) = RemoveQuotes(vVariableValue, False, False)
                Else
                    ' Присвоение числа или булевой величины.
                    ' or object.
                    dicVarsTable(sValiableName) = vVariableValue
                End If

            End If

        End If

    End Sub ' AssignValue

    ''' <summary>
    ''' Returns True only for the listed type names, "Boolean", "Variant" and "Empty". Every other
    ''' name leaves the function at its default of False, including array names that contain "()"
    ''' and "Recordset".
    ''' </summary>
    Private Function IsSimpleTypeName(sTypeName As String
                                      ) As Boolean

        On Error Resume Next

        If EqualsAny(sTypeName, "String", "Integer", "Long", "Date", "DateTime",
                     "Double") Then
            IsSimpleTypeName = True
        ElseIf sTypeName = "Boolean" Then
            IsSimpleTypeName = True
        ElseIf sTypeName = "Variant" Then
            IsSimpleTypeName = True
        ElseIf sTypeName = "Empty" Then
            IsSimpleTypeName = True
        Else
            If Contains(sTypeName, "()", False, 0) Then
                IsSimpleTypeName = False
            Else
                If EqualsAny(sTypeName, "Recordset") Then
                    IsSimpleTypeName = False
                Else
                End If
            End If
        End If

    End Function ' IsSimpleTypeName

    ''' <summary>
    ''' Finds the first "=" that does not directly follow ":", so the "=" of a ":=" pair is passed
    ''' over. For "f a:=1, b=2", the "=" at position 5 is skipped and the one at position 10 is
    ''' found: the result is True with lIn_out = 10. With no such "=", the result is False and
    ''' lIn_out stays 0.
    ''' </summary>
    Public Function ContainscEqualSign(sString As String,
                                       Optional ByRef lIn_out As Integer = 0
                                       ) As Boolean

        Dim sFirstChar1 As String
        Dim sFirstChars2 As String
        Dim lIn As Integer

        lIn_out = 0
        Do
            ' Each search starts one character past the previous hit, so the loop ends once InStr
            ' returns 0, for example on a line made only of ":=" pairs.
            lIn = InStr(lIn + 1, sString, "=")
            If lIn > 0 Then
                sFirstChars2 = Left(sString, lIn - 1)
                sFirstChar1 = Right(sFirstChars2, 1)
                If sFirstChar1 = ":" Then
                    ContainscEqualSign = False
                Else
                    ContainscEqualSign = True
                    lIn_out = lIn
                    Exit Do
                End If
            Else
                Exit Do
            End If
        Loop

    End Function ' ContainscEqualSign

    ''' <summary>
    ''' Applies a line such as "x = 1: y = 2" part by part. It returns True only when every part
    ''' names a variable already in the table and has a value that IsExpression rejects. At the
    ''' first part that fails either test it stops and returns False, but assignments already made
    ''' for earlier parts stay in the table.
    ''' </summary>
    Public Function ConsiderCodePartsWithColon(
                                  sCodeLine As String,
                                  dicVarsTable As Object,
                                  Optional ByRef iPartsCount_out As Integer = 0,
                                  Optional sXxxLine As String = ""
                                  ) As Boolean

        On Error Resume Next

        Dim bEscapeParts As Boolean

        Dim iPart As Integer
        Dim avCodeParts() As String
        Dim sCodePart As String
        Dim vValueOfCodePart As String
        Dim sValiableName As String

        ' Splitting on a colon followed by a blank, not on every colon, leaves any ":=" inside a
        ' part intact.
        avCodeParts = Split(sCodeLine, ": ")

        For iPart = 0 To UBound(avCodeParts)

            sCodePart = Trim(avCodeParts(iPart))
            sValiableName = Trim(BeforeSubstr(sCodePart, "=", False, 1, True, True, False, 0))
            vValueOfCodePart = Trim(AfterSubstr(sCodePart, "=", False, 1, False, False, 1, 0))

            ' The name must already exist in the table; this path never creates a new variable.
            If dicVarsTable.Exists(sValiableName) Then

                If IsExpression(vValueOfCodePart, False, "", "", "") Then
                    bEscapeParts = True
                    Exit For
                End If

                AssignValue(sValiableName, vValueOfCodePart, dicVarsTable, False, "")

                ' The count is added to whatever the caller passed in and is never reset here, so
                ' reusing one variable across several lines gives a running total.
                iPartsCount_out = iPartsCount_out + 1

            Else

                bEscapeParts = True
                Exit For

            End If

        Next iPart

        ConsiderCodePartsWithColon = Not bEscapeParts

    End Function ' ConsiderCodePartsWithColon

    ''' <summary>
    ''' Splits a call-like line into the member name and its arguments, returns the arguments as an
    ''' array and puts their number in iParamsCount_out. For "Add(1, 2)", the "(" at position 4
    ''' gives the name "Add" and the text "1, 2", which ParseParamsIntoArray splits because of the
    ''' comma. For "Refresh()", the trailing "()" is dropped first and no blank or "(" is left. The
    ''' result is the name "Refresh" and a one-element array with a count of 1, even though there
    ''' are no arguments.
    ''' </summary>
    Public Function RecognizeParameters(sLine As String,
                                        Optional ByRef dicVarsTable As Object = Nothing,
                                        Optional ByRef sPropertyOrMethod_out As String = "",
                                        Optional ByRef sParams_out As String = "",
                                        Optional ByRef iParamsCount_out As Integer = 0
                                        ) As Object

        On Error Resume Next

        Dim lWhere As Integer
        Dim avParams() As Object
        Dim sBlankOrParenthesis As String

        sPropertyOrMethod_out = ""
        sParams_out = ""
        iParamsCount_out = 0

        ' sLine is passed by value, so stripping "()" here does not change the caller's text.
        If EndsWith(sLine, "()", False) Then
            sLine = RemoveEndSubstr(sLine, "()", False, True)
        End If

        lWhere = GetNearestSubstrIn(sLine, True, " ", "(")
        If lWhere > 0 Then
            sBlankOrParenthesis = Mid(sLine, lWhere, 1)
            sParams_out = Trim(Mid(sLine, lWhere + 1))
            ' A trailing ")" is trimmed only when the separator found was "(", so for "Print x"
            ' the arguments are simply "x", taken after the blank.
            If sBlankOrParenthesis = "(" AndAlso EndsWith(sParams_out, ")", False) Then
                sParams_out = Trim(RemoveEndSubstr(sParams_out, ")", False, True))
            End If
            sPropertyOrMethod_out = Left(sLine, lWhere - 1)
        Else
            sParams_out = ""
            sPropertyOrMethod_out = Trim(sLine)
        End If

        Debug.Assert(sPropertyOrMethod_out <> "FindFirst")

        ' Text that sits fully in quotes stays a single argument even when it holds commas: "a, b"
        ' in quotes yields one element.
        If IsInQuotes(sParams_out, True, True) Then
            ReDim avParams(0)
            avParams(0) = RemoveQuotes(sParams_out, True, False)
            iParamsCount_out = 1
        Else
            ' Only text that ContainsPure reports as having a comma is handed to
            ' ParseParamsIntoArray, along with the variable table; anything else becomes one
            ' element.
            If ContainsPure(sParams_out, ",", False, 0) Then
                avParams = ParseParamsIntoArray(sParams_out, dicVarsTable)
                Debug.Assert(UBound(avParams) >= 0)
                iParamsCount_out = UBound(avParams) + 1
            Else
                ReDim avParams(0)
                avParams(0) = RemoveQuotes(sParams_out, True, False)
                iParamsCount_out = 1
            End If
        End If

        RecognizeParameters = avParams

    End Function ' RecognizeParameters

End Module
