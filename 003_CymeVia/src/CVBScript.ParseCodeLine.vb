' Interprets one line of script inside a web request and acts on it: it returns a Boolean literal,
' the bound or length of a variable held in dicVarsTable, a DateAdd result, or the result of a
' procedure or web request, or it redirects the current response to another page.
' ParseCodeLineAndCall first builds a quote-masked copy of the line and takes its leading word. It
' then hands each colon-separated statement to a recursive call and resolves nested calls from the
' innermost outwards, again by recursion. Otherwise it dispatches on the leading word through
' IsKnownFunction. Field values come from dtA, and page targets are passed on through the ASP.NET
' session.
Imports IxbeVex.MNumbers
Imports IxbeVex.MStrings
Imports IxbeVex.MVBScript
Imports IxbeVex.MDatasets
Imports IxbeVex.MErrorHandler
Imports IxbeVex.MVariables
Imports System.Web
Imports IxbeVex.MBaseConversions
Imports IxbeVex.MDictionary
Imports IxbeVex.MControlsAndObjects
Imports IxbeVex.MSql

Partial Public Class CVBScript

    ''' <summary>
    ''' The function's own name holds the running result, so any branch that ends without Return
    ''' gives back the last value assigned to it. On Error Resume Next means a failing step, such as
    ''' a ContainsKey call on a Nothing table, is skipped and execution goes on.
    ''' </summary>
    Public Shared Function ParseCodeLineAndCall(ByVal sCodeLine As String, Optional ByVal bArrayOrObjectSuit As Boolean = False, _
                                                Optional ByVal dicVarsTable As Object = Nothing, _
                                                Optional ByRef dtA As DataTable = Nothing, Optional ByVal bStartWithSet As Boolean = False, _
                                                Optional ByRef oCollection As Object = Nothing) As Object
        'GATHER ALL INFORMATION RELATING TO THE CODE LINE
        On Error Resume Next

        ' Blank or whitespace-only lines return Nothing before the session is read.
        If Trim(sCodeLine) = "" Then Return Nothing

        Dim sCodeLineFirstChunk As String
        Dim sCodeLineWoutQuotes As String
        Dim sA As String
        Dim sParams As String = ""
        Dim sEvCodeLine As String = ""
        Dim sOperator As String = ""
        Dim sBookmarksContent As String = ""
        Dim sSql As String = ""

        Dim sB As String, sC As String, sG As String
        Dim iLinePart As Integer, iLastLinePart As Integer
        Dim vParams() As Object

        Dim bArithmeticOperatorExists As Boolean, bMathOperatorExists As Boolean, bContainsParenthesis As Boolean, bExpression As Boolean
        Dim iOpenPar As Integer

        Dim a_sStatements(), a_sLineParts() As String
        Dim iStatement As Integer
        Dim sHelp As String

        Dim oSession As System.Web.SessionState.HttpSessionState

        oSession = System.Web.HttpContext.Current.Session

        ' The default result is the unchanged input, so branches that assign nothing return the
        ' line as text.
        ParseCodeLineAndCall = sCodeLine

        ' Every keyword branch below compares this leading chunk, taken by BeforeNearestSubstr
        ' with "(" and " " as the delimiters.
        sCodeLineFirstChunk = BeforeNearestSubstr(sCodeLine, True, "(", " ")

        ' The colon, parenthesis and ")" tests below run on this masked copy, while calls and
        ' splits use the raw line.
        sCodeLineWoutQuotes = ReplaceContentInQuotesWithChars(sCodeLine, True)

        bExpression = IsExpression(sCodeLineWoutQuotes)
        bArithmeticOperatorExists = ContainsCompareOperator(sCodeLineWoutQuotes, sOperator, iOpenPar, True)
        bMathOperatorExists = ContainsMathOperator(sCodeLineWoutQuotes)
        bContainsParenthesis = ContainsParenthesis(sCodeLineWoutQuotes)

        'CREATE ANOTHER AND ANOTHER AFTER
        If Contains(sCodeLineWoutQuotes, ":") Then
            ' Each part runs on its own with the caller's dtA, its result is discarded, and the
            ' whole line returns Nothing.
            a_sStatements = Split(sCodeLine, ":")
            For iStatement = 0 To UBound(a_sStatements)
                sHelp = Trim(a_sStatements(iStatement))
                ' Each part gets the same dicVarsTable, dtA and oCollection objects, so later
                ' parts see the same tables as earlier ones.
                ParseCodeLineAndCall(sHelp, bArrayOrObjectSuit, dicVarsTable, dtA, bStartWithSet, oCollection)
            Next
            Return Nothing
        End If

        ' FALSE and TRUE return their Boolean; the UBOUND, LBOUND and LEN branches return here only
        ' when the named variables exist. Every other case continues to the checks below.
        If UCase(sCodeLine) = "FALSE" Then
            Return False
        ElseIf UCase(sCodeLine) = "TRUE" Then
            Return True
            'IF THIS IS UBOUND function!!!
        ElseIf UCase(sCodeLine) Like "UBOUND(*)" Then 'THIS IS CASE OF UBOUND!!! ARRAY MUST EXIST IN CACHE!!!
            ' For "UBOUND(a, d)" the content is split at the comma, and both names must be keys.
            ' The dimension is also read from the table, so with d holding 2 this gives UBound(a,
            ' 2).
            sA = GetContentInParenthesis(sCodeLine)

            If Contains(sA, ",") Then
                sC = Trim(BeforeSubstr(sA, ","))
                sB = Trim(AfterSubstr(sA, ","))

                ' Because And does not short-circuit, both lookups run even when the first key is
                ' missing.
                If dicVarsTable.ContainsKey(sC) And dicVarsTable.ContainsKey(sB) Then
                    Return UBound(dicVarsTable(sC), dicVarsTable(sB))
                End If
            Else
                If dicVarsTable.ContainsKey(sA) Then
                    Return UBound(dicVarsTable(sA))
                End If
            End If
        ElseIf UCase(sCodeLine) Like "LBOUND(*)" Then
            ' LBOUND takes a single name only: content that contains a comma is looked up whole,
            ' as one key.
            sA = GetContentInParenthesis(sCodeLine)
            If dicVarsTable.ContainsKey(sA) Then
                Return LBound(dicVarsTable(sA))
            End If
        ElseIf UCase(sCodeLine) Like "LEN(*)" Then
            sA = GetContentInParenthesis(sCodeLine)

            If dicVarsTable.ContainsKey(sA) Then
                ' If the name is missing, control falls through. "LEN(x)" does not end with "))",
                ' so it reaches the IsKnownFunction branch.
                Return Len(dicVarsTable(sA))
            End If
        End If


        ' This unwinds nested calls. For "F(G(x))", the first pass stores "F" and cuts to "G(x)".
        ' The second pass stores "G(x)" and cuts to "x", which ends the loop. The calls are then
        ' evaluated from the last entry back to the first.
        If EndsWith(sCodeLine, "))") Then
            Dim iLastOpenPar, iFirstCloseBracket As Integer
            Dim iClosingPar As Integer
            Dim sCall As String
            Dim asCalls() As String
            Dim iNestingLevel, iCall As Integer

            iClosingPar = -1

            ' The loop runs at most 1000 times and stops early once the remaining text no longer
            ' ends with ")".
            For iNestingLevel = 0 To 999
                If sCodeLineWoutQuotes Like "*)" Then
                    iFirstCloseBracket = 0
                    iLastOpenPar = 0
                    sCall = ""
                    iFirstCloseBracket = InStrRev(sCodeLineWoutQuotes, ")")
                    ' Despite its name, iLastOpenPar holds the position of the first "(" in the
                    ' masked copy.
                    iLastOpenPar = InStr(sCodeLineWoutQuotes, "(")

                    If iLastOpenPar > 0 Then
                        iFirstCloseBracket = GetClosingParenthesisIn(sCodeLineWoutQuotes, iLastOpenPar)

                        If iFirstCloseBracket > 0 Then
                            iClosingPar += 1
                            'order here is important!
                            ReDim Preserve asCalls(iClosingPar)

                            If sCodeLineWoutQuotes Like "*))" Then 'THIS MEANS THAT PRECIDES ANOTHER OPEN PARENTHESIS!
                                ' When the text ends in "))", only the outer name before the first
                                ' "(" is stored. Otherwise the whole remaining call, such as
                                ' "G(x)", is stored.
                                sCall = Left(sCodeLine, iLastOpenPar - 1)
                            Else
                                sCall = sCodeLine
                            End If

                            asCalls(iClosingPar) = sCall
                            'CUT PARENTHESIS AND CONTENT
                            sCodeLineWoutQuotes = MyMid(sCodeLineWoutQuotes, (iLastOpenPar + 1), (iFirstCloseBracket - 1))
                            ' Both copies are cut with the same arguments, so positions found in
                            ' the masked copy stay valid for the raw line.
                            sCodeLine = MyMid(sCodeLine, (iLastOpenPar + 1), (iFirstCloseBracket - 1))
                        Else
                            Exit For
                        End If
                    Else
                        Exit For
                    End If
                Else
                    Exit For
                End If
            Next

            'F(G(D(S(Value1)))) !!! :-))
            For iCall = UBound(asCalls) To 0 Step -1
                If iCall = UBound(asCalls) Then
                    sCall = asCalls(iCall)
                    ' The innermost entry is parsed whole. These recursive calls pass
                    ' bArrayOrObjectSuit as False and forward only dicVarsTable, not dtA or
                    ' oCollection.
                    ParseCodeLineAndCall = ParseCodeLineAndCall(sCall, False, dicVarsTable)
                Else
                    ' Each outer name wraps the previous result as text, so a result of 5 with "F"
                    ' stored produces "F(5)".
                    sCall = asCalls(iCall) & "(" & ParseCodeLineAndCall & ")"
                    ParseCodeLineAndCall = ParseCodeLineAndCall(sCall, False, dicVarsTable)
                End If
            Next
        ElseIf UCase(sCodeLineFirstChunk) = "DOCUMENTBYTEMPLATE" Then
            ' Nothing fills sParams or sBookmarksContent before this branch, so both are passed as
            ' the empty strings set at the top.
            Return CMenu.DocumentByTemplate(sParams, False, "", sBookmarksContent, "")
        ElseIf UCase(sCodeLine) Like "DATEADD('?', *, *)" Then
            DivideProcedureAndParams(sCodeLine, sCodeLineFirstChunk, sParams, Nothing, Nothing, Nothing)
            ' Concatenations are resolved before the parameters are split into three values.
            If Contains(sParams, " & ") Then sParams = ConsiderConcatenations(sParams, "&", dicVarsTable)

            vParams = ParseParamsIntoArray(sParams, dicVarsTable)

            Debug.Assert(UBound(vParams) = 2)

            ' The first value is the interval, the second is converted to Double, and the third
            ' goes through MyCDate.
            ParseCodeLineAndCall = DateAdd(vParams(0), CDbl(vParams(1)), IxbeVex.MNumbers.MyCDate(vParams(2)))

            Debug.Assert(True)
        ElseIf UCase(sCodeLineFirstChunk) = "SENDEMAIL" Then
            ' SENDEMAIL falls through and returns the line. SENDESMS and the two clipboard words
            ' return it directly.
            Debug.Assert(True)
        ElseIf UCase(sCodeLineFirstChunk) = "SENDESMS" Then
            Return sCodeLine
        ElseIf UCase(sCodeLineFirstChunk) = "PASTEFROMCLIPBOARD" Then
            Return sCodeLine
        ElseIf UCase(sCodeLineFirstChunk) = "CLEARCLIPBOARD" Then
            Return sCodeLine
        Else
            If Not dicVarsTable Is Nothing Then
                Debug.Assert(True)
            End If

            ' After this call, sEvCodeLine selects the path: "ReservedWord" returns the word,
            ' "UdfProcedure" runs the line as a procedure, and anything else goes through
            ' parameter dispatch.
            If IsKnownFunction(sCodeLineFirstChunk, sEvCodeLine) Then
                If sEvCodeLine = "ReservedWord" Then
                    Return sCodeLineFirstChunk
                Else
                    '=====================================================
                    'PART I.: IF THERE ARE TWO OR MORE IN LINE
                    'YOU HAVE TO SPLIT THE LINE AND CONDUCT FOR ALL PARTS
                    '=====================================================
                    If SubstringCount(sCodeLineWoutQuotes, ": ") > 0 Then
                        ' The split is on a colon followed by a space, and it is applied to the
                        ' raw line.
                        a_sLineParts = Split(sCodeLine, ": ") 'MAKE IMPORTANT!
                        iLastLinePart = UBound(a_sLineParts)
                    End If

                    ' With iLastLinePart at 0, the loop runs once on the whole line.
                    For iLinePart = 0 To iLastLinePart
                        If iLastLinePart > 0 Then sCodeLine = Trim(a_sLineParts(iLinePart))
                        '====================================================================
                        'PART II.: IF THERE IS ONE OR MORE calls
                        '====================================================================
                        If sEvCodeLine = "UdfProcedure" Then
                            If ProcedureExists(sCodeLineFirstChunk) Then
                                sSql = sCodeLine

                                If ContainsBookmarksInAngles(sSql) Then sSql = ReplaceSomethingInAngles(sSql)

                                ' A result is kept only when the procedure exists. With several
                                ' parts, the result of the last one wins.
                                ParseCodeLineAndCall = ExecuteProcedure(sSql)
                                Debug.Assert(True)
                            End If
                        Else
                            DivideProcedureAndParams(sCodeLine, sCodeLineFirstChunk, sParams, Nothing, Nothing, Nothing)

                            ' vParams is parsed here, before sParams has its concatenations
                            ' resolved below.
                            vParams = ParseParamsIntoArray(sParams, dicVarsTable)

                            Debug.Assert(UBound(vParams) >= -1)

                            If Contains(sParams, " & ") Then
                                ' Concatenation is resolved only when there is no comma, so a
                                ' multi-argument list keeps its " & " text.
                                If Contains(sParams, ",") Then

                                Else
                                    sParams = ConsiderConcatenations(sParams, "&", dicVarsTable)
                                End If
                            End If

                            ' From here on, names are compared case-sensitively, unlike the UCase
                            ' checks above.
                            If sCodeLineFirstChunk = "OpenTable" Then
                                oSession("CustomForm") = ""
                                oSession("DbTable") = RemoveQuotes(sParams)

                                If Contains(sCodeLine, "Filter:=") Then

                                End If

                                ' Passing True to Redirect ends the current response, so nothing
                                ' after it runs for this request.
                                HttpContext.Current.Response.Redirect("Table.aspx", True)
                            ElseIf sCodeLineFirstChunk = "OpenSite" Then
                                sA = sParams

                                'sparams IS WEBADDRESS
                                sA = RemoveAllQuotes(sA)

                                ' A value wholly in angles is a field name in dtA. Otherwise,
                                ' bookmarks embedded in angles or in brackets are filled from dtA,
                                ' with brackets first turned into angles.
                                If IsInAngles(sA) Then
                                    sA = RemoveAngles(sA)

                                    If FieldExistsInDataTable(dtA, sA) Then
                                        sA = GetFieldValue(dtA, sA)
                                    End If
                                Else
                                    If ContainsBookmarksInAngles(sA) Then
                                        sA = ReplaceBookmarksInUrl(sA, dtA)
                                    ElseIf ContainsBookmarksInBrackets(sA) Then
                                        sA = ReplaceBracketsForAngles(sA)
                                        sA = ReplaceBookmarksInUrl(sA, dtA)
                                    End If
                                End If

                                HttpContext.Current.Response.Redirect(sA, True)
                            ElseIf sCodeLineFirstChunk = "ShowForm" Then 'sParams... example Form1 etc...
                                ' The form name travels in the session. The assertion expects
                                ' values such as Form1.
                                oSession("CustomForm") = RemoveQuotes(sParams)

                                Debug.Assert(oSession("CustomForm") Like "Form#*")

                                HttpContext.Current.Response.Redirect("Details.aspx", True)
                            ElseIf ProcedureExists(sCodeLineFirstChunk) Then 'in this case sCodeLine is procedure with params!
                                ' Only the name and dtA are passed on, not the parsed parameters.
                                ParseCodeLineAndCall = ExecuteProcedure(sCodeLineFirstChunk, "", 0, dtA)
                            ElseIf sCodeLineFirstChunk = "DoWebRequest" Then
                                sB = sParams
                                'THIS MUST RETURN AN OBJECT!!!!! NOT A STRING!
                                ParseCodeLineAndCall = MControlsAndObjects.DoWebRequest(sB, Nothing, dtA, oCollection)

                                Debug.Assert(True)


                            Else

                                ' Any other known function that matched none of the names above
                                ' redirects to Table.aspx.
                                HttpContext.Current.Response.Redirect("Table.aspx", True)


                            End If
                        End If
                    Next
                End If
            Else 'unknown function !?!?!?!

                ' For an unknown leading word, text containing "&" comes back unchanged. A dotted
                ' name is looked up by the part before "." and "(", and it returns the line when
                ' absent.
                If Contains(sCodeLine, "&") Then
                    Return sCodeLine
                ElseIf Contains(sCodeLine, ".") Then
                    sC = BeforeSubstr(sCodeLine, ".")
                    sB = AfterSubstr(sCodeLine, ".")
                    sC = BeforeSubstr(sC, "(")
                    If DicItemExists(dicVarsTable, sC) Then
                        sG = TypeName(dicVarsTable(sC))

                        If sG = "Recordset" Then

                        End If
                    Else
                        Return sCodeLine
                    End If
                Else
                    Return sCodeLine
                End If
            End If

            ' Unless the caller passes bArrayOrObjectSuit as True, an array result is replaced by
            ' the line text. The nested-call unwinding always passes False.
            If bArrayOrObjectSuit Then
                Debug.Assert(True)
            Else
                If IsArray(ParseCodeLineAndCall) Then
                    'NO EVALUATION SHOULD BE DONE!
                    'WHEN THE LINE IS ARRAY
                    ParseCodeLineAndCall = sCodeLine
                    Debug.Assert(Day(Now()) = 14)
                End If
            End If
        End If

    End Function

End Class
