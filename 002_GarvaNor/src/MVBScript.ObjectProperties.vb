' Evaluates script expressions of the form object.member against a table of named variables,
' reading a property or invoking a method by late binding through CallByName.
' ReadObjectPropertyOrDoMethod resolves the object from the table and then chooses one of three
' actions: a property read, a two-step read across a dot, or a method call with parsed arguments.
' It reports success through a "1" flag. Calls with arguments go to MyCallByNameByObject, which
' converts up to six textual arguments into typed values and handles MsgBox, InputBox, IsNull and
' Len itself; any other name is called on the object, with standard VBA functions as the fallback.
' Errors are resumed throughout, so callers read the result and the flag rather than catching
' exceptions.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.Compatibility

Partial Public Module MVBScript
#Region "Object Variables"
    'UPGRADE_WARNING: Couldn't resolve default property of object ReadObjectPropertyOrDoMethod(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
    Function ReadObjectPropertyOrDoMethod(ByVal sObjectName As String, ByVal sPropertyOrMethod As String, ByVal dicVarsTable As Object, Optional ByVal oObject As Object = Nothing, Optional ByRef sSuccess_out As String = "") As Object
        ' Dictionary
        On Error Resume Next
        ' The flag is cleared first so every early exit below leaves it empty, meaning failure;
        ' only the error checks after the call set it to "1".
        sSuccess_out = ""
        Dim lErr, lParametersCount As Integer
        Dim oNewObject, vRet As Object
        ' Without a variable table nothing can be resolved, so the function returns Nothing with
        ' the flag empty.
        If dicVarsTable Is Nothing Then
            Exit Function
        End If
        Dim sErr, sParameters As String
        ' A supplied object is only a fallback: when the table also holds sObjectName, the table
        ' entry replaces it. With no object supplied, the table lookup is unconditional.
        If Not IsNothing(oObject) Then
            If dicVarsTable.Exists(sObjectName) Then
                oObject = dicVarsTable(sObjectName)
            End If
        Else
            oObject = dicVarsTable(sObjectName)
        End If
        ' An unknown name or a variable holding Nothing ends here with a Nothing result and an
        ' empty flag.
        If IsNothing(oObject) Then
            Exit Function
        End If
        If oObject Is Nothing Then
        Else
            Const cPROCEDURE$ = "ReadObjectPropertyOrDoMethod"
            Select Case TypeName(oObject)
                ' On a TextStream only ReadLine is invoked as a method; every other member name is
                ' read as a property.
                Case "TextStream" : If sPropertyOrMethod = "ReadLine" Then
                        vRet = CallByName(oObject, sPropertyOrMethod, CallType.Method)
                    Else
                        vRet = CallByName(oObject, sPropertyOrMethod, CallType.Get)
                    End If
                Case Else
                    ' A space followed by an opening parenthesis marks a call with an argument
                    ' list, which RecognizeParameters splits into an argument array, the raw
                    ' parameter text and a count. Empty parameter text means the member is invoked
                    ' with no arguments; otherwise the array goes to MyCallByNameByObject.
                    If Contains(sPropertyOrMethod, " (") Then
                        Dim vParameters As Object : vParameters = RecognizeParameters(sPropertyOrMethod, dicVarsTable, sPropertyOrMethod, sParameters, lParametersCount)
                        If sParameters = vbNullString Then
                            vRet = CallByName(oObject, sPropertyOrMethod, CallType.Method)
                            Debug.Assert(Err.Number = 0)
                        Else
                            vRet = MyCallByNameByObject(oObject, sPropertyOrMethod, 1, vParameters)
                            Debug.Assert(UBound(vParameters, 1) >= 0)
                        End If
                    Else
                        ' With a dot, the text before it is read as a property of the object, and
                        ' the text after it is then read as a property of that result.
                        If Contains(sPropertyOrMethod, ".") Then
                            oNewObject = CallByName(oObject, BeforeDot(sPropertyOrMethod), CallType.Get)
                            vRet = CallByName(oNewObject, AfterDot(sPropertyOrMethod), CallType.Get)
                        Else
                            vRet = CallByName(oObject, sPropertyOrMethod, CallType.Get)
                        End If
                    End If
            End Select
            ' Because errors are resumed, Err still holds the first failure from the branch above,
            ' and that number decides whether to retry.
            lErr = Err.Number
            sErr = Err.Description
            If lErr = 0 Then
                sSuccess_out = "1"
            ElseIf lErr = 438 Then
                ' Does not handle this method or property. 
                ' Maybe it is a method not a property
                vRet = Nothing
                ' The retry counts as success only when it returns something; a method that runs
                ' but returns Nothing leaves the flag empty.
                vRet = CallByName(oObject, sPropertyOrMethod, CallType.Method)
                'UPGRADE_WARNING: Couldn't resolve default property of object vRet. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                If Not IsNothing(vRet) Then
                    sSuccess_out = "1"
                End If
            ElseIf lErr = 5 Then
                ' Invalid procedure call or argument
                ' Maybe is a method with additional arguments
                vRet = Nothing
                ' Same retry as for error 438: the member is invoked without arguments, and
                ' success depends only on a non-Nothing result.
                vRet = CallByName(oObject, sPropertyOrMethod, CallType.Method)
                'UPGRADE_WARNING: Couldn't resolve default property of object vRet. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                If Not IsNothing(vRet) Then
                    sSuccess_out = "1"
                End If
            Else
                ' Application-defined or object-defined error.
            End If
        End If
        'UPGRADE_WARNING: Couldn't resolve default property of object ReadObjectPropertyOrDoMethod. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        ReadObjectPropertyOrDoMethod = vRet
    End Function
    ''' <summary>
    ''' Chooses a CallType for a member name by pattern, tested in order so earlier rules win. Names
    ''' starting with Open, and FileExists, FolderExists or Exists, are methods; Fields is a
    ''' property; other names ending in s, such as Files or Items, are properties. Everything else,
    ''' such as Count, keeps the default of a method.
    ''' </summary>
    Function GetCallTypeByPropertyOrMethod(ByVal sPropertyOrMethod As String) As Integer
        On Error Resume Next
        GetCallTypeByPropertyOrMethod = CallType.Method
        If LikesAny(sPropertyOrMethod, False, "Open*") Then
            GetCallTypeByPropertyOrMethod = CallType.Method
        ElseIf LikesAny(sPropertyOrMethod, False, "Fields") Then
            GetCallTypeByPropertyOrMethod = CallType.Get  ' --- do not change To slow for other controls
        ElseIf EqualsAny(sPropertyOrMethod, "FileExists", "FolderExists", "Exists") Then
            GetCallTypeByPropertyOrMethod = CallType.Method
        ElseIf sPropertyOrMethod Like "*s" Then
            GetCallTypeByPropertyOrMethod = CallType.Get
            Debug.Assert(EqualsAny(sPropertyOrMethod, "FileExists"))
        End If
    End Function
    'UPGRADE_WARNING: Couldn't resolve default property of object vArgs(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
    'UPGRADE_WARNING: Couldn't resolve default property of object MyCallByNameByObject. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
    Function MyCallByNameByObject(ByVal oObject As Object, ByVal sProcedure As String, ByVal lCallType As Integer, ByVal vArgs As Object) As Object
        ' Calls sProcedure with up to six arguments from vArgs, converting each from script text
        ' first. The procedure is either a built-in handled here or a method of oObject, with a
        ' standard VBA function as the fallback.
        On Error Resume Next
        Dim UB As Integer
        Dim vArg0, vArg1, vArg2, vArg3, vArg4, vArg5, vRet As Object
        Dim sErr$
        ' A missing object or an empty procedure name returns Nothing without calling anything.
        If oObject Is Nothing Or sProcedure = vbNullString Then
            Exit Function
        End If
        ' A non-array argument becomes the only argument, left unconverted. UB stays -1, so that
        ' argument is used only by the MsgBox, InputBox, IsNull and Len branches, while the
        ' generic call below passes no arguments.
        If IsArray(vArgs) Then
            UB = UBound(vArgs, 1)
        Else
            UB = -1
            vArg0 = vArgs
        End If
        ' Each argument goes through the same conversion: quoted text loses its quotes, numeric
        ' text becomes a number via MyCNumeric, and anything else becomes a string. A result
        ' shaped like vb followed by a capital letter, such as vbYesNo, is then replaced by its
        ' value from EvalVbConstant.
        If UB >= 0 Then
            vArg0 = vArgs(0)
            If IsInQuotes(vArg0) Then
                vArg0 = RemoveQuotes(vArg0, False, False)
            ElseIf IsNumeric(vArg0) Then
                vArg0 = MyCNumeric(vArg0)
            Else
                vArg0 = CStr(vArg0)
            End If
            If vArg0 Like "vb[A-Z][A-Za-z]*" Then
                vArg0 = EvalVbConstant(vArg0)
            End If
        End If
        If UB >= 1 Then
            vArg1 = vArgs(1)
            If IsInQuotes(vArg1) Then
                vArg1 = RemoveQuotes(vArg1, False, False)
            ElseIf IsNumeric(vArg1) Then
                vArg1 = MyCNumeric(vArg1)
            Else
                vArg1 = CStr(vArg1)
            End If
            If vArg1 Like "vb[A-Z][A-Za-z]*" Then
                vArg1 = EvalVbConstant(vArg1)
            End If
        End If
        If UB >= 2 Then
            vArg2 = vArgs(2)
            If IsInQuotes(vArg2) Then
                vArg2 = RemoveQuotes(vArg2, False, False)
            ElseIf IsNumeric(vArg2) Then
                vArg2 = MyCNumeric(vArg2)
            Else
                vArg2 = CStr(vArg2)
            End If
            If vArg2 Like "vb[A-Z][A-Za-z]*" Then
                vArg2 = EvalVbConstant(vArg2)
            ElseIf IsReservedWord(vArg2) Then
                vArg2 = MyCallByNameStandardVbaFunction(vArg2)
            End If
        End If
        If UB >= 3 Then
            vArg3 = vArgs(3)
            If IsInQuotes(vArg3) Then
                vArg3 = RemoveQuotes(vArg3, False, False)
            ElseIf IsNumeric(vArg3) Then
                vArg3 = MyCNumeric(vArg3)
            Else
                vArg3 = CStr(vArg3)
            End If
            If vArg3 Like "vb[A-Z][A-Za-z]*" Then
                vArg3 = EvalVbConstant(vArg3)
            End If
        End If
        If UB >= 4 Then
            vArg4 = vArgs(4)
            If IsInQuotes(vArg4) Then
                vArg4 = RemoveQuotes(vArg4, False, False)
            ElseIf IsNumeric(vArg4) Then
                vArg4 = MyCNumeric(vArg4)
            Else
                vArg4 = CStr(vArg4)
            End If
            If vArg4 Like "vb[A-Z][A-Za-z]*" Then
                vArg4 = EvalVbConstant(vArg4)
            End If
        End If
        If UB >= 5 Then
            vArg5 = vArgs(5)
            If IsInQuotes(vArg5) Then
                vArg5 = RemoveQuotes(vArg5, False, False)
            ElseIf IsNumeric(vArg5) Then
                vArg5 = MyCNumeric(vArg5)
            Else
                vArg5 = CStr(vArg5)
            End If
            If vArg5 Like "vb[A-Z][A-Za-z]*" Then
                vArg5 = EvalVbConstant(vArg5)
            End If
        End If
        ' Procedure names are compared in upper case, so msgbox and MsgBox both reach these
        ' built-in branches, which use the converted arguments and never call oObject.
        If UCase(sProcedure) = "MSGBOX" Then
            ' Script order may give the title before the buttons; with arguments "Hi", "Note", 64
            ' the swap yields MsgBox("Hi", 64, "Note").
            If Not IsNumeric(vArg1) And IsNumeric(vArg2) Then
                ExchangeValues(vArg1, vArg2)
            End If
            vRet = MsgBox(vArg0, vArg1, vArg2)
        ElseIf UCase(sProcedure) = "INPUTBOX" Then
            vRet = InputBox(vArg0, vArg1, vArg2)
        ElseIf UCase(sProcedure) = "ISNULL" Then
            ' IsNull is false when both of the first two arguments are Nothing. Otherwise it is
            ' true for DBNull, for the text NULL in any letter case, or for an empty string, and
            ' false for anything else.
            If Not (IsNothing(vArg0) And IsNothing(vArg1)) Then
                If IsDBNull(vArg0) Then
                    vRet = True
                ElseIf UCase(vArg0) = "NULL" Then
                    vRet = True
                ElseIf CStr(vArg0) = vbNullString Then
                    vRet = True
                Else
                    vRet = False
                End If
            Else
                vRet = False
            End If
        ElseIf UCase(sProcedure) = "LEN" Then
            vRet = Len(RemoveQuotation(vArg0))
        Else
            Err.Clear()
            ' The number of arguments passed is UB + 1; three array elements give UB = 2 and a
            ' three-argument call. Arrays with more than six elements fall to the last branch,
            ' which passes only the first argument.
            If UB = -1 Then
                vRet = CallByName(oObject, sProcedure, CallType.Method)
            ElseIf UB = 0 Then
                vRet = CallByName(oObject, sProcedure, CallType.Method, vArg0)
            ElseIf UB = 1 Then ' used on File System Object
                vRet = CallByName(oObject, sProcedure, CallType.Method, vArg0, vArg1)
            ElseIf UB = 2 Then
                vRet = CallByName(oObject, sProcedure, CallType.Method, vArg0, vArg1, vArg2)
            ElseIf UB = 3 Then
                vRet = CallByName(oObject, sProcedure, CallType.Method, vArg0, vArg1, vArg2, vArg3)
            ElseIf UB = 4 Then
                vRet = CallByName(oObject, sProcedure, CallType.Method, vArg0, vArg1, vArg2, vArg3, vArg4)
            ElseIf UB = 5 Then
                vRet = CallByName(oObject, sProcedure, CallType.Method, vArg0, vArg1, vArg2, vArg3, vArg4, vArg5)
            Else
                vRet = CallByName(oObject, sProcedure, CallType.Method, vArg0)
            End If
            ' Err is cleared just before the call, so only an error from the call leads here. The
            ' call is then retried as a standard VBA function with all six arguments, and the
            ' first error text is shown only if that retry also fails.
            sErr = Err.Description
            If sErr > vbNullString Then
                Debug.Assert(Day(Now) = 30)
                vRet = MyCallByNameStandardVbaFunction(sProcedure, vArg0, vArg1, vArg2, vArg3, vArg4, vArg5)
                If Err.Number = 0 Then
                    Debug.Assert(True)
                Else
                    MsgBox(sErr, vbExclamation, "Procedure call " & sProcedure)
                End If
            End If
        End If
        'UPGRADE_WARNING: Couldn't resolve default property of object MyCallByNameByObject. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        MyCallByNameByObject = vRet
        Debug.Assert(TypeName(vRet) > vbNullString)
    End Function
#End Region

End Module
