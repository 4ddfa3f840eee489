Partial Public Class CVBScript
    ''' <summary>
    ''' Calls a named method on oObject with up to six arguments taken from vArgs. Each argument is
    ''' normalized first. MsgBox, InputBox, IsNull and Len are handled directly instead of being
    ''' invoked on the object. lCallType is never read, and every dynamic call uses CallType.Method.
    ''' Errors are skipped, so a failing step leaves earlier values in place.
    ''' </summary>
    Public Function MyCallByNameByObject(ByVal oObject As Object, ByVal sProcedure As String, ByVal lCallType As Integer, ByVal vArgs As Object) As Object
        On Error Resume Next

        Dim lUBound As Integer
        Dim sArg1, sArg2, sArg3, sArg4, sArg5, sArg6, v As Object
        Dim sErrDescription As String

        ' A missing object or an empty procedure name returns Nothing before any argument is
        ' examined.
        If oObject Is Nothing Or sProcedure = "" Then Exit Function

        ' A non-array vArgs is taken as a single argument, but lUBound stays -1. The built-in
        ' branches see it in sArg1 without normalizing, while the dynamic call passes no
        ' arguments.
        If IsArray(vArgs) Then
            lUBound = UBound(vArgs)
        Else
            lUBound = -1
            sArg1 = vArgs
        End If

        ' Each argument slot goes through the same steps. Quoted text is unquoted, numeric text
        ' becomes a number, and anything else becomes a string. A name that is vb followed by a
        ' capital letter, such as vbCrLf, is then evaluated as a constant. Slots past the array's
        ' upper bound stay Nothing.
        If lUBound >= 0 Then
            sArg1 = vArgs(0)
            If IxbeVex.MStrings.IsInQuotes(sArg1) Then
                sArg1 = IxbeVex.MStrings.RemoveQuotes(sArg1)
            Else
                If IsNumeric(sArg1) Then
                    sArg1 = IxbeVex.MNumbers.MyCNumeric(sArg1)
                Else
                    sArg1 = CType(sArg1, String)
                End If
            End If
            If sArg1 Like "vb[A-Z][A-Za-z]*" Then
                sArg1 = IxbeVex.MXml.EvalVbConstant(sArg1)
            End If
        End If
        If lUBound >= 1 Then
            sArg2 = vArgs(1)
            If IxbeVex.MStrings.IsInQuotes(sArg2) Then
                sArg2 = IxbeVex.MStrings.RemoveQuotes(sArg2)
            Else
                If IsNumeric(sArg2) Then
                    sArg2 = IxbeVex.MNumbers.MyCNumeric(sArg2)
                Else
                    sArg2 = CType(sArg2, String)
                End If
            End If
            If sArg2 Like "vb[A-Z][A-Za-z]*" Then
                sArg2 = IxbeVex.MXml.EvalVbConstant(sArg2)
            End If
        End If
        ' The third slot alone also replaces a reserved word with the result of
        ' MyCallByNameStandardVbaFunction.
        If lUBound >= 2 Then
            sArg3 = vArgs(2)
            If IxbeVex.MStrings.IsInQuotes(sArg3) Then
                sArg3 = IxbeVex.MStrings.RemoveQuotes(sArg3)
            Else
                If IsNumeric(sArg3) Then
                    sArg3 = IxbeVex.MNumbers.MyCNumeric(sArg3)
                Else
                    sArg3 = CType(sArg3, String)
                End If
            End If
            If sArg3 Like "vb[A-Z][A-Za-z]*" Then
                sArg3 = IxbeVex.MXml.EvalVbConstant(sArg3)
            Else
                If IxbeVex.MVBScript.IsReservedWord(CType(sArg3, String)) Then
                    sArg3 = IxbeVex.MVBScript.MyCallByNameStandardVbaFunction(sArg3)
                End If
            End If
        End If
        If lUBound >= 3 Then
            sArg4 = vArgs(3)
            If IxbeVex.MStrings.IsInQuotes(sArg4) Then
                sArg4 = IxbeVex.MStrings.RemoveQuotes(sArg4)
            Else
                If IsNumeric(sArg4) Then
                    sArg4 = IxbeVex.MNumbers.MyCNumeric(sArg4)
                Else
                    sArg4 = CType(sArg4, String)
                End If
            End If
            If sArg4 Like "vb[A-Z][A-Za-z]*" Then
                sArg4 = IxbeVex.MXml.EvalVbConstant(sArg4)
            End If
        End If
        If lUBound >= 4 Then
            sArg5 = vArgs(4)
            If IxbeVex.MStrings.IsInQuotes(sArg5) Then
                sArg5 = IxbeVex.MStrings.RemoveQuotes(sArg5)
            Else
                If IsNumeric(sArg5) Then
                    sArg5 = IxbeVex.MNumbers.MyCNumeric(sArg5)
                Else
                    sArg5 = CType(sArg5, String)
                End If
            End If
            If sArg5 Like "vb[A-Z][A-Za-z]*" Then
                sArg5 = IxbeVex.MXml.EvalVbConstant(sArg5)
            End If
        End If
        If lUBound >= 5 Then
            sArg6 = vArgs(5)
            If IxbeVex.MStrings.IsInQuotes(sArg6) Then
                sArg6 = IxbeVex.MStrings.RemoveQuotes(sArg6)
            Else
                If IsNumeric(sArg6) Then
                    sArg6 = IxbeVex.MNumbers.MyCNumeric(sArg6)
                Else
                    sArg6 = CType(sArg6, String)
                End If
            End If
            If sArg6 Like "vb[A-Z][A-Za-z]*" Then
                sArg6 = IxbeVex.MXml.EvalVbConstant(sArg6)
            End If
        End If

        ' Procedure names are compared case-insensitively. For MsgBox, a text second argument and
        ' a numeric third argument are swapped. So MsgBox("Hi", "Title", 64) is shown with style
        ' 64 and title Title.
        If UCase(sProcedure) = "MSGBOX" Then
            If Not IsNumeric(sArg2) And IsNumeric(sArg3) Then
                Dim vSwap As Object = sArg2
                sArg2 = sArg3
                sArg3 = vSwap
            End If
            v = MsgBox(sArg1, CLng(sArg2), sArg3)
        Else
            If UCase(sProcedure) = "INPUTBOX" Then
                v = InputBox(sArg1, sArg2, sArg3)
            Else
                ' IsNull returns True for DBNull, for the text NULL in any case, or for an empty
                ' string. When both of the first two arguments are Nothing it returns False. When
                ' only sArg1 is Nothing, CStr gives "" and the result is True.
                If UCase(sProcedure) = "ISNULL" Then
                    If Not (IsNothing(sArg1) And IsNothing(sArg2)) Then
                        If IsDBNull(sArg1) Then
                            v = True
                        Else
                            If UCase(CStr(sArg1)) = "NULL" Then
                                v = True
                            Else
                                If CStr(sArg1) = "" Then
                                    v = True
                                Else
                                    v = False
                                End If
                            End If
                        End If
                    Else
                        v = False
                    End If
                Else
                    ' Len counts the characters of the first argument after RemoveQuotation.
                    If UCase(sProcedure) = "LEN" Then
                        v = Len(IxbeVex.MStrings.RemoveQuotation(sArg1))
                    Else
                        ' The error state is cleared here, so Err.Description below reflects only
                        ' the dynamic call.
                        Err.Clear()
                        ' The branch is picked by the upper bound, so a three-element array (upper
                        ' bound 2) passes sArg1 to sArg3. An array with more than six elements
                        ' passes only its first element.
                        If lUBound = -1 Then
                            v = CallByName(oObject, sProcedure, CallType.Method)
                        ElseIf lUBound = 0 Then
                            v = CallByName(oObject, sProcedure, CallType.Method, sArg1)
                        ElseIf lUBound = 1 Then
                            v = CallByName(oObject, sProcedure, CallType.Method, sArg1, sArg2)
                        ElseIf lUBound = 2 Then
                            v = CallByName(oObject, sProcedure, CallType.Method, sArg1, sArg2, sArg3)
                        ElseIf lUBound = 3 Then
                            v = CallByName(oObject, sProcedure, CallType.Method, sArg1, sArg2, sArg3, sArg4)
                        ElseIf lUBound = 4 Then
                            v = CallByName(oObject, sProcedure, CallType.Method, sArg1, sArg2, sArg3, sArg4, sArg5)
                        ElseIf lUBound = 5 Then
                            v = CallByName(oObject, sProcedure, CallType.Method, sArg1, sArg2, sArg3, sArg4, sArg5, sArg6)
                        Else
                            v = CallByName(oObject, sProcedure, CallType.Method, sArg1)
                        End If

                        ' When the dynamic call raised an error, the procedure is retried as a
                        ' standard VBA function with all six slots. The original error text is
                        ' shown only if that retry also sets Err.Number.
                        sErrDescription = Err.Description
                        If sErrDescription > "" Then
                            Debug.Assert(Microsoft.VisualBasic.DateAndTime.Day(Now()) = 30)
                            v = IxbeVex.MVBScript.MyCallByNameStandardVbaFunction(sProcedure, sArg1, sArg2, sArg3, sArg4, sArg5, sArg6)
                            If Err.Number = 0 Then
                                Debug.Assert(True)
                            Else
                                MsgBox(sErrDescription, MsgBoxStyle.Exclamation, "Procedure call " & sProcedure)
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' v is Nothing when no branch assigned it, for example when every call failed before
        ' returning.
        MyCallByNameByObject = v
        Debug.Assert(TypeName(v) > "")
    End Function


    ''' <summary>
    ''' Looks up sProcedureName in tblProcedures and reads its ProcedureType and ProcedureCode. SQL
    ''' code is run as a query, with the affected row count in iAffected_out. VBScript code either
    ''' redirects to the details page or runs as a script. dtA supplies values for angle-bracket
    ''' bookmarks in both paths.
    ''' </summary>
    Public Shared Function ExecuteProcedure(ByVal sProcedureName As String, Optional ByVal sShortFileNameWithoutExt As String = "", Optional ByRef iAffected_out As Integer = 0, Optional ByRef dtA As DataTable = Nothing) As Object
        On Error Resume Next
        Dim v As Object
        Dim bError As Boolean
        Dim sProcedureType As String = ""
        Dim sCode As String = ""
        Dim sProcedure As String = ""
        Dim sProcedureParams As String = ""
        Dim sDbTable As String
        Dim sID As String
        Dim sUrl As String
        Dim oVBS As CVBScript

        iAffected_out = 0

        v = Nothing

        ' A name written in angle brackets, such as <Cleanup>, is looked up without the brackets.
        If IxbeVex.MStrings.IsInAngles(sProcedureName) Then
            sProcedureName = IxbeVex.MStrings.RemoveAngles(sProcedureName)
        End If

        CDb.FillVariablesWithFieldValues("tblProcedures", "ProcedureName = " & IxbeVex.MStrings.Quotes(sProcedureName), "ProcedureType", sProcedureType, "ProcedureCode", sCode)
        ' A <FileName> placeholder is replaced case-insensitively by the given name in double
        ' quotes. With no file name given, the placeholder is left in the code.
        If IxbeVex.MStrings.Contains(sCode, "<FileName>", False, 0) Then
            If sShortFileNameWithoutExt > "" Then
                sCode = Replace(sCode, "<FileName>", IxbeVex.MStrings.DblQuotes(sShortFileNameWithoutExt), 1, -1, CompareMethod.Text)
            End If
        End If

        ' Bookmarks in the SQL are filled from row 0 of dtA before the text is arranged and
        ' executed. iAffected_out is passed through to ExecuteSQL.
        If sProcedureType = "SQL" Then
            dim s as string = sCode
            If IxbeVex.MStrings.BookmarksInAnglesExist(s)
                s = MReplace.ReplaceSomethingInAngles(s, dtA, 0, "ExecuteProcedure", "1", True, True, True)
            End If
            s = IxbeVex.MSql.ArrangeSql(s)
            v = CMenu.ExecuteSQL(s, , iAffected_out)
        ElseIf sProcedureType = "VBScript" Then
            Debug.Assert(True)
            ' Only code ending in ")" is split into a name and parameters. Other code leaves
            ' sProcedure empty and falls to the script branch.
            If sCode Like "*(*)" Then
                DivideProcedureAndParams(sCode, sProcedure, sProcedureParams)
            End If
            ' For OpenDetailsForm, the table is the text before the first comma and the ID is the
            ' text after "=" in the rest. Bookmarks in the ID are filled from dtA. For example,
            ' OpenDetailsForm(Orders, ID=5) builds Details.aspx?DbTable=Orders&ID=5.
            If sProcedure = "OpenDetailsForm" Then
                sProcedureParams = IxbeVex.MStrings.RemoveAllQuotes(sProcedureParams, True)
                sDbTable = IxbeVex.MStrings.BeforeComma(sProcedureParams)
                sID = Trim(IxbeVex.MStrings.AfterComma(sProcedureParams))
                sID = IxbeVex.MStrings.AfterSubstr(sID, "=", False, 1, True)
                if IxbeVex.MStrings.BookmarksInAnglesExist(sID)
                    sID = MReplace.ReplaceSomethingInAngles(sID, dtA, 0, "ExecuteProcedure", "1", True, True, True)
                End If
                sUrl = "Details.aspx?DbTable=" & sDbTable & "&ID=" & sID
                ' The table name goes into the session as well as the URL. Redirect is called with
                ' True, which ends the current response.
                System.Web.HttpContext.Current.Session("DbTable") = sDbTable
                System.Web.HttpContext.Current.Response.Redirect(sUrl, True)
                Return Nothing
            Else
                ' Any other VBScript code runs in a fresh CVBScript instance, and its result is
                ' returned directly. bError is filled but not examined here.
                oVBS = New CVBScript
                v = oVBS.ExecuteVBScript(sCode, False, bError)
                oVBS = Nothing
                Return v
            End If
        End If

        ' A ProcedureType other than SQL or VBScript returns Nothing, and iAffected_out stays 0.
        Return v
    End Function
End Class
