Partial Public Module MVBScript


    ''' <summary>
    ''' Check if the expression has concatenations of variables, strings and constants delimited by simple &quote.
    '''   EX:I5 = "SELECT " & fields & " FROM user_prf"
    ''' Replaces concatenations in the original expression without modifying the flow of execution.
    ''' </summary>
    ''' <param name="sExpression"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 1/4/2014 created
    ''' </history>
    Public Function ConsiderConcatenationCombinations(ByVal sExpression As String, ByRef dicVarsTable As Object _
            , Optional ByRef bCombinationFound_out As Boolean = False) As String

        ' Any failing step is skipped and execution continues, so an operand whose read fails
        ' keeps whatever was last assigned to it.
        On Error Resume Next
        bCombinationFound_out = False

        Dim sValue As String = sExpression
        Dim sOperand As String = ""
        Dim arrExpressionOperands() As String
        Dim bIsSqlCommand As Boolean
        Dim bInvertDate As Boolean
        Dim bHasNonConstantOperands As Boolean = False
        Dim nPos As Integer

        Dim nQuotesCount As Integer
        Dim sConstValue As String
        Dim sFunctionName As String
        Dim sObjectName As String
        Dim sPropertyOrMethod As String
        Dim sFieldName As String
        Dim sResult As String
        Dim sSuccess As String
        Dim sObjectType As String

        '  I end up swaping quotes because in vb >< are " GOT IT AT 20/03/06  sea el que sea...."
        sValue = Replace(sValue, """ & """, "") '3 quotes con & entre ellos : """ & """
        ' Replace matches exact spacing, so each spacing of a literal-to-literal join is listed
        ' separately; for example "ab" & "cd" becomes "abcd".
        sValue = Replace(sValue, """ &  """, "") '3 quotes con & & entre ellos : """ &  """
        sValue = Replace(sValue, """  & """, "") '3 quotes
        sValue = Replace(sValue, "' & '", "")
        ' Collapses the double space so later patterns only have to match one spacing before a
        ' quoted single quote.
        sValue = Replace(sValue, " &  ""',", " & ""',")

        ' Handle concatenations inside parenthesis also
        sValue = DoConcatenationInsideParenthesis(sValue, dicVarsTable)

        nQuotesCount = SubstringCount(sValue, """", False, Nothing)
        ' Exactly two quote characters means a single literal, so a bare integer beside it can be
        ' moved inside it.
        If nQuotesCount = 2 Then
            'verifico que es solo un valor numérico y lo concateno.

            sConstValue = GetEndingIntegerNumber(sValue, False)
            If sConstValue > "" Then
                If Likes(sValue, "*"" & " & sConstValue, False) Then
                    ' For example "WHERE id = " & 5 becomes "WHERE id = 5".
                    sValue = ReplaceEndSubstr(sValue, True, """ & " & sConstValue, sConstValue & """")
                End If
            End If

            sConstValue = GetStartingIntegerNumber(sValue)
            If sConstValue > "" Then
                If Likes(sValue, sConstValue & " & ""*", False) Then
                    ' For example 5 & " rows" becomes "5 rows".
                    sValue = ReplaceStartSubstr(sValue, sConstValue & " & """, """" & sConstValue, True)
                End If
            End If

        End If

        '  Pregunto si es un concatenamiento de strings y constantes.
        ' Si encuentro una operacion con el esquema <Variable> & "String" o "String" & <Variable>, para.
        Dim sExpressionWithoutQuotes As String = RemoveQuotes(sValue, False, False)
        Dim bIsSql As Boolean = True
        bIsSqlCommand = IsSqlCommand(sExpressionWithoutQuotes, bIsSql, "")
        ' Only SQL text gets the extra concatenation stripping, and only SQL text gets the null
        ' defaults and date handling below.
        If bIsSqlCommand Then
            ' esto es para " & & " va por las dudas lo dejo.
            sValue = TryRemoveSimpleConcatenations(sValue, """", "&")
        End If


        arrExpressionOperands = MySplitEx(sValue, "&", True, False, """", "")
        ' A single element means there is no & outside quotes, so the text from the merges above
        ' is returned as it is.
        If UBound(arrExpressionOperands) = 0 Then
            ' sValue contains NO concatenation operator
            sResult = sValue

        Else
            For i As Integer = 0 To UBound(arrExpressionOperands)
                ' Initialize
                sOperand = ""
                ' Reset for each operand so a date match on one operand does not carry over to the
                ' next.
                bInvertDate = False
                sOperand = Trim(arrExpressionOperands(i))
                ' IS STRING CONSTANT
                ' I remove the quotes
                If StartsWith(sOperand, """", False) And EndsWithQuote(sOperand, """") Then
                    If SubstringCount(sOperand, """", False, Nothing) = 2 Then
                        arrExpressionOperands(i) = RemoveQuotes(sOperand, False, False)
                    Else
                        arrExpressionOperands(i) = RemoveQuotes(sOperand, False, False)
                    End If

                ElseIf sOperand Like "vb[A-Z][A-Za-z]*" And Not Contains(sOperand, " ", False, 0) Then
                    ' IS VB CONSTANT
                    ' I replace it with the constant value
                    arrExpressionOperands(i) = EvalVbConstant(sOperand)

                ElseIf IsNumeric(sOperand) Then
                    ' IS A NUMBER CONSTANT
                    arrExpressionOperands(i) = sOperand

                ElseIf IsKnownFunction(BeforeParenthesis(sOperand, "(", ""), sFunctionName) Then
                    'no se reemplazan los valores si es una función conocida ("CStr("1")")
                    Continue For
                Else
                    ' IS A POSSIBLE VARIABLE

                    ' First realize if it is a readable known variable
                    If dicVarsTable.Exists(sOperand) Then

                        ' SUSTITUTION OF all VARIABLES VALUES 
                        arrExpressionOperands(i) = ReadValue(sOperand, dicVarsTable, Nothing, "")

                        ' In SQL, an unset variable is given a default chosen by its name prefix:
                        ' "0" for i-names and "" for s-names. Other names keep what ReadValue
                        ' returned.
                        If bIsSqlCommand Then

                            If IsNothing(dicVarsTable(sOperand)) Then
                                If sOperand Like "i[A-Z][A-z]*" Then
                                    arrExpressionOperands(i) = "0"
                                ElseIf sOperand Like "s[A-Z][A-z]*" Then
                                    arrExpressionOperands(i) = ""
                                End If
                            Else
                                ' A date is only reformatted when it sits between # delimiters, as
                                ' in "... > #" & dFrom & "#".
                                If IsDate(arrExpressionOperands(i)) Then
                                    If EndsWith(arrExpressionOperands(i - 1), "#", False) Then
                                        If StartsWith(RemoveQuotes(arrExpressionOperands(i + 1), False, False), "#", False) Then
                                            bInvertDate = True
                                        End If
                                    End If
                                    If bInvertDate Then
                                        ' Dates already in yyyy-mm-dd form are left unchanged.
                                        ' Dates in dd.mm.yyyy form, with or without a time part,
                                        ' go through the Abs formatters.
                                        If arrExpressionOperands(i) Like "####-##-##" Then
                                            Debug.Assert(True)
                                        ElseIf arrExpressionOperands(i) Like "##.##.####" Then
                                            arrExpressionOperands(i) = AbsDateFormat(arrExpressionOperands(i), "", False, True, False)
                                        ElseIf arrExpressionOperands(i) Like "##.##.#### *" Then
                                            arrExpressionOperands(i) = AbsDateTimeFormat(arrExpressionOperands(i), "", True, False, True, False)
                                        Else
                                            Debug.Assert(Microsoft.VisualBasic.DateAndTime.Day(Now) = 27)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' Is a property or a non simple expression
                        If dicVarsTable.Exists(BeforeNearestSubstr(sOperand, True, "(", ".")) Then

                            ' It is a FULLY QUALIFIED Object Property specification like: doc.FileExists(fName) or doc.Sections(1).Text or oFile.Name
                            ' I READ NOT ONLY SIMPLE VARIABLES BUT ALSO SIMPLE PROPERTIES. GOT IT 20060113
                            sObjectName = BeforeNearestSubstr(sOperand, True, "(", ".")
                            ' TypeName gives the runtime type name, so Recordset members are read
                            ' through ReadRecordsetProperty instead of CallByName.
                            sObjectType = TypeName(dicVarsTable(sObjectName))

                            If sObjectType = "Recordset" Then

                                ' In that case I Must read also recordSets values
                                arrExpressionOperands(i) = ReadRecordsetProperty(sOperand, dicVarsTable, sFieldName, nPos, False, True)

                            Else
                                sObjectName = BeforeDot(sOperand)
                                sPropertyOrMethod = AfterDot(sOperand)
                                If dicVarsTable.Exists(sObjectName) Then
                                    arrExpressionOperands(i) = ReadObjectPropertyOrDoMethod(sObjectName, sPropertyOrMethod, dicVarsTable, Nothing, sSuccess)
                                    Debug.Assert(sSuccess = "1")
                                Else
                                    ' An object that cannot be resolved makes the whole expression
                                    ' non-constant, so the original text is returned below.
                                    bHasNonConstantOperands = True
                                    Debug.Assert(Microsoft.VisualBasic.DateAndTime.Day(Now) = 18)
                                End If
                            End If

                        ElseIf sOperand Like "*(*).*" Then
                            ' Covers forms such as rs(1).Value, where a call comes before the
                            ' member access.
                            sObjectName = BeforeNearestSubstr(sOperand, True, "(", ".") ' "doc.FileExists(fName)"
                            If dicVarsTable.Exists(sObjectName) Then
                                sObjectType = TypeName(dicVarsTable(sObjectName))

                                If sObjectType = "Recordset" Then

                                    ' In that case I Must read also recordSets values
                                    arrExpressionOperands(i) = ReadRecordsetProperty(sOperand, dicVarsTable, sFieldName, nPos, False, True)
                                Else
                                    bHasNonConstantOperands = True
                                End If
                            Else
                                bHasNonConstantOperands = True
                            End If

                        Else
                            ' It is not a simple variable or a simple property. Ex: StrComp(fName, """")
                            ' Skip it because includes complex concatenations, the EvalExp.. Method implements it.

                            If IsExpression(sOperand, False, "", "", "") And Not Contains(sOperand, "|", False, 0) Then
                                ' Complex expressions are left as raw text for the expression
                                ' evaluator. Operands containing | are kept and copied below
                                ' instead.
                                Continue For
                            End If

                            ' VBScript Can't evaluate or add the operator | character to an string :-(
                            ' EX: I4 = S1.ReadText(V1|V2), p2, p3 , p3
                            System.Diagnostics.Debug.Assert(UBound(arrExpressionOperands) = 0 Or DateAndTime.Day(Now) = 17)

                            ' The property of something.dopropertyorMethod(). it shoud replace it  with its read value
                            arrExpressionOperands(i) = sOperand
                        End If

                    End If

                End If
            Next i


            ' A single unresolved operand cancels the folding. bCombinationFound_out stays False,
            ' and the text after the literal merges is returned.
            If bHasNonConstantOperands Then
                ' i.e. du to a net action like open a recordset.
                sResult = sValue
                Debug.Assert(Microsoft.VisualBasic.DateAndTime.Day(Now) = 18)

            Else

                sResult = ""
                ' Operands are joined with no separator, and their quotes were already stripped.
                ' For example "SELECT " & fields & " FROM t" with fields = "a,b" gives SELECT a,b
                ' FROM t.
                For i As Integer = 0 To UBound(arrExpressionOperands)
                    sResult &= arrExpressionOperands(i)
                Next i
                ' ex: Replace `(" & """" & ")" & " ) with: ("" )
                If InStr(1, sResult, """""""""") > 0 Then
                    ' Four consecutive quote characters become two.
                    sResult = Replace(sResult, """""""""", """""")
                End If
                bCombinationFound_out = True
            End If


        End If

        ConsiderConcatenationCombinations = sResult

        Debug.Assert(Not Contains(sResult, ".2016#", False, 0) Or Microsoft.VisualBasic.DateAndTime.Day(Now) = 9)
        Debug.Assert(Not Contains(sResult, "=  ", False, 0) Or Microsoft.VisualBasic.DateAndTime.Day(Now) = 11)
        Debug.Assert(Not Contains(sResult, "IIF(False", False, 0) Or Microsoft.VisualBasic.DateAndTime.Day(Now) = 13)

    End Function


    ''' <summary>
    ''' Read the value of a vbscript object property or invoque its method with-or-whitout arguments 
    ''' and return it.
    ''' <example>
    '''    aa = oADO.Recordset.EOF
    ''' </example>
    ''' <para>Object can be set by value or by reference by the parameter oObject</para>
    '''    </summary>
    '''    <returns>Return the value of the property</returns>
    '''    <param name="sObjectName">The object to read the property from</param>
    '''    <param name="sPropertyOrMethod">The Object Name to read from</param>
    '''    <param name="dicVarsTable"></param>
    '''    <param name="oObject">The optional object to pass directly as object instance</param>
    '''    <param name="sSuccess_out">If the operation was successfully</param>
    '''    <remarks></remarks>
    Public Function ReadObjectPropertyOrDoMethod(sObjectName As String, sPropertyOrMethod As String _
            , dicVarsTable As Object, Optional oObject As Object = Nothing, Optional ByRef sSuccess_out As String = "" _
           ) As Object

        On Error Resume Next
        ' An empty value means failure; "1" is set only when a value was read or a call succeeded.
        sSuccess_out = ""
        Dim nErrNumber As Integer
        Dim nParamsCount As Integer
        Dim valueObject As Object, o_Value As Object
        ' Returns Nothing when there is no variables table.
        If dicVarsTable Is Nothing Then Exit Function

        Dim sErrDesc As String
        Dim sMethodName As String
        Dim sObjectType As String

        ' When an object is passed, a dictionary entry with the same name still replaces it.
        ' Without one, the object is taken from the dictionary by name.
        If Not IsNothing(oObject) Then
            If dicVarsTable.Exists(sObjectName) Then
                oObject = dicVarsTable(sObjectName)
            End If
        Else
            oObject = dicVarsTable(sObjectName)
        End If

        If IsNothing(oObject) Then
            Exit Function
        End If
        If Not oObject Is Nothing Then
            sObjectType = (TypeName(oObject))
            ' ReadLine on a TextStream is a method; every other TextStream member is read as a
            ' property.
            If sObjectType = "TextStream" Then
                If sPropertyOrMethod = "ReadLine" Then
                    valueObject = CallByName(oObject, sPropertyOrMethod, CallType.Method)
                Else
                    valueObject = CallByName(oObject, sPropertyOrMethod, CallType.Get)
                End If


            Else
                ' A " (" marks a call with arguments. RecognizeParameters parses them and also
                ' rewrites sPropertyOrMethod.
                If Contains(sPropertyOrMethod, " (", False, 0) Then

                    Dim oParams As Object = RecognizeParameters(sPropertyOrMethod, dicVarsTable, sPropertyOrMethod, sMethodName, nParamsCount)

                    If sMethodName = "" Then
                        valueObject = CallByName(oObject, sPropertyOrMethod, CallType.Method)
                        Debug.Assert(Err.Number = 0)
                    Else
                        valueObject = MyCallByNameByObject(oObject, sPropertyOrMethod, 1, oParams)
                        Debug.Assert(UBound(oParams) >= 0)
                    End If

                ElseIf Contains(sPropertyOrMethod, ".", False, 0) Then
                    ' Handles one level of nesting: for Recordset.EOF, Recordset is read first and
                    ' then EOF is read on it.
                    o_Value = CallByName(oObject, BeforeDot(sPropertyOrMethod), CallType.Get)
                    valueObject = CallByName(o_Value, AfterDot(sPropertyOrMethod), CallType.Get)
                Else
                    valueObject = CallByName(oObject, sPropertyOrMethod, CallType.Get)
                End If
            End If

            ' Err is captured here because the fallback decision below depends on the error raised
            ' by the reads above.
            nErrNumber = Err.Number
            sErrDesc = Err.Description
            If nErrNumber = 0 Then
                sSuccess_out = "1"
            ElseIf nErrNumber = 438 Then
                ' I judge it like a Method.
                valueObject = Nothing
                ' Error 438 (member not supported as a property) and error 5 (invalid call) both
                ' trigger a retry as a method with no arguments. A Nothing result still counts as
                ' failure.
                valueObject = CallByName(oObject, sPropertyOrMethod, CallType.Method)
                If Not IsNothing(valueObject) Then
                    sSuccess_out = "1"
                End If
            ElseIf nErrNumber = 5 Then
                ' I judge it like a Method.
                valueObject = Nothing
                valueObject = CallByName(oObject, sPropertyOrMethod, CallType.Method)
                If Not IsNothing(valueObject) Then
                    sSuccess_out = "1"
                End If
            End If

        End If


        Return valueObject
    End Function

    ''' <summary>
    ''' Return the CallType for a given property or method nameI the passed arguments.
    ''' CallByName call's ShowByName.PropertyGet by instance if it is a propoerty or Method if it s a method and can get arguments also.
    ''' </summary>
    ''' <param name="sPropertyOrMethod"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCallTypeByPropertyOrMethod(sPropertyOrMethod As String) As Integer

        On Error Resume Next

        ' The return values are CallType numbers: 1 is Method and 2 is Get. Method is the default.
        GetCallTypeByPropertyOrMethod = 1

        If LikesAny(sPropertyOrMethod, False, "Open*") Then
            GetCallTypeByPropertyOrMethod = 1
        ElseIf LikesAny(sPropertyOrMethod, False, "Fields") Then
            GetCallTypeByPropertyOrMethod = 2
        ElseIf EqualsAny(sPropertyOrMethod, "FileExists", "FolderExists", "Exists") Then
            GetCallTypeByPropertyOrMethod = 1
        ElseIf sPropertyOrMethod Like "*s" Then
            ' Any other name ending in s is treated as a property read, as for collections.
            GetCallTypeByPropertyOrMethod = 2
            Debug.Assert(EqualsAny(sPropertyOrMethod, "FileExists"))
        End If

    End Function


End Module
