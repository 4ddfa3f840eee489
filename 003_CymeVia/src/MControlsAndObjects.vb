' Turns query results and data tables into string dictionaries, sends HTTP requests described by a
' line-based text spec through the MSXML2.XMLHTTP COM object, and pulls field values out of
' response text. DoWebRequest ties these together. It looks up stored request text through
' CDb.GetWebRequestInfo and sends it with DoHttpRequest. It then loads the rows of
' tblWebRequestsResults for that request ID and passes the response and those rows to
' DoSearchTextInfo, which fills each row's FoundInfo and a field-to-value dictionary. The request
' also reads the session key "DocumentsFolder" and writes "WebRequestReturnResult".
Imports IxbeVex.MDatasets
Imports IxbeVex.MStrings
Imports IxbeVex.MNumbers
Imports IxbeVex.MDictionary
Imports IxbeVex.MFiles
Imports System.Web
Imports IxbeVex

Public Module MControlsAndObjects


    ''' <summary>
    ''' Builds a key/value dictionary from columns 0 and 1 of each row the query returns. It returns
    ''' Nothing, not an empty dictionary, when no table comes back, so callers must test for
    ''' Nothing.
    ''' </summary>
    Public Function GetDictionaryBySql(ByVal sSql As String) As Dictionary(Of String, String)

        ' With errors resumed, a duplicate key makes Add raise an error that is skipped, so the
        ' first row's value for a key is kept. For rows ("a","1") and ("a","2"), the result is
        ' a→1.
        On Error Resume Next

        '-- Get Dictionary of KeyName and FieldValue from First 2 fields of SqlQuery

        '-- Assumes SqlQuery Returns only 2 Fields: Key, Value


        Dim dicI As New Dictionary(Of String, String)


        '-- Get DataTable of SQL
        Dim dt As DataTable
        Dim I As Integer
        Dim sKey, sValue As String


        dt = GetDataTableBySql(sSql, Nothing, Nothing, False, False, False, Nothing, "", "", "", 0)

        If dt Is Nothing Then
            Return Nothing
        End If

        For I = 0 To dt.Rows.Count - 1

            ' DBNull.ToString gives an empty string, so a null key or value becomes "" instead of
            ' raising an error.
            sKey = dt.Rows(I)(0).ToString
            sValue = dt.Rows(I)(1).ToString

            dicI.Add(sKey, sValue)

        Next

        Return dicI

    End Function
    ''' <summary>
    ''' Same mapping as GetDictionaryBySql, but a repeated key overwrites the earlier entry. Rows
    ''' ("a","1") and ("a","2") give a→2, the last value.
    ''' </summary>
    Public Function GetDictionaryByDataTable(ByRef dtA As DataTable) As Dictionary(Of String, String)

        On Error Resume Next

        '-- Get Dictionary of KeyName and FieldValue from First 2 fields of DataTable

        '-- Assumes DataTable has only 2 Fields: Key, Value


        Dim dicI As New Dictionary(Of String, String)

        Dim I As Integer
        Dim sKey, sValue, sTableName As String
        Dim lRows As Integer

        If dtA Is Nothing Then Return Nothing

        sTableName = dtA.TableName
        lRows = dtA.Rows.Count

        For I = 0 To lRows - 1

            sKey = dtA.Rows(I)(0).ToString
            sValue = dtA.Rows(I)(1).ToString

            If dicI.ContainsKey(sKey) Then
                dicI(sKey) = sValue
            Else
                dicI.Add(sKey, sValue)
            End If

        Next

        Return dicI


    End Function
    ''' <summary>
    ''' Sends one HTTP request described by sRequestFullString and returns the trimmed response text
    ''' only when the status is 200. Otherwise sReturn is never assigned and the function returns
    ''' Nothing. The lines are read twice. The first pass picks the method and URL, because Open
    ''' must come before setRequestHeader and send. The second pass adds headers and sends the body.
    ''' </summary>
    Public Function DoHttpRequest(
                                   ByVal sRequestFullString As String, Optional ByRef dtA As DataTable = Nothing) As String

        On Error Resume Next

        '-- Reference: http://msdn.microsoft.com/en-us/library/ms762287(v=vs.85).aspx
        '-- Reference: http://msdn.microsoft.com/en-us/library/ms758521(v=vs.85).aspx


        Dim sLineArray() As String
        Dim sLineParts() As String
        Dim bIsPost As Boolean
        Dim sUrlPostData As String

        Dim sReturn As String
        Dim I As Integer
        Dim oHttpReq As Object
        Dim sHeaderName, sAValue, sLine As String
        Dim sAParam As String = ""
        Dim sALine As String
        Dim sSeparator As String = ""
        Dim sResult, sResultOfServerSession As String
        Dim sCommand As String


        ' A request with no RequestType or curl method line is sent as GET.
        sResult = "GET"
        sUrlPostData = ""
        oHttpReq = Nothing

        ' Late binding through Object means every member call on oHttpReq is resolved at run time.
        oHttpReq = CreateObject("MSXML2.XMLHTTP")


        ' " \" is curl's line continuation. Without it sSeparator stays "", and Split then returns
        ' the whole text as one line. For example, `curl -X POST \ -H "Accept: text/plain" \ -d
        ' a=1` becomes three lines.
        If Contains(sRequestFullString, " \", False, 0) Then
            sSeparator = " \"
        End If


        sLineArray = Split(sRequestFullString, sSeparator)

        Dim sUrl As String

        For I = 0 To UBound(sLineArray)

            sLine = MyTrim(sLineArray(I), "")
            ' A tagged line has the form "Param|Value". Only the first two parts are used, so any
            ' text after a second "|" is dropped.
            If Contains(sLine, "|", False, 0) Then
                sLineParts = Split(sLine, "|")
                sAParam = sLineParts(0)
                sALine = sLineParts(1)
                sLine = sALine
            End If

            If ContainsBookmarksInAngles(sLine, "<", ">", False, False) Then
                sLine = ReplaceSomethingInAngles(sLine, dtA, 0, "", "", True, True, True)
            End If

            ' RequestType takes sALine, the value before bookmark replacement, while URL takes
            ' sLine, the value after it.
            If sAParam = "RequestType" Then

                sResult = sALine

            ElseIf sAParam = "URL" Then

                sUrl = sLine

            ElseIf StartsWithAny(LCase(sLine), "http") Then
                sUrl = sLine

            ElseIf StartsWith(sLine, "curl", False) Then
                If EndsWith(sLine, "GET", False) Then
                    sResult = "GET"
                ElseIf EndsWith(sLine, "POST", False) Then
                    sResult = "POST"
                End If
            ElseIf StartsWith(sLine, "http", False) Then
                sUrl = sLine
            Else
                Debug.Assert(True)
            End If

        Next

        ' The URL gets a second bookmark pass without dtA, for bookmarks the first pass left in
        ' place.
        If ContainsBookmarksInAngles(sUrl, "<", ">", False, True) Then
            sUrl = ReplaceSomethingInAngles(sUrl, Nothing, 0, "", "", True, True, True)
        End If


        ' The string "false" is converted to the async flag False, so send blocks and Status and
        ' responseText are ready right after it.
        oHttpReq.Open(sResult, sUrl, "false")


        '-- Split on Separators
        For I = 0 To UBound(sLineArray)

            ' All parts are reset here so a tag from one line cannot carry over to the next line
            ' in this pass.
            sLine = "" : sHeaderName = "" : sAValue = "" : sAParam = "" : sALine = ""

            sLine = MyTrim(sLineArray(I), "")
            If Contains(sLine, "|", False, 0) Then
                sLineParts = Split(sLine, "|")
                sAParam = sLineParts(0)
                sALine = sLineParts(1)
                sLine = sALine
            End If


            '-- Add Headers
            If sAParam = "AddHeader" Then

                ' The header name and value are split around the colon and trimmed. A line with no
                ' colon adds no header.
                If Contains(sALine, ":", False, 0) Then
                    sHeaderName = Trim(BeforeSubstr(sALine, ":", False, 1, True, True, False, 0))
                    sAValue = Trim(AfterSubstr(sALine, ":", False, 1, False, False, 1, 0))
                    oHttpReq.setRequestHeader(sHeaderName, sAValue)
                End If


            ElseIf StartsWith(sLine, "-H ", False) Then
                '-- Example: -H "Content-Length: 12"

                sLine = Trim(Mid(sLine, 4))
                ' Quotes are removed so that `-H "Accept: text/plain"` gives the name Accept and
                ' the value text/plain.
                sLine = RemoveQuotes(sLine, False, False)

                If ContainsBookmarksInAngles(sLine, "<", ">", False, True) Then
                    sLine = ReplaceSomethingInAngles(sLine, Nothing, 0, "", "", True, True, True)
                End If

                If Contains(sLine, ":", False, 0) Then
                    sHeaderName = Trim(BeforeSubstr(sLine, ":", False, 1, True, True, False, 0))
                    sAValue = Trim(AfterSubstr(sLine, ":", False, 1, False, False, 1, 0))
                    oHttpReq.setRequestHeader(sHeaderName, sAValue)
                End If


                '-- Add Data
            ElseIf sAParam = "AddData" Then

                If ContainsBookmarksInAngles(sLine, "<", ">", False, True) Then
                    sLine = ReplaceSomethingInAngles(sLine, Nothing, 0, "", "", True, True, True)
                End If

                ' The body is sent at this point in the loop, and bIsPost stops the final send
                ' below from sending again.
                oHttpReq.send(sLine)
                bIsPost = True

            ElseIf StartsWith(sLine, "-d ", False) Then

                sLine = Trim(Mid(sLine, 4))

                If ContainsBookmarksInAngles(sLine, "<", ">", False, True) Then
                    sLine = ReplaceSomethingInAngles(sLine, dtA, 0, "", "", True, True, True)
                End If

                ' -d data that contains a colon is sent at once. Data without one, such as `-d
                ' a=1&b=2`, is kept in sUrlPostData and sent after the loop; only the last such
                ' line is kept.
                If Contains(sLine, ":", False, 0) Then

                    Debug.Assert(True)

                    sHeaderName = Trim(BeforeSubstr(sLine, ":", False, 1, True, True, False, 0))
                    sAValue = Trim(AfterSubstr(sLine, ":", False, 1, False, False, 1, 0))
                    oHttpReq.send(sLine)
                    bIsPost = True
                Else

                    sUrlPostData = sLine

                End If
            End If


        Next

        ' Exactly one of three paths runs: the body was already sent in the loop, the stored -d
        ' data is sent, or an empty send is made.
        If bIsPost Then

            Debug.Assert(True)


        ElseIf sUrlPostData > "" Then

            oHttpReq.send(sUrlPostData)

        Else

            oHttpReq.send()

        End If


        ' Status is a number stored in a String, and the comparison with 200 below converts it
        ' back.
        sCommand = oHttpReq.Status
        sResultOfServerSession = oHttpReq.responseText

        If sResultOfServerSession > "" Then

        Else
            Debug.Assert(True)
        End If

        If sCommand = 200 Then
            sReturn = MyTrim(sResultOfServerSession, "")
        Else
            '-- Failed
        End If


        Return sReturn


    End Function

    ''' <summary>
    ''' For each row, finds the first case-insensitive occurrence of its AfterText and extracts the
    ''' value that follows it. The value is written to the row's FoundInfo and stored in the
    ''' dictionary under the row's field name with its brackets removed. For the text
    ''' {"id":"A1","n":null} and the AfterText "id, the remainder is ":"A1",... After the ": and the
    ''' opening quote are stripped and the text is cut at the nearest ," the value is A1.
    ''' </summary>
    Public Function DoSearchTextInfo(ByVal sJsonOrFullText As String,
                               ByRef dtResults As DataTable,
                               Optional ByRef dicFieldAndFoundInfo As Dictionary(Of String, String) = Nothing) As Integer


        '-- Returns the number of fields whose text was found.

        On Error Resume Next

        '-- Params: (     sJsonOrFullText,
        '--                dtResults )

        '-- NOTE: <dtResults> MUST HAVE these Fields in its columns:
        '-- ["AfterText"],["FieldName"] or ["Field"], ["FoundInfo"]


        Dim I, iNumFound As Integer
        Dim iTemp As Integer
        Dim sBeforeText, sInBrackets, sFoundInfo, sReturn As String
        Dim r As Integer


        If Trim(sJsonOrFullText) = "" Then
        End If


        If Not DataTableIsOpen(dtResults, True, False, 0) Then
        End If


        ' A dictionary is created here so that a caller passing Nothing still gets one back
        ' through ByRef.
        If dicFieldAndFoundInfo Is Nothing Then
            dicFieldAndFoundInfo = New Dictionary(Of String, String)
        End If

        '-- Initialize the FoundInfo column of dt
        If DataTableIsOpen(dtResults, True, False, 0) Then
            ' FoundInfo is cleared first so that rows not found end up with "" rather than a value
            ' from an earlier run.
            For I = 0 To dtResults.Rows.Count - 1
                dtResults.Rows(I)("FoundInfo") = ""
            Next
        End If


        '-- Process
        If DataTableIsOpen(dtResults, True, False, 0) Then

            For r = 0 To dtResults.Rows.Count - 1

                sBeforeText = ""
                iTemp = 0
                sFoundInfo = ""
                sInBrackets = ""
                sReturn = ""

                ' FieldName is used before Field when both columns exist.
                If FieldExistsInDataTable(dtResults, "FieldName", "", "") Then
                    sInBrackets = GetValid(GetFieldValue(dtResults, "FieldName", -1, "", "", False, Nothing, False, False, "", False, "", False, r), "", False)
                ElseIf FieldExistsInDataTable(dtResults, "Field", "", "") Then
                    sInBrackets = GetValid(GetFieldValue(dtResults, "Field", -1, "", "", False, Nothing, False, False, "", False, "", False, r), "", False)
                End If

                sBeforeText = GetValid(GetFieldValue(dtResults, "AfterText", -1, "", "", False, Nothing, False, False, "", False, "", False, r), "", False)
                iTemp = InStr(1, sJsonOrFullText, sBeforeText, vbTextCompare)
                If iTemp > 0 Then

                    sFoundInfo = Mid(sJsonOrFullText, iTemp)
                    sFoundInfo = Trim(RemoveStartSubstr(sFoundInfo, sBeforeText, False, False))

                    If StartsWith(sFoundInfo, """:", False) Then
                        sFoundInfo = RemoveStartSubstr(sFoundInfo, """:", False, False)
                    End If

                    ' The 255-character cap is applied before the cut below, so a longer value is
                    ' truncated.
                    sFoundInfo = Left(sFoundInfo, 255)
                    ' Escaped quotes are masked as <x> so they do not count as the closing quote.
                    ' They come back as plain quotes, so a\"b" gives a"b.
                    sFoundInfo = Replace(sFoundInfo, "\""", "<x>")

                    If StartsWith(sFoundInfo, """", False) Then
                        '-- Quotes are included, so remove them
                        sFoundInfo = Mid(sFoundInfo, 2)
                    ElseIf StartsWith(sFoundInfo, "null", False) Then
                        ' A JSON null becomes an empty value, but the row still counts as found.
                        sFoundInfo = ""
                    End If


                    sFoundInfo = BeforeNearestSubstr(sFoundInfo, False, ",""", """", "}")

                    sFoundInfo = Replace(sFoundInfo, "<x>", """")
                    sReturn = sFoundInfo

                    Debug.Assert(Not StartsWith(sReturn, "null", False))

                    dtResults.AsEnumerable()(r).Item("FoundInfo") = sReturn

                    ' Brackets are removed from the key, so a field written as [Price] is stored
                    ' as Price.
                    If IsInBrackets(sInBrackets, "[", "]", True) Then
                        sInBrackets = RemoveBrackets(sInBrackets, "[", "]")
                    End If

                    Debug.Assert(sInBrackets > "")

                    If dicFieldAndFoundInfo Is Nothing Then
                        dicFieldAndFoundInfo = New Dictionary(Of String, String)
                    End If

                    SetDicItem(dicFieldAndFoundInfo, sInBrackets, sReturn)

                    ' The count goes up once per matching row, whatever the dictionary already
                    ' held.
                    iNumFound += 1

                End If
            Next

        End If

        Return iNumFound

    End Function


    ''' <summary>
    ''' Runs the named stored web request and returns either the whole response or the single value
    ''' named by the request's result key. Any error jumps to ErrorHandler, which logs it and
    ''' returns Nothing.
    ''' </summary>
    Public Function DoWebRequest(ByVal sRequestName As String,
                                Optional ByVal vFillForm As Object = Nothing,
                                Optional ByRef dtA As DataTable = Nothing,
                                Optional ByRef oCollection As Object = Nothing) As String


        '-- Params:   ByVal sRequestName, Optional ByVal bFillForm = Nothing, Optional ByRef dtA = Nothing )


        On Error GoTo ErrorHandler

        '-- Input:
        '-- Most text is in tblWebRequests as:
        '-- either a COMPLETE Request, or pieces of a request
        '-- that can be Looked Up in tblWebRequests.
        '-- In addition, there are various bookmarked areas in the Lines.

        Dim iRequestID As Integer, iFound As Integer
        Dim sEscapedRequestString, sResults As String
        Dim dt As DataTable
        Dim dic As Dictionary(Of String, String)
        Dim sSql, sMsg As String
        Dim bFillForm, bIsAnUrl, bSaveRequestResultText As Boolean
        Dim sErrorCodes, sReturnID, sResultValue As String


        Dim oTemp, oControl As Object
        Dim sPath As String
        Dim sRequestString As String = ""


        dt = Nothing

        sErrorCodes = ""

        dic = New Dictionary(Of String, String)

        '-- Parse Request


        If IsInQuotes(sRequestName, True, False) Then
            sRequestName = RemoveQuotes(sRequestName, False, False)
        End If


        ' vFillForm is converted only when supplied. Otherwise bFillForm starts as False.
        If Not IsNothing(vFillForm) Then
            bFillForm = CBoolPS(vFillForm)
        End If


        If sRequestName > "" Then

            ' iRequestID, sRequestString, bSaveRequestResultText and sResultValue get their values
            ' only from this lookup.
            CDb.GetWebRequestInfo(sRequestName, iRequestID, sRequestString, bSaveRequestResultText, sResultValue)

            If BookmarksInAnglesExist(sRequestString, "<", ">", False) Then
                '-- There are <Bookmarks> in the String
                sEscapedRequestString = ReplaceSomethingInAngles(sRequestString, dtA, 0, "DoWebRequest", "1", True, True, True)
                If Contains(sRequestString, "NOTFOUND", False, 0) Then
                    Debug.Assert(True)
                End If
            End If

        Else
            ' An empty name returns "" without sending any request.
            Return ""
        End If


        ' DoHttpRequest gets sRequestString with its bookmarks still in place and replaces them
        ' line by line using dtA.
        sResults = DoHttpRequest(sRequestString, dtA)


        Debug.Assert(Len(sResults) > 0)

        If sResults > "" Then
            ' dt is set to Nothing above and not assigned again before this test, so the results
            ' query always runs.
            If DataTableIsOpen(dt, True, False, 0) Then

            Else
                sSql = "SELECT * FROM tblWebRequestsResults WHERE RequestID = " & iRequestID
                '-- GetDataTable of CurrentWebRequestResults
                dt = GetDataTableBySql(sSql, Nothing, Nothing, False, False, False, Nothing, "", "", "", 0)

                Debug.Assert(DataTableIsOpen(dt, True, False, 0))
            End If

            If DataTableIsOpen(dt, True, False, 0) Then
                iFound = DoSearchTextInfo(sResults, dt, dic)
            End If


            Debug.Assert(dic.Count >= iFound)

            ' When the stored result key is in the dictionary, its value replaces the full
            ' response. For example, with the key Token and the entry Token→abc, the function
            ' returns abc. URL values have their JSON-escaped "\/" turned into "/".
            If sResultValue > "" Then

                If dic.ContainsKey(sResultValue) Then
                    sResults = dic(sResultValue)
                    If IsUrl(sResults, False, False) Then
                        bIsAnUrl = True
                        sResults = Replace(sResults, "\/", "/")
                    End If
                    ' The session receives the key name, not the extracted value.
                    HttpContext.Current.Session("WebRequestReturnResult") = sResultValue
                End If

            End If


            '-- Test if bFillForm is a FORM
            If oCollection IsNot Nothing Then
                ' When a control collection is passed, a "Form1" control whose type is HtmlForm
                ' turns bFillForm on.
                oControl = oCollection.FindControl("Form1")
                oTemp = oControl.Controls
            End If

            ' Without oCollection there is no form to test, so bFillForm keeps its given value.
            If TypeName(oControl) = "HtmlForm" Then
                bFillForm = True
            End If

            If bFillForm Then
                '-- Assume this is a modal window request.
                '-- Therefore, return results directly.

            End If

            ' When the request is flagged to save its result text, any existing RequestResult.txt
            ' in the session's DocumentsFolder is deleted.
            If bSaveRequestResultText Then
                sPath = HttpContext.Current.Session("DocumentsFolder")
                sReturnID = "RequestResult.txt"
                sReturnID = BuildPath(sPath, sReturnID)
                If FileExists(sReturnID) Then
                    DeleteFile(sReturnID)
                End If
            End If

        End If

        If sResults > "" Then
            If Not bFillForm Then

            End If
        End If

        Return sResults

' The error number and description are collected before MMisc.ErrorHandler is called, and the
' function exits without a return value.
ErrorHandler:
        sMsg = Err.Number & " " & Err.Description

        MMisc.ErrorHandler("DoWebRequest", "", "", 0, "")

        Exit Function

    End Function


End Module
