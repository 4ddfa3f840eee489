' Turns VBScript-style constant names and string concatenation expressions into literal values.
' GetVbConstantValue maps a vb-prefixed name, or a sum of such names joined with + or &, to a
' number or string. Names outside its own table go to EvalVbConstantByVbScript.
' ConsiderConcatenationCombinations cleans a concatenation expression and splits it on &. It
' replaces each operand with a literal, a constant or a value read from the caller's variable
' dictionary, then joins the parts into one string. Both functions run under On Error Resume Next
' and report success through an optional ByRef flag instead of raising errors.
#Region "Imports"
Imports System.Diagnostics
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Web

Imports GarvaNor.MDataBinding
Imports GarvaNor.MBinding
Imports GarvaNor.MDataView
Imports GarvaNor.MFile
Imports GarvaNor.MSqlProcs
Imports GarvaNor.MSql
Imports GarvaNor.MStrings
Imports GarvaNor.MReflection
Imports GarvaNor.MCompatibility
Imports GarvaNor.MUnitOfWork
Imports GarvaNor.SimpleSecurityDB
#End Region

Partial Public Module MVBScript

#Region "Constants"

#End Region

#Region "Enums"

#End Region

#Region "GetVbConstantValue"
    ''' <summary>
    ''' Returns the constant's value, or Nothing with bFound_out left False for an empty name, a
    ''' name not shaped like vb plus an uppercase letter, or a name that still contains spaces after
    ''' the operators are normalized.
    ''' </summary>
    Function GetVbConstantValue(ByVal sVbConstantName As String, Optional ByRef bFound_out As Boolean = Nothing) As Object
        ' Any failing statement, including a late-bound addition of incompatible parts in the sum
        ' loop, is skipped and the function carries on with whatever value it already holds.
        On Error Resume Next
        bFound_out = False

        If sVbConstantName = "" Then Return Nothing

        Dim aConstituentsOfSum() As String
        Dim i As Integer
        Dim sPart As String
        Dim vPartValue As Object

        If sVbConstantName Like "vb[A-Z][A-Za-z]*" Then
            ' For example, "vbYesNo & vbQuestion" becomes "vbYesNo + vbQuestion" here and
            ' "vbYesNo+vbQuestion" on the next line, so the space check below does not reject it.
            If Contains(sVbConstantName, "&", False, 0) Then sVbConstantName = Replace(sVbConstantName, "&", "+")
            If Contains(sVbConstantName, " + ", False, 0) Then sVbConstantName = Replace(sVbConstantName, " + ", "+")

            ' An operand list with stray spaces, such as "vbYesNo +vbQuestion", lands in this
            ' empty branch and yields Nothing.
            If ContainsSpaces(sVbConstantName) Then
            ElseIf Contains(sVbConstantName, "+", False, 0) Then
                ' Each part is resolved by a recursive call, so "vbYesNo+vbQuestion" sums 4 and 32
                ' to give 36.
                aConstituentsOfSum = Split(sVbConstantName, "+")
                GetVbConstantValue = 0
                For i = 0 To UBound(aConstituentsOfSum)
                    sPart = ""
                    vPartValue = Nothing
                    sPart = aConstituentsOfSum(i)
                    vPartValue = GetVbConstantValue(sPart)
                    ' Parts that resolve to Nothing add nothing, and the flag below is set True
                    ' even if no part was recognized.
                    If vPartValue IsNot Nothing Then
                        GetVbConstantValue += vPartValue
                    End If
                Next
                bFound_out = True
            Else
                ' The table covers mouse pointer, message box button and icon, and default button
                ' values; anything else falls through to the script evaluator.
                Select Case sVbConstantName
                    Case "vbDefault" : GetVbConstantValue = 0
                    Case "vbArrow" : GetVbConstantValue = 1
                    Case "vbCrosshair" : GetVbConstantValue = 2
                    Case "vbIbeam" : GetVbConstantValue = 3
                    Case "vbIconPointer" : GetVbConstantValue = 4
                    Case "vbSizePointer" : GetVbConstantValue = 5
                    Case "vbSizeNESW" : GetVbConstantValue = 6
                    Case "vbSizeNS" : GetVbConstantValue = 7
                    Case "vbSizeNWSE" : GetVbConstantValue = 8
                    Case "vbSizeWE" : GetVbConstantValue = 9
                    Case "vbUpArrow" : GetVbConstantValue = 10
                    Case "vbHourglass" : GetVbConstantValue = 11
                    Case "vbNoDrop" : GetVbConstantValue = 12
                    Case "vbArrowHourglass" : GetVbConstantValue = 13
                    Case "vbArrowQuestion" : GetVbConstantValue = 14
                    Case "vbSizeAll" : GetVbConstantValue = 15
                    Case "vbCustom" : GetVbConstantValue = 99

                    Case "vbYesNoCancel" : GetVbConstantValue = 3
                    Case "vbYesNo" : GetVbConstantValue = 4
                    Case "vbYes" : GetVbConstantValue = 6
                    Case "vbNo" : GetVbConstantValue = 7
                    Case "vbCancel" : GetVbConstantValue = 2

                    Case "vbCritical" : GetVbConstantValue = 16
                    Case "vbQuestion" : GetVbConstantValue = 32
                    Case "vbExclamation" : GetVbConstantValue = 48
                    Case "vbInformation" : GetVbConstantValue = 64

                    Case "vbAbortRetryIgnore" : GetVbConstantValue = 2
                    Case "vbDefaultButton2" : GetVbConstantValue = 256
                    Case "vbDefaultButton3" : GetVbConstantValue = 512
                    Case "vbDefaultButton4" : GetVbConstantValue = 768

                    ' These two entries return strings rather than numbers.
                    Case "vbCrLf" : GetVbConstantValue = vbCrLf
                    Case "vbCr" : GetVbConstantValue = vbCr

                    Case Else : GetVbConstantValue = EvalVbConstantByVbScript(sVbConstantName, False)
                End Select

                ' The flag depends only on a non-Nothing result, so a fallback result counts as
                ' found too.
                If GetVbConstantValue IsNot Nothing Then
                    bFound_out = True
                End If
            End If
        End If
    End Function
#End Region

#Region "ConsiderConcatenationCombinations"
    ''' <summary>
    ''' Tries to fold an &amp; concatenation into one plain string, with variables read from
    ''' dicVarsTable. If an operand cannot be resolved, it returns the cleaned input with
    ''' bCombinationFound_out False. A single-operand expression is also returned unchanged with the
    ''' flag False.
    ''' </summary>
    Function ConsiderConcatenationCombinations(ByVal sExpression As String, ByRef dicVarsTable As Object, Optional ByRef bCombinationFound_out As Boolean = Nothing) As String
        On Error Resume Next
        bCombinationFound_out = False

        Dim aVals() As String
        Dim bInsideQuotes As Boolean
        Dim bInsideParenthesis As Boolean
        Dim bNoReplacementFound As Boolean = False
        Dim bValueInsideQuotesIsDateExpression As Boolean
        Dim sResult As String
        Dim i, Q As Integer
        Dim sFuncName As String
        Dim sVal As String
        Dim sVariable As String
        Dim sVarName As String
        Dim sPropName As String
        Dim sVarType As String
        Dim sStatus As String

        Dim sCleanDatasourceExpression As String
        Dim bIsSqlCommand As Boolean
        Dim sValueDiscarded As String

        Dim sParenthesis As String
        Dim iParenthesis As Integer
        Dim iOpenParenCount As Integer
        Dim iClosedParenCount As Integer
        Dim sFirstParenthesis As String
        Dim sLastParenthesis As String
        Dim sReportCode As String

        sCleanDatasourceExpression = sExpression
        ' Removes the quote-ampersand-quote joins between adjacent literals, so "ab" & "cd"
        ' becomes "abcd"; the next lines cover extra spaces and single-quoted joins.
        sCleanDatasourceExpression = Replace(sCleanDatasourceExpression, """ & """, "")
        sCleanDatasourceExpression = Replace(sCleanDatasourceExpression, """ &  """, "")
        sCleanDatasourceExpression = Replace(sCleanDatasourceExpression, """  & """, "")
        sCleanDatasourceExpression = Replace(sCleanDatasourceExpression, "' & '", "")
        ' Collapses the double space before a quote-tick-comma sequence so later splitting sees a
        ' uniform separator.
        sCleanDatasourceExpression = Replace(sCleanDatasourceExpression, " &  ""',", " & ""',")

        sCleanDatasourceExpression = DoConcatenationInsideParenthesis(sCleanDatasourceExpression, dicVarsTable)

        'Do processing only if have two quotes
        Dim iQCount As Integer = SubstringCount(sCleanDatasourceExpression, """", False, Nothing)
        ' Only with exactly one double-quoted literal, a trailing integer is moved inside the
        ' quotes: "Report " & 12 becomes "Report 12".
        If iQCount = 2 Then
            sReportCode = GetEndingIntegerNumber(sCleanDatasourceExpression, False)
            If sReportCode > "" Then
                If Likes(sCleanDatasourceExpression, "*"" & " & sReportCode, False) Then
                    sCleanDatasourceExpression = ReplaceEndSubstr(sCleanDatasourceExpression, True, """ & " & sReportCode, sReportCode & """")
                End If
            End If

            ' Same for a leading integer: 12 & " items" becomes "12 items".
            sReportCode = GetStartingIntegerNumber(sCleanDatasourceExpression)
            If sReportCode > "" Then
                If Likes(sCleanDatasourceExpression, sReportCode & " & ""*", False) Then
                    sCleanDatasourceExpression = ReplaceStartSubstr(sCleanDatasourceExpression, sReportCode & " & """, """" & sReportCode, True)
                End If
            End If
        End If

        ' The SQL test runs on the text without quotes, and its result also switches on the
        ' SQL-specific value handling in the loop.
        bIsSqlCommand = IsSqlCommand(RemoveQuotes(sCleanDatasourceExpression, False, False), True, "")
        If bIsSqlCommand Then
            sCleanDatasourceExpression = TryRemoveSimpleConcatenations(sCleanDatasourceExpression, """", "&")
        End If

        aVals = MySplitEx(sCleanDatasourceExpression, "&", True, False, """", "")

        ' No & separator means nothing to combine; the flag stays False.
        If UBound(aVals) = 0 Then
            sResult = sCleanDatasourceExpression
        Else
            For i = 0 To UBound(aVals)
                sVal = ""
                bValueInsideQuotesIsDateExpression = False

                sVal = Trim(aVals(i))
                ' Quoted operands are stored without their outer quotes, so later neighbours and
                ' the final join see raw text.
                If StartsWith(sVal, """", False) And EndsWithQuote(sVal, """") Then
                    'String: remove outside quotes
                    If SubstringCount(sVal, """", False, Nothing) = 2 Then
                        aVals(i) = RemoveQuotes(sVal, False, False)
                    Else
                        aVals(i) = RemoveQuotes(sVal, False, False)
                    End If
                ElseIf sVal Like "vb[A-Z][A-Za-z]*" And Not Contains(sVal, " ", False, 0) Then
                    'vbCrLf, etc
                    aVals(i) = EvalVbConstant(sVal)
                ElseIf IsNumeric(sVal) Then
                    'value not replaced, no action required
                    aVals(i) = sVal
                ElseIf IsKnownFunction(BeforeParenthesis(sVal, "(", ""), sFuncName) Then
                    'function call, no action required
                ElseIf dicVarsTable.Exists(sVal) Then
                    'Value found in dictionary
                    aVals(i) = ReadValue(sVal, dicVarsTable, Nothing, "")
                    ' For SQL text an unset variable is replaced according to its name prefix: i
                    ' plus uppercase gives "0" and s plus uppercase gives an empty string. Any
                    ' other name keeps the value that ReadValue returned.
                    If bIsSqlCommand Then
                        'In case of mismatching quotes (case of datatype char) do not value in quotes so not to show a syntax error in the sql command.
                        'However do not clean-up quotes related to real strings. 
                        'The checking for real or char data type is based on an estimation based on the char variable name : sVariableName.
                        'So, to use this feature, name conveniently your char variables, like cShortName.
                        If IsNothing(dicVarsTable(sVal)) Then
                            If sVal Like "i[A-Z][A-z]*" Then
                                aVals(i) = "0"
                            ElseIf sVal Like "s[A-Z][A-z]*" Then
                                aVals(i) = ""
                            Else
                                'Do not know
                            End If
                        Else
                            ' A date value is reformatted only when it sits between # delimiters
                            ' in its neighbouring operands.
                            If IsDate(aVals(i)) Then
                                'The datatype of the datafield or SqlParameter is char, and so an expression representing a date must be contained between single ticks (#)
                                'Let's see if the expression is between ticks
                                If i > 0 AndAlso i < UBound(aVals) AndAlso EndsWith(aVals(i - 1), "#", False) Then
                                    If StartsWith(RemoveQuotes(aVals(i + 1), False, False), "#", False) Then
                                        bValueInsideQuotesIsDateExpression = True
                                    End If
                                End If

                                ' Values with two digits, dot, two digits, dot, four digits
                                ' (optionally followed by a time) are rewritten through
                                ' AbsDateFormat or AbsDateTimeFormat; dash-separated dates are
                                ' left as they are.
                                If bValueInsideQuotesIsDateExpression Then
                                    'transform to valid SQL convenient date expression
                                    If aVals(i) Like "####-##-##" Then
                                        'transformation sqlDateTime --> sqlDate
                                        Debug.Assert(True)
                                    ElseIf aVals(i) Like "##.##.####" Then
                                        'transformation strDate --> sqlDate
                                        aVals(i) = AbsDateFormat(aVals(i), "", False, True, False)
                                    ElseIf aVals(i) Like "##.##.#### *" Then
                                        'transformation strDateTime --> sqlDate
                                        aVals(i) = AbsDateTimeFormat(aVals(i), "", True, False, True, False)
                                    Else
                                        'Do not know
                                        Debug.Assert(Day(Now) = 27)
                                    End If
                                End If
                            End If
                        End If
                    Else
                        'simple value. Do not alter
                    End If
                ElseIf dicVarsTable.Exists(BeforeNearestSubstr(sVal, True, "(", ".")) Then
                    'Recordset
                    sVariable = BeforeNearestSubstr(sVal, True, "(", ".")
                    ' The dictionary entry's runtime type name decides between recordset access
                    ' and a generic property or method call.
                    sVarType = TypeName(dicVarsTable(sVariable))

                    If sVarType = "Recordset" Then
                        'A recordset property
                        aVals(i) = ReadRecordsetProperty(sVal, dicVarsTable, sValueDiscarded, Q, False, True)
                    Else
                        'Read the property of an object set into the dictionary
                        sVarName = BeforeDot(sVal)
                        ' Text before the first dot is the dictionary key and text after it is the
                        ' member passed to ReadObjectPropertyOrDoMethod.
                        sPropName = AfterDot(sVal)

                        ' Retrieve variable value, if existing, if passed through reference or declared in dictionary

                        If dicVarsTable.Exists(sVarName) Then

                            aVals(i) = ReadObjectPropertyOrDoMethod(sVarName, sPropName, dicVarsTable, Nothing, sStatus)

                            Debug.Assert(sStatus = "1")
                        Else
                            ' One unresolved operand makes the whole combination fail; see the
                            ' check after the loop.
                            bNoReplacementFound = True
                            Debug.Assert(Day(Now) = 18)
                        End If
                    End If
                ElseIf sVal Like "*(*).*" Then
                    'Recordset
                    sVariable = BeforeNearestSubstr(sVal, True, "(", ".")
                    ' Retrieve variable value, if existing, if passed through reference or declared in dictionary
                    If dicVarsTable.Exists(sVariable) Then
                        sVarType = TypeName(dicVarsTable(sVariable))
                        If sVarType = "Recordset" Then
                            'A recordset property
                            aVals(i) = ReadRecordsetProperty(sVal, dicVarsTable, sValueDiscarded, Q, False, True)
                        Else
                            ' An indexed-then-dotted operand whose variable is not a Recordset, or
                            ' is not in the dictionary, also blocks the combination.
                            bNoReplacementFound = True
                        End If
                    Else
                        bNoReplacementFound = True
                    End If
                Else
                    ' Operands recognized as expressions without a pipe keep their original
                    ' untrimmed text and are joined as written.
                    If IsExpression(sVal, False, "", "", "") And Not Contains(sVal, "|", False, 0) Then
                        'has parenthesis
                        Continue For
                    End If

                    'This if then may be activate only when the expression are operating on values in quotes, that is string values
                    Debug.Assert(UBound(aVals) = 0 Or Day(Now) = 17)

                    aVals(i) = sVal
                End If
            Next

            ' All or nothing: a single unresolved operand returns the cleaned expression instead
            ' of a partial join.
            If bNoReplacementFound Then
                sResult = sCleanDatasourceExpression

                Debug.Assert(Day(Now) = 18)
            Else
                sResult = ""
                For i = 0 To UBound(aVals)
                    sResult &= aVals(i)
                Next

                ' Collapses four consecutive double quotes into two, left over when an empty
                ' quoted literal meets neighbouring quotes in the join.
                If InStr(1, sResult, """""""""") > 0 Then
                    sResult = Replace(sResult, """""""""", """""")
                End If

                bCombinationFound_out = True
            End If
        End If

        ' The returned string has no surrounding quotes from the original literals, because they
        ' were stripped per operand.
        ConsiderConcatenationCombinations = sResult

        Debug.Assert(Not Contains(sResult, ".2016#", False, 0) Or Day(Now) = 9)
        Debug.Assert(Not Contains(sResult, "=  ", False, 0) Or Day(Now) = 11)
        Debug.Assert(Not Contains(sResult, "IIF(False", False, 0) Or Day(Now) = 13)
    End Function
#End Region

End Module
