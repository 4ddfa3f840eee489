' Turns recordset expressions written as script text into values by looking up the named objects
' in a variables table and reading fields or properties through late binding.
' ReadRecordsetProperty rewrites ".Fields(" as "(", counts dots to pick a path, and resolves the
' field key. It then checks the variable with RecordsetIsOk and reads either the current row's
' Value or another property with CallByName. FieldExistsInRecordset checks a field by index or by
' case-insensitive name. DoConcatenationInsideParenthesis rewrites the " & " arguments of known
' functions. Every routine runs under On Error Resume Next, so a failing late-bound call leaves
' outputs at their defaults instead of raising.
Option Compare Binary
Option Explicit On
Option Strict Off

Imports System.Web
Imports IxbeVex.VbalDatatypes

Partial Public Module MVBScript

    '-----------------------------------------------------------------------------------
    ' Procedure: ReadRecordsetProperty
    ' Description: Use this function when the parameter is a Recordset property, to read that property
    '             Valid examples of Recordset properties:
    '                rstA.Fields(0).Value ' DAO, ADO, RDO
    '                rstA.Fields(1).Name
    '                rstA.Fields(varFields).Name 'Must be <> Value
    '                rstA(1).Name
    '                rstA(varFields).Name
    '-----------------------------------------------------------------------------------
    '
    Public Function ReadRecordsetProperty(ByVal sRecordsetExp As String, Optional ByVal dicVarsTable As Object = Nothing _
                                        , Optional ByRef sRecordsetProperty_out As String = "", Optional ByRef lRecordsetFieldType_out As Integer = 0 _
                                        , Optional ByRef bFractional_out As Boolean = False _
                                        , Optional ByVal bFractionalCommaToDot As Boolean = True) As Object
        ' A failing lookup or late-bound read does not stop the function; the value is simply left
        ' unassigned, so the function returns Nothing.
        On Error Resume Next
        Dim sHeader As String

        ' Outputs are reset first, so every early exit reports no property, type 0 and not
        ' fractional.
        sRecordsetProperty_out = ""
        lRecordsetFieldType_out = 0
        bFractional_out = False

        If sRecordsetExp = "" Then
            Exit Function
        End If


        Dim rst0, varDic As Object
        Dim varField, varValue As Object 'Can be either String, or Integer

        Dim sRecordsetName As String
        Dim sDivider As String

        Dim lParenthesisType As Integer
        Dim lDots As Integer
        Dim sRecordsetExp_Replaced As String
        Dim bParenthesisHasNumberVariable As Boolean
        Dim bDotHasFieldsKeyword As Boolean

        Dim bRecordsetIsOk As Boolean
        Dim sAns_ok As String
        Dim sMsg As String
        Dim sType As String
        Dim sErrorDescription As String

        sRecordsetExp_Replaced = sRecordsetExp

        ' The replacement ignores case, so "rstA.Fields(0).Value" and "rstA.fields(0).Value" both
        ' become "rstA(0).Value", which has one dot.
        sRecordsetExp_Replaced = Replace(sRecordsetExp_Replaced, ".Fields(", "(", , , vbTextCompare)

        ' The dot count chooses the branch below, and dots inside the parentheses are counted too.
        lDots = SubstringCount(sRecordsetExp_Replaced, ".")

        If sRecordsetExp_Replaced Like "*.Fields(*).*" And lDots = 2 Then
            sRecordsetExp_Replaced = Replace(sRecordsetExp_Replaced, ".Fields(", "(", , , vbTextCompare)
        End If

        ' The recordset name is the text ahead of the parenthesis or dot; for "rstA(1).Name" it is
        ' "rstA".
        sRecordsetName = BeforeNearestSubstr(sRecordsetExp_Replaced, True, "(", ".")

        ' A bare "rstA(1)" with no dot gets ".Value" appended, so it follows the same path as
        ' "rstA(1).Value".
        If sRecordsetExp_Replaced Like sRecordsetName & "(*)" And lDots = 0 Then
            sRecordsetExp_Replaced = sRecordsetExp_Replaced & ".Value"
            lDots = 1
        End If

        ' Field branch: a parenthesised key followed by exactly one dot and a property name.
        If sRecordsetExp_Replaced Like "*(*).*" And lDots = 1 Then

            ' The property is the word after the last dot, for example "Name" or "Value";
            ' GetStartingWord keeps only its leading word.
            sRecordsetProperty_out = AfterSubstrRev(sRecordsetExp_Replaced, ".")
            Debug.Assert(Not ContainsAny(sRecordsetProperty_out, True, ",", " "))
            Debug.Assert(Not Contains(sRecordsetProperty_out, ","))
            sRecordsetProperty_out = GetStartingWord(sRecordsetProperty_out)

            ' The text between the parentheses is the field key, for example "1", a quoted name or
            ' a variable name such as "varFields".
            varField = GetContentInParenthesis(sRecordsetExp_Replaced, "(", ")")

            ' A numeric key becomes an Integer index. A number beyond the Integer range makes CInt
            ' fail, and under Resume Next the key keeps its text.
            If IsNumeric(varField) Then
                varField = CInt(varField)
            ElseIf IsInQuotes(varField) Then
                varField = RemoveQuotation(varField)
            Else
                ' An unquoted, non-numeric key is treated as a script variable and replaced by its
                ' value; if the table lacks it, the text itself is used as the field name.
                If dicVarsTable.ContainsKey(varField) Then
                    varField = dicVarsTable(varField)
                End If
            End If

            ' A bracketed key such as "[Full Name]" is used without its brackets.
            If IsInBrackets(varField) Then

                varField = RemoveBrackets(varField)
                Debug.Assert(Day(Now) = 11)

            End If

            ' RecordsetIsOk shows its own message box when the variable is missing, and the
            ' function then returns Nothing.
            bRecordsetIsOk = RecordsetIsOk(dicVarsTable, sRecordsetName)

            If bRecordsetIsOk Then

                ' If the lookup fails, varDic keeps Nothing, and the "Nothing" branch below
                ' handles it.
                varDic = dicVarsTable(sRecordsetName).Fields(varField)


                sType = TypeName(varDic)

                If sType = "Field" Then

                    ' Value is read through the recordset's current row. When BOF or EOF is set
                    ' there is no current row, so varValue stays Nothing, but the field type is
                    ' still reported.
                    If sRecordsetProperty_out = "Value" Then
                        ' This gives error when Recordset is Eof or Bof
                        On Error Resume Next
                        rst0 = dicVarsTable(sRecordsetName)
                        If rst0.BOF Or rst0.EOF Then
                            Debug.Assert(Day(Now) = 25)
                        Else
                            varValue = rst0(varField).Value
                        End If
                        lRecordsetFieldType_out = dicVarsTable(sRecordsetName).Fields(varField).Type

                    Else
                        ' Any other property, such as Name, is read by late binding on the Field
                        ' object itself.
                        varValue = CallByName(varDic, sRecordsetProperty_out, CallType.Get)
                        lRecordsetFieldType_out = varDic.Type
                    End If

                    ' For fractional numeric field types the value is converted to text with a
                    ' comma changed to a dot, for example "3,5" becomes "3.5". Empty text is left
                    ' unchanged.
                    bFractional_out = FractionalNumericFieldType(lRecordsetFieldType_out)
                    If bFractional_out Then
                        If bFractionalCommaToDot Then
                            Debug.Assert(Not Contains(GetValid(varValue), ","))
                            sDivider = GetValid(varValue)
                            If sDivider > "" Then
                                varValue = ReplaceCommaToDot(sDivider)
                            End If
                        End If
                    End If

                    sErrorDescription = Err.Description

                ElseIf sType = "Empty" Or sType = "Nothing" Then
                    Debug.Assert(Day(Now) = 20)
                    'check that Fields(varField) exists in dicRecordssets
                    If Not FieldExistsInRecordset(dicVarsTable(sRecordsetName), varField) Then

                        sHeader = "VBScript Interpreter"
                        sMsg = "In the recordset " & sRecordsetName & " " _
                                & "missing field" & " " & varField & vbCr _
                                & "Expression" & ": " & sRecordsetExp & vbCr _
                                & "Check Your VBScript code."
                        MsgBox(sMsg, vbExclamation, sHeader)
                    End If

                    sAns_ok = "ERROR"
                End If
            Else
                sAns_ok = "ERROR"
                Exit Function
            End If

        ElseIf sRecordsetExp_Replaced Like "*.*" Then

            ' One dot and no parentheses means a recordset-level property, such as
            ' "rstA.RecordCount", read directly from the recordset object.
            If lDots = 1 Then
                sRecordsetProperty_out = AfterSubstrRev(sRecordsetExp_Replaced, ".")
                rst0 = dicVarsTable(sRecordsetName)
                varValue = CallByName(rst0, sRecordsetProperty_out, CallType.Get)
            ElseIf lDots > 1 Then
                'rstAttended.sort
                sRecordsetProperty_out = GetStartingWord(AfterSubstr(sRecordsetExp_Replaced, ".", , 1))
                ' With two or more dots, each "name.property" occurrence is replaced in the text
                ' by the property's value. For "rstA.Sort & rstA.Filter", Sort is substituted
                ' first, and because "rstA." still remains, Filter is substituted next.
                varDic = dicVarsTable(sRecordsetName)

                Debug.Assert(TypeName(varDic) = "Recordset")
                varValue = CallByName(varDic, sRecordsetProperty_out, CallType.Get)
                sRecordsetExp_Replaced = Replace(sRecordsetExp_Replaced, sRecordsetName & "." & sRecordsetProperty_out, varValue)

                If Contains(sRecordsetExp_Replaced, sRecordsetName & ".") Then
                    'rstAttended.sort.columnB
                    sRecordsetProperty_out = GetStartingWord(AfterSubstr(sRecordsetExp_Replaced, sRecordsetName & "."))
                    varValue = CallByName(varDic, sRecordsetProperty_out, CallType.Get)
                    sRecordsetExp_Replaced = Replace(sRecordsetExp_Replaced, sRecordsetName & "." & sRecordsetProperty_out, varValue)
                End If
                ' On this path the result is the rewritten text, not a single property value.
                varValue = sRecordsetExp_Replaced
            Else
                ' lDots=0
                ' nothing to do
            End If

        End If

        ' When no branch assigns varValue, the function returns Nothing.
        ReadRecordsetProperty = varValue

        'Do not print a report about this operation
        'Because the operand could be an expression like "Zzz(25, 11) / 0.8"
        '      with dot, but not a recordset property
    End Function

    ''' <summary>
    ''' Returns True when the name is in the table and its value is not Empty; values of any other
    ''' type, not only Recordset, are accepted. Unless suppressed, a failure shows a message box.
    ''' </summary>
    Public Function RecordsetIsOk(ByVal dicVarsTable As Object, ByVal sRecordsetName As String _
                                    , Optional ByVal bShowErrorMessage As Boolean = True) As Boolean
        ' It is called from ReadRecordsetProperty of modMVBScriptEmulator
        Dim sMsg As String
        Dim sType As String

        On Error Resume Next

        ' enhanced 19/4/2010
        If dicVarsTable.ContainsKey(sRecordsetName) Then
            sType = TypeName((dicVarsTable(sRecordsetName)))

            ' Empty means the variable was declared in the script but never given a value.
            If sType = "Empty" Then
                ' The variable has no value: it is not usable
            ElseIf sType = "Recordset" Then
                RecordsetIsOk = True
            Else
                ' Not a Recordset
                ' array?
                RecordsetIsOk = True
            End If

        End If

        If Not RecordsetIsOk Then
            If bShowErrorMessage Then
                sMsg = "Variable " & sRecordsetName & " has not been created."

                MsgBox(sMsg, vbExclamation, "ERROR")
            End If
        End If
    End Function


    Public Function FieldExistsInRecordset(ByVal rstA As Object, ByVal sField As String, Optional ByRef lFieldType_out As Integer = 0 _
                                            , Optional ByRef sFieldsLine_out As String = "", Optional ByVal bFieldCanBeIndex As Boolean = True) As Boolean
        'It is called from DimAndUpdateDicRecordsets, DicRecordsetGetRSMeta, ReadRecordsetProperty of modMVBScriptEmulator
        Dim lLastField As Integer
        Dim varField As Object
        Dim sTypeName As String
        Dim sFieldName As String

        On Error Resume Next


        ' Outputs are reset so that an early False leaves no stale type or field list.
        lFieldType_out = 0
        sFieldsLine_out = ""

        ' An empty field name or a Nothing object never counts as existing.
        If sField = "" Or rstA Is Nothing Then
            FieldExistsInRecordset = False
            Exit Function
        End If

        sTypeName = TypeName(rstA)


        ' For a Recordset, the check runs only when State is 1; a closed recordset yields False.
        If sTypeName = "Recordset" Then
            ' 19/4/2010 enhanced
            If rstA.State = 1 Then ' adOpen

                ' Names are compared in lower case, so "AGE" matches a field called "Age".
                sFieldName = LCase(sField)
                ' When indexes are allowed, a numeric name is a zero-based position: "3" exists
                ' when the recordset has at least 4 fields.
                If IsNumeric(sFieldName) And bFieldCanBeIndex Then
                    'For Recordsets of adPositionableFieldsByIndex only
                    If CLng(sFieldName) < rstA.Fields.Count Then
                        FieldExistsInRecordset = True
                        lFieldType_out = rstA(CInt(sFieldName)).Type
                    End If

                Else
                    'Recordset of name fields
                    For lLastField = 0 To rstA.Fields.Count - 1

                        ' The loop stops at the first field whose name matches.
                        If LCase(rstA(lLastField).Name) = sFieldName Then

                            FieldExistsInRecordset = True
                            lFieldType_out = rstA(lLastField).Type
                            Exit For
                        Else
                            ' Each non-matching name is appended with ";" separators. On a miss
                            ' this lists every field, for example "Id;Name;Age"; on a hit it lists
                            ' only the fields before the match.
                            sFieldsLine_out = sFieldsLine_out & IIf(sFieldsLine_out > "", ";", "") & rstA(lLastField).Name
                        End If

                    Next

                End If
            End If
        ElseIf sTypeName = "DataTable" Then
            'Recordsets converted to DataTable:
            'rstAttended_VALID, rstAttended, rstAttendedByDoctor
            FieldExistsInRecordset = FieldExistsInDataTable(rstA, sField, lFieldType_out, "")


        End If


    End Function
    ''' <summary>
    ''' Scans every opening parenthesis from left to right. Innermost argument lists of known script
    ''' functions that contain " &amp; " are rewritten with their parsed arguments, and the
    ''' rewritten text is returned.
    ''' </summary>
    Private Function DoConcatenationInsideParenthesis(ByVal sExpression As String, ByRef dicVarsTable As Object) As String
        On Error Resume Next

        Dim bFoundFunction As Boolean
        Dim l As Integer
        Dim lOpeningParenthesisLastPosition As Integer
        Dim sLeftSubstr As String
        Dim sINSIDE_PARENTHESIS_STRING As String
        Dim sFunctionName As String
        Dim sFunctionType As String
        Dim sRightSubstr As String
        Dim sExpression_Invariant As String


        ' Starts as empty text, so the result is "" if the function ends before the last
        ' assignment.
        DoConcatenationInsideParenthesis = ""

        ' The working copy is rewritten in place, and the scan continues through the rewritten
        ' text.
        sExpression_Invariant = sExpression

        lOpeningParenthesisLastPosition = 0
        Do
            ' The next search starts just after the previous "(". A rewrite changes only the text
            ' after that "(", so the saved position stays valid.
            lOpeningParenthesisLastPosition = InStr(lOpeningParenthesisLastPosition + 1, sExpression_Invariant, "(")
            If lOpeningParenthesisLastPosition > 0 Then
                l = 0
                sLeftSubstr = ""
                sINSIDE_PARENTHESIS_STRING = ""
                sFunctionName = ""
                sFunctionType = ""
                sRightSubstr = ""
                bFoundFunction = False

                ' Position of the matching ")", or 0 when there is none, which ends the scan.
                l = GetClosingParenthesisIn(sExpression_Invariant, lOpeningParenthesisLastPosition)
                If l > 0 Then ' found the function

                    ' For "Trim(a & b)" the "(" is at 5 and the ")" at 11, giving left "Trim(",
                    ' inside "a & b" and right ")".
                    sLeftSubstr = Left(sExpression_Invariant, lOpeningParenthesisLastPosition)
                    sINSIDE_PARENTHESIS_STRING = Mid(sExpression_Invariant, lOpeningParenthesisLastPosition + 1, l - lOpeningParenthesisLastPosition - 1)
                    sRightSubstr = Mid(sExpression_Invariant, l)
                    ' Only innermost argument lists are rewritten; an outer one is skipped, and
                    ' its inner lists are handled when the scan reaches their own "(".
                    If Not ContainsAny(sINSIDE_PARENTHESIS_STRING, True, "(", ")") Then

                        ' To remove breaks by very long sentences.
                        If Contains(sINSIDE_PARENTHESIS_STRING, " & ") Then

                            ' The function name is the last word before the "(".
                            sFunctionName = GetEndingWord(RemoveEndSubstr(sLeftSubstr, "("))
                            If sFunctionName > "" Then

                                ' IsKnownFunction sets the kind. Only "VbaFunction" triggers a
                                ' rewrite; reserved words and other kinds are left unchanged.
                                If IsKnownFunction(sFunctionName, sFunctionType) Then

                                    If sFunctionType = "VbaFunction" Then
                                        bFoundFunction = True
                                    ElseIf sFunctionType = "ReservedWord" Then
                                        bFoundFunction = False
                                    End If

                                    If bFoundFunction Then
                                        ' Removing "' & '" joins adjacent quoted literals, so 'ab'
                                        ' & 'cd' becomes 'abcd'.
                                        If Contains(sINSIDE_PARENTHESIS_STRING, "' & '") Then
                                            sINSIDE_PARENTHESIS_STRING = Replace(sINSIDE_PARENTHESIS_STRING, "' & '", "")
                                        End If

                                        Dim varParams As Object, sParam1 As String

                                        ' The arguments are parsed with access to the variable
                                        ' table and joined back with ", ".
                                        varParams = ParseParamsIntoArray(sINSIDE_PARENTHESIS_STRING, dicVarsTable)
                                        sParam1 = Join(varParams, ", ")

                                        Debug.Assert(sINSIDE_PARENTHESIS_STRING = sParam1 Or Day(Now) = 28)

                                        ' Only the argument text between "(" and ")" is replaced;
                                        ' the function name and the rest of the expression are
                                        ' kept.
                                        sExpression_Invariant = sLeftSubstr & sParam1 & sRightSubstr
                                    End If

                                End If
                            End If
                        End If

                    Else ' Got other parenthesis: continue looking (example 555*(ROUND(7.4) = 7 (TRUE) AND ROUND(3.6) = 3))
                        Debug.Assert(True)
                    End If

                Else
                    ' Found an opening-parenthesis with no closing-parenthesis
                    'Exit loop
                    Exit Do

                End If ' (if l > 0 ) found the function

            Else ' (if IndexOfOpeningBracket > 0 )
                'Exit loop
                Exit Do

            End If '  (if IndexOfOpeningBracket > 0 )
        Loop

        DoConcatenationInsideParenthesis = sExpression_Invariant

        Debug.Assert(Not Contains(sExpression_Invariant, "'1. ")) 'No function is found


    End Function


End Module
