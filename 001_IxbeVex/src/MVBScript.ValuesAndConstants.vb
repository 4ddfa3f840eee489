' Stores and reads script variables in a caller-supplied, late-bound table keyed by variable name,
' parses simple statement lines, and turns vb-prefixed constant names into values. AssignValue and
' ReadValue share one key layout: an indexed name such as "arr(3)" lives either as an element of
' an array stored under "arr" or under the literal key "arr(3)". AssignValue also normalises the
' incoming text by stripping date sharps and surrounding quotes. ConsiderCodePartsWithColon splits
' a colon-separated line and hands each assignment to AssignValue. Most methods run under On Error
' Resume Next, so a failing statement is skipped instead of raising.
Partial Public Module MVBScript

#Region "Variables"

#Region "ReadVariable/AssignVariable/DeclareVariable/AssignProperty"

    ''' <summary>
    ''' Returns the stored value for a plain or numerically indexed name. A missing, Nothing or
    ''' DBNull value yields vIfNullValue. sTypeName_out is taken before that substitution, so it
    ''' reports the stored type, such as "Nothing" or "DBNull".
    ''' </summary>
    Public Function ReadValue(sValiableName As String, ByRef dicVarsTable As Object _
        , Optional vIfNullValue As Object = Nothing, Optional ByRef sTypeName_out As String = "") As Object

        On Error Resume Next

        sTypeName_out = ""

        Dim iItemIndex As Integer
        Dim sKeyName As String
        Dim vCollection ' Array or object
        ' The pattern needs at least one character, then "(" followed by a digit, and a closing
        ' ")". So "arr(2)" takes this branch, while "arr(i)" is looked up as a literal key.
        If sValiableName Like "?*(#*)" Then
            sKeyName = BeforeParenthesis(sValiableName, "(", "")
            iItemIndex = GetContentInParenthesis(sValiableName, "(", ")", False)
            ' This indexes the stored collection itself. Without a stored array, AssignValue keeps
            ' numeric-indexed names under the full literal key, so the next lines fall back to that key.
            vCollection = dicVarsTable(sKeyName)(iItemIndex)

            If vCollection Is Nothing Then
                vCollection = dicVarsTable(sValiableName)
            End If

        Else
            vCollection = dicVarsTable(sValiableName)
        End If

        ' The type name is captured here, before null replacement, so callers can tell a genuinely
        ' empty variable from one that holds vIfNullValue.
        sTypeName_out = TypeName(vCollection)

        If IsDBNull(vCollection) Then
            vCollection = vIfNullValue
        End If

        If vCollection Is Nothing Then
            vCollection = vIfNullValue
        End If

        ' Fractional values are returned as text with a dot separator, whatever the locale. For
        ' example, a Double that CStr renders as "1,5" comes back as "1.5".
        If IsFractionalTypeName(sTypeName_out) Then

            Debug.Assert(EqualsAny(sTypeName_out, "Double", "Currency") Or Day(Now) = 5)
            ReadValue = ReplaceCommaToDot(CStr(vCollection))
        Else
            ReadValue = vCollection
        End If

    End Function

    ''' <summary>
    ''' Writes a value into the table. With bDoSet, the object is stored as given, and either a
    ''' Nothing value or the text "Nothing" clears the entry. Otherwise, indexed names are routed to
    ''' arrays or composite keys, and literal text is normalised before it is stored.
    ''' </summary>
    Public Sub AssignValue(sValiableName As String, ByRef vVariableValue As Object, ByRef dicVarsTable As Object _
        , Optional bDoSet As Boolean = False, Optional ByRef sTypeName_out As String = "")

        On Error Resume Next

        sTypeName_out = ""

        ' The type name is set before any branch, so it is reported to the caller even when a
        ' later step fails and is skipped.
        sTypeName_out = TypeName(vVariableValue)

        Dim bHasQuotes As Boolean

        If sTypeName_out Like "frm*" Then
            Debug.Assert(True)
        ElseIf sTypeName_out = "Null" Then
            Debug.Assert(True)
        ElseIf sTypeName_out = "String()" Then
            Debug.Assert(True)
        Else
            Select Case CStr(vVariableValue)
                Case Is > ""
            End Select
        End If


        If bDoSet Then
            If sTypeName_out = "Nothing" Then
                dicVarsTable(sValiableName) = Nothing
            ElseIf CStr(vVariableValue) = "Nothing" Then
                dicVarsTable(sValiableName) = Nothing
            Else
                dicVarsTable(sValiableName) = vVariableValue
            End If
        Else
            ' A trailing " - vbEmptyString" marker is cut from string values before storage, so
            ' only the text in front of it is kept.
            If sTypeName_out = "String" Then
                If CStr(vVariableValue) Like "#,######*" Then
                    Debug.Assert(Not RemoveSubstrs(CStr(vVariableValue), True, ",", ".") Like "*[!0-9]*")
                End If
                If EndsWith(vVariableValue, " - vbEmptyString", False) Then
                    vVariableValue = RemoveEndSubstr(vVariableValue, " - vbEmptyString", True, True)
                End If
            End If

            If sValiableName Like "*(?*)" Then
                Dim sArrayName As String = BeforeParenthesis(sValiableName, "(", "")
                Dim sIndex As String = GetContentInParenthesis(sValiableName, "(", ")", False)

                ' A numeric index writes into an array stored under the base name. Otherwise the
                ' value is stored under the whole name, e.g. key "arr(3)", which ReadValue falls back to.
                If IsNumeric(sIndex) Then
                    ' Example: Me.ExcelRange(RowIndexExcel, ActiveBase.GetColumnIndexByName(sColName))
                    Dim iList As Integer = Val(sIndex)
                    If dicVarsTable.ContainsKey(sArrayName) AndAlso IsArray(dicVarsTable(sArrayName)) Then
                        Dim aList As Object = dicVarsTable(sArrayName)
                        aList(iList) = vVariableValue
                    Else
                        dicVarsTable(sValiableName) = vVariableValue
                    End If
                    Exit Sub
                Else
                    ' A non-numeric index is resolved through the table. For example, "arr(i)"
                    ' with i holding 3 is stored under the key "arr(3)", the literal key that
                    ' ReadValue falls back to. If the index is not a known variable, the value
                    ' drops through and is stored under the whole name.
                    If dicVarsTable.ContainsKey(sIndex) Then

                        Dim iList As Integer
                        iList = dicVarsTable(sIndex)
                        dicVarsTable(sArrayName & "(" & CStr(iList) & ")") = vVariableValue
                        Exit Sub

                    End If
                End If
            End If

            ' DBNull is stored as Nothing, so ReadValue later substitutes its default for it just
            ' as it does for an unset variable.
            If IsDBNull(vVariableValue) Then
                vVariableValue = Nothing
                dicVarsTable(sValiableName) = Nothing
            ElseIf IsArray(vVariableValue) Then
                dicVarsTable(sValiableName) = vVariableValue
            ElseIf LikesAny(CStr(vVariableValue), True, "*(#)", "*(##)", "*(###)") _
                    And dicVarsTable.ContainsKey(BeforeSubstr(CStr(vVariableValue), "(", False, 1, True, True, False, 0)) Then
                ' A value text such as "src(12)", whose base name is a table key, copies that
                ' element instead of storing the text. Only indexes of one to three digits match.
                Dim iList As Integer
                iList = GetContentInParenthesis(CStr(vVariableValue), "(", ")", False)
                dicVarsTable(sValiableName) = dicVarsTable(BeforeSubstr(CStr(vVariableValue), "(", False, 1, True, True, False, 0))(iList)
            Else
                ' Text in sharps is unwrapped only when MyIsDate accepts it as a date. Other
                ' sharp-wrapped text keeps its sharps.
                If IsInSharps(CStr(vVariableValue)) Then
                    Dim sValue As String = CStr(vVariableValue)
                    Dim dt As Date
                    Dim bTextIsEstablished As Boolean
                    If MyIsDate(sValue, dt, bTextIsEstablished) = True Then
                        vVariableValue = RemoveSharps(CStr(vVariableValue))
                    End If
                End If

                ' Quotes are stripped only when the same quote character wraps the text and does
                ' not occur inside it. So "abc" in double quotes becomes abc, but text with an
                ' inner double quote is stored unchanged, outer quotes included.
                If FirstChar(CStr(vVariableValue)) = """" And LastChar(CStr(vVariableValue)) = """" Then
                    If Not Contains(RemoveFirstAndEndOneChar(CStr(vVariableValue)), """", False, 0) Then
                        bHasQuotes = True
                    End If
                ElseIf FirstChar(CStr(vVariableValue)) = "'" And LastChar(CStr(vVariableValue)) = "'" Then
                    If Not Contains(RemoveFirstAndEndOneChar(CStr(vVariableValue)), "'", False, 0) Then
                        bHasQuotes = True
                    End If
                End If

                If bHasQuotes Then
                    dicVarsTable(sValiableName) = RemoveQuotes(CStr(vVariableValue), False, False)
                Else
                    dicVarsTable(sValiableName) = vVariableValue
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns True only for the listed scalar names plus Boolean, Variant and Empty. Array type
    ''' names, Recordset and any other name fall back to the Boolean default, False.
    ''' </summary>
    Private Function IsSimpleTypeName(sTypeName As String) As Boolean

        On Error Resume Next

        If EqualsAny(sTypeName, "String", "Integer", "Long", "Date", "DateTime", "Double") Then
            IsSimpleTypeName = True
        Else
            Select Case sTypeName
                Case "Boolean"
                    IsSimpleTypeName = True
                Case "Variant"
                    IsSimpleTypeName = True
                Case "Empty"
                    IsSimpleTypeName = True
                Case Else
                    If Contains(sTypeName, "()", False, 0) Then
                        ' e.g. "String()"
                        Return False
                    End If
                    If EqualsAny(sTypeName, "Recordset") Then
                        IsSimpleTypeName = False
                    End If
            End Select
        End If
    End Function

    ''' <summary>
    ''' Returns True at the first "=" not directly preceded by ":", so "a:=1" gives False and "a:=1,
    ''' b=2" gives True. lIn_out ends at that "=" position, or 0 when none qualifies.
    ''' </summary>
    Public Function ContainscEqualSign(sString As String, Optional ByRef lIn_out As Integer = Nothing) As Boolean
        ' Erlaubt cEqualSign: in vielen DOS-Befehlen, in Event-Filter: [EventData/Data='Source=Application']

        Dim cMatch As String

        lIn_out = 0
        Do
            lIn_out = InStr(lIn_out + 1, sString, "=")

            If lIn_out > 0 Then

                ' For an "=" in the first position, Left gives an empty string, so cMatch is empty
                ' and the sign counts as a real equals sign.
                cMatch = Right(Left(sString, lIn_out - 1), 1)
                Select Case cMatch
                    Case ":"
                        ContainscEqualSign = False
                    Case Else
                        ContainscEqualSign = True
                        Exit Function
                End Select
            Else
                Exit Do
            End If
        Loop
    End Function

    ''' <summary>
    ''' Returns True only when every ": "-separated part assigns to a name already in the table with
    ''' a non-expression value. Parts before a failing one stay assigned. iPartsCount_out is
    ''' incremented from whatever value the caller passed in.
    ''' </summary>
    Public Function ConsiderCodePartsWithColon(sCodeLine As String, dicVarsTable As Object _
                            , Optional ByRef iPartsCount_out As Integer = Nothing, _
                            Optional sXxxLine As String = "") As Boolean

        On Error Resume Next


        Dim iPartIndex As Integer
        Dim sCodePart As String
        Dim sVariableName As String
        Dim sValue As String

        Dim anCodeParts() As String
        ' Splitting on colon-plus-space leaves ":=" and a colon inside a value such as "a=b:c"
        ' inside one part.
        anCodeParts = Split(sCodeLine, ": ")

        Dim i As Integer

        ' i is never assigned, so the loop starts at index 0.
        For iPartIndex = i To UBound(anCodeParts)
            sCodePart = Trim(anCodeParts(iPartIndex))

            sVariableName = Trim(BeforeSubstr(sCodePart, "=", False, 1, True, True, False, 0))
            sValue = Trim(AfterSubstr(sCodePart, "=", False, 1, False, False, 1, 0))

            ' An unknown name or an expression value sets the flag to mean "not handled". The
            ' inversion at lblExit then turns that flag into the returned result. For example, "a
            ' = 1: b = 2" with both names known assigns "1" and "2" and returns True.
            If dicVarsTable.Exists(sVariableName) Then

                If IsExpression(sValue, False, "", "", "") Then
                    ConsiderCodePartsWithColon = True
                    GoTo lblExit
                Else
                    AssignValue(sVariableName, sValue, dicVarsTable)
                    iPartsCount_out += 1

                End If
            Else
                ConsiderCodePartsWithColon = True
                Exit For
            End If
        Next

lblExit:
        ConsiderCodePartsWithColon = Not ConsiderCodePartsWithColon
    End Function

    ''' <summary>
    ''' Splits a call line into the member name and its argument text, then returns the arguments as
    ''' an array. For example, "Foo(a, b)" gives member "Foo", parameters "a, b", and an array from
    ''' ParseParamsIntoArray.
    ''' </summary>
    Public Function RecognizeParameters(sLine As String, Optional ByRef dicVarsTable As Object = Nothing, _
                                        Optional ByRef sPropertyOrMethod_out As String = "", Optional ByRef sParams_out As String = "", Optional ByRef iParamsCount_out As Integer = 0) As Object
        On Error Resume Next

        Dim sFirstSpaceSign As String
        Dim iPosOfFirstSpace As Integer
        Dim asVariableNames() As Object

        sPropertyOrMethod_out = ""
        sParams_out = ""
        iParamsCount_out = 0

        ' Remove '() from e.g. 'db.Execute()'
        If EndsWith(sLine, "()", False) Then sLine = RemoveEndSubstr(sLine, "()", False, True)

        ' The split point is a space or "(", as located by GetNearestSubstrIn. Everything before
        ' it is the member name.
        iPosOfFirstSpace = GetNearestSubstrIn(sLine, True, " ", "(")
        If iPosOfFirstSpace > 0 Then
            sFirstSpaceSign = Mid(sLine, iPosOfFirstSpace, 1)
            sParams_out = Trim(Mid(sLine, iPosOfFirstSpace + 1))
            ' The closing parenthesis is dropped only when the split was at "(", so "Foo(x)"
            ' yields "x" while "Foo (x)" keeps "(x)".
            If sFirstSpaceSign = "(" And EndsWith(sParams_out, ")", False) Then sParams_out = Left(sParams_out, Len(sParams_out) - 1)
            sPropertyOrMethod_out = Left(sLine, iPosOfFirstSpace - 1)
        Else
            sParams_out = ""
            sPropertyOrMethod_out = Trim(sLine)
        End If

        Debug.Assert(sPropertyOrMethod_out <> "FindFirst")

        ' A fully quoted argument is kept as one parameter even when it contains commas.
        If IsInQuotes(sParams_out, True, True) Then
            ReDim asVariableNames(0)
            asVariableNames(0) = RemoveQuotes(sParams_out, True, False)
            iParamsCount_out = 1
        ElseIf ContainsPure(sParams_out, ",", False, 0) Then
            asVariableNames = ParseParamsIntoArray(sParams_out, dicVarsTable)
            Debug.Assert(UBound(asVariableNames) >= 0)
            iParamsCount_out = UBound(asVariableNames) + 1
        Else
            ' With no commas, the result is one element, so iParamsCount_out is 1 even when there
            ' is no argument text at all.
            ReDim asVariableNames(0)
            asVariableNames(0) = RemoveQuotes(sParams_out, True, False)
            iParamsCount_out = 1
        End If

        RecognizeParameters = asVariableNames
    End Function

#End Region

    ''' <summary>
    ''' Only names that start with "vb" followed by an uppercase letter are resolved. Anything else
    ''' returns Nothing with bFound_out left False.
    ''' </summary>
    Public Function GetVbConstantValue(sVbConstantName As String, Optional ByRef bFound_out As Boolean = Nothing) As Object

        On Error Resume Next

        bFound_out = False

        If sVbConstantName = "" Then
            Return Nothing
        End If

        ' Remain: vb&_vb_

        Dim anTerms() As String
        Dim iTerm As Integer
        Dim sTerm As String
        Dim oTermValue
        Dim lConstantValue

        lConstantValue = Nothing

        If sVbConstantName Like "vb[A-Z][A-Za-z]*" Then

            ' convert '&' to '+'
            If Contains(sVbConstantName, "&", False, 0) Then
                ' Both "&" and " + " become a bare "+", so "vbYesNo + vbQuestion" is summed as 4 +
                ' 32 = 36.
                sVbConstantName = Replace(sVbConstantName, "&", "+")
            End If

            If Contains(sVbConstantName, " + ", False, 0) Then
                sVbConstantName = Replace(sVbConstantName, " + ", "+")
            End If

            ' Any space left after normalising means the text is not a clean constant expression,
            ' so the method returns Nothing without a value.
            If ContainsSpaces(sVbConstantName) Then
                GoTo lblExit
            ElseIf Contains(sVbConstantName, "+", False, 0) Then
                anTerms = Split(sVbConstantName, "+")
                lConstantValue = 0
                For iTerm = 0 To UBound(anTerms)
                    sTerm = ""
                    oTermValue = Nothing
                    sTerm = anTerms(iTerm)
                    oTermValue = GetVbConstantValue(sTerm)
                    ' Unknown terms are skipped and add nothing. bFound_out is still set True
                    ' after the loop, even if no term resolved.
                    If oTermValue Is Nothing Then
                        Continue For ' in "For-Next"-Loop
                    Else
                        lConstantValue += oTermValue
                    End If
                Next
                bFound_out = True
            Else
                ' Known names map to fixed numbers or, for vbCrLf and vbCr, to the line-break
                ' strings. Unknown vb names are passed to EvalVbConstantByVbScript.
                Select Case sVbConstantName
                    Case "vbDefault"
                        lConstantValue = 0
                    Case "vbArrow"
                        lConstantValue = 1
                    Case "vbCrosshair"
                        lConstantValue = 2
                    Case "vbIbeam"
                        lConstantValue = 3
                    Case "vbIconPointer"
                        lConstantValue = 4
                    Case "vbSizePointer"
                        lConstantValue = 5
                    Case "vbSizeNESW"
                        lConstantValue = 6
                    Case "vbSizeNS"
                        lConstantValue = 7
                    Case "vbSizeNWSE"
                        lConstantValue = 8
                    Case "vbSizeWE"
                        lConstantValue = 9
                    Case "vbUpArrow"
                        lConstantValue = 10
                    Case "vbHourglass"
                        lConstantValue = 11
                    Case "vbNoDrop"
                        lConstantValue = 12
                    Case "vbArrowHourglass"
                        lConstantValue = 13
                    Case "vbArrowQuestion"
                        lConstantValue = 14
                    Case "vbSizeAll"
                        lConstantValue = 15
                    Case "vbCustom"
                        lConstantValue = 99


                    'vbYesNoCancel	Display Yes, No, and Cancel buttons.
                    Case "vbYesNoCancel"
                        lConstantValue = 3

                        'vbYesNo	Display Yes and No buttons.
                    Case "vbYesNo"
                        lConstantValue = 4

                        'vbYes	A Yes answer.
                    Case "vbYes"
                        lConstantValue = 6

                        'vbNo	A No answer.
                    Case "vbNo"
                        lConstantValue = 7

                        'vbCancel	A Cancel answer.
                    Case "vbCancel"
                        lConstantValue = 2

                        'vbCritical	Critical message.
                    Case "vbCritical"
                        lConstantValue = 16

                        'vbQuestion	Warning query.
                    Case "vbQuestion"
                        lConstantValue = 32

                        'vbExclamation	Warning message.
                    Case "vbExclamation"
                        lConstantValue = 48

                        'vbInformation	Information message.
                    Case "vbInformation"
                        lConstantValue = 64

                        'vbAbortRetryIgnore	Display Abort, Retry, and Ignore buttons.
                    Case "vbAbortRetryIgnore"
                        lConstantValue = 2
                        'vbDefaultButton2	Second button is the default.
                    Case "vbDefaultButton2"
                        lConstantValue = 256
                        'vbDefaultButton3	Third button is the default.
                    Case "vbDefaultButton3"
                        lConstantValue = 512

                        'vbDefaultButton4	Fourth button is the default.
                    Case "vbDefaultButton4"
                        lConstantValue = 768

                    Case "vbCrLf"
                        lConstantValue = vbCrLf

                    Case "vbCr"
                        lConstantValue = vbCr
                    Case Else
                        lConstantValue = EvalVbConstantByVbScript(sVbConstantName, False)
                End Select
                ' lConstantValue is an untyped Object, so a result of 0, as from vbDefault, is a
                ' boxed value rather than Nothing and still counts as found.
                If Not lConstantValue Is Nothing Then
                    bFound_out = True
                End If
            End If
        End If
lblExit:
        GetVbConstantValue = lConstantValue
    End Function

#End Region

End Module
