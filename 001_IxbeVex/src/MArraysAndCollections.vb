' Provides late-bound helpers that search, filter, split and join VB collections, dictionary-like
' objects, string arrays and delimited text. Option Strict Off lets most functions take plain
' Object arguments and resolve members such as Count, Remove, ContainsKey and ExtendedProperties
' at run time, so a wrong argument type only fails when it is called. Many functions use On Error
' Resume Next, so a failing step is skipped and the function returns a partial or default value
' instead of raising. The functions keep no shared state; a few build on each other, such as
' ArrayContainsValue on GetArrayElementIndex and GetArrayElement on MyUBound, and the splitting
' functions call string and SQL helpers from the imported modules.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic

Imports IxbeVex.MStrings
Imports IxbeVex.MNumbers
Imports IxbeVex.MSql

Public Module MArraysAndCollections

#Region "Collections"

    ''' <summary>
    ''' Returns True as soon as one item's property, read by name through CallByName and converted
    ''' to text, equals sPropValue exactly; an empty collection returns False.
    ''' </summary>
    Public Function ItemExists(ByRef oCollection As Collection, _
                               ByVal sPropValue As String, _
                               Optional ByVal sPropName As String = "Key") As Boolean

        On Error Resume Next

        Dim oItem As Object

        For Each oItem In oCollection
            ' If the property cannot be read, the error is ignored and this assignment is
            ' abandoned, so ItemExists keeps its last value, which is always False here because a
            ' True value exits at once.
            ItemExists = (CStr(CallByName(oItem, sPropName, vbGet)) = sPropValue)
            If ItemExists Then
                Exit Function
            End If
        Next

        ItemExists = False
    End Function

    ''' <summary>
    ''' Removes every item whose named property matches sPattern with the VB Like operator (for
    ''' example "A*" matches "ABC") and returns how many were removed.
    ''' </summary>
    Public Function RemoveItemsByPattern(ByRef oCollection As Object, _
                                         ByVal sPattern As String, _
                                         Optional ByVal sPropName As String = "ID") As Integer

        On Error Resume Next

        Dim lCount As Integer
        Dim lCountDeleted As Integer
        Dim oItem As Object
        Dim sPropValue As String

        ' The loop runs from the highest index down, so removing an item never shifts the index of
        ' an item that has not been visited yet.
        For lCount = (oCollection.Count - 1) To 0 Step -1

            ' Both values are reset before each read, so a failed read tests the empty string
            ' against the pattern instead of the previous item's value.
            oItem = Nothing
            sPropValue = ""

            oItem = oCollection(lCount)
            sPropValue = CallByName(oItem, sPropName, vbGet)

            If sPropValue Like sPattern Then
                oCollection.Remove(oItem)
                lCountDeleted = lCountDeleted + 1
            End If

        Next

        RemoveItemsByPattern = lCountDeleted
    End Function


    ''' <summary>
    ''' Returns the first item whose named property equals sPropValue, or Nothing when none matches;
    ''' the return type is Object because no As clause is given, and items whose property cannot be
    ''' read are skipped by the error trap.
    ''' </summary>
    Public Function GetItem(ByVal oCollection As Object, _
                            ByVal sPropValue As String, _
                            Optional ByVal sPropName As String = "Key")

        On Error Resume Next

        Dim oItem As Object

        For Each oItem In oCollection
            Dim bMatch As Boolean = False
            bMatch = (CallByName(oItem, sPropName, vbGet) = sPropValue)
            If bMatch Then
                GetItem = oItem
                Exit Function
            End If
        Next

        GetItem = Nothing
    End Function

    ''' <summary>
    ''' Expects an object with ContainsKey and a default indexer, such as a dictionary; a missing
    ''' key gives "" rather than an error.
    ''' </summary>
    Public Function GetCollectionItem(ByVal oCollection As Object, _
                                      ByVal sKey As String) As String

        If oCollection.ContainsKey(sKey) Then
            GetCollectionItem = oCollection(sKey)
            Exit Function
        End If

        GetCollectionItem = ""
    End Function

#End Region


    ''' <summary>
    ''' Tests for an element that starts with sSubstring: {"abc"} with "ab" gives True, with "bc"
    ''' gives False; with no error trap, an element that is Nothing raises.
    ''' </summary>
    Public Function ArrayContainsStr(ByVal a_sAny() As String, ByVal sSubstring As String) As Boolean

        Dim k As Integer

        For k = 0 To UBound(a_sAny)
            If a_sAny(k).StartsWith(sSubstring) Then
                ArrayContainsStr = True
                Exit Function
            End If
        Next k

        ArrayContainsStr = False
    End Function

    ''' <summary>
    ''' InStr returns 0 when the text is absent; an empty sSubstring is found at position 1, so any
    ''' non-empty array then returns True.
    ''' </summary>
    Public Function ArrayContainsSubstr(ByVal a_sAny() As String, ByVal sSubstring As String) As Boolean

        Dim k As Integer

        For k = 0 To UBound(a_sAny)
            If InStr(a_sAny(k), sSubstring) > 0 Then
                ArrayContainsSubstr = True
                Exit Function
            End If
        Next k

        ArrayContainsSubstr = False
    End Function

    ''' <summary>
    ''' Counts elements by joining on a marker and splitting again: {"a","b"} gives "a&lt;%x%&gt;b",
    ''' split into two parts, so 1; a single empty element joins to "" and returns -1, the same as
    ''' an empty array.
    ''' </summary>
    Public Function MyUBound(ByVal vArray) As Integer

        If Len(Join(vArray, "<%x%>")) = 0 Then
            MyUBound = -1
            Exit Function
        End If

        MyUBound = UBound(Split(Join(vArray, "<%x%>"), "<%x%>"))
    End Function

    ''' <summary>
    ''' A later element replaces the maximum only when strictly greater, so ties keep the earliest
    ''' index, and the index stays at its default 0 when the first element is largest; an empty
    ''' array also returns 0.
    ''' </summary>
    Public Function ArrayIndexWithMaxNumber(ByVal a_iArray() As Integer) As Integer

        Dim k As Integer
        Dim lMax As Integer
        Dim iIndexMax As Integer

        For k = LBound(a_iArray) To UBound(a_iArray)
            If k = LBound(a_iArray) Then
                lMax = a_iArray(k)
            ElseIf a_iArray(k) > lMax Then
                lMax = a_iArray(k)
                iIndexMax = k
            End If
        Next k

        ArrayIndexWithMaxNumber = iIndexMax
    End Function

    ''' <summary>
    ''' Tries each value of a_sValues in the given order against every collection element, so the
    ''' earliest candidate that matches anything wins, and the element is returned as stored, not in
    ''' upper case.
    ''' </summary>
    Public Function GetAnyElement(ByVal oCollection As Object, _
                                  ByVal bExcludeSpecChars As Boolean, _
                                  ByVal bMatchCase As Boolean, _
                                  ByVal ParamArray a_sValues() As String) As String
        Dim k As Integer
        Dim oValue As Object
        Dim sValue As String
        Dim sSelectedValue As String

        If oCollection Is Nothing Then
            GetAnyElement = ""
            Exit Function
        End If

        For k = 0 To UBound(a_sValues)
            sSelectedValue = a_sValues(k)

            For Each oValue In oCollection
                sValue = oValue

                ' Case-insensitive matching upper-cases both sides before comparing.
                If bMatchCase = False Then
                    sValue = UCase(sValue)
                    sSelectedValue = UCase(sSelectedValue)
                End If

                If sValue = sSelectedValue Then
                    GetAnyElement = oValue
                    Exit Function
                End If

                ' The second test compares the element after RemoveSubstrs is applied to it with
                ' ".", "\", "_" and "-"; only the element side is passed through it, not the
                ' candidate.
                If bExcludeSpecChars Then
                    If RemoveSubstrs(sValue, True, ".", "\", "_", "-") = sSelectedValue Then
                        GetAnyElement = oValue
                        Exit Function
                    End If
                End If
            Next

        Next k

        GetAnyElement = ""
    End Function

    Public Function GetArrayElementIndex(ByVal a_sArray() As String, _
                                         ByVal sElement As String, _
                                         Optional ByVal bMatchCase As Boolean = True, _
                                         Optional ByVal bReverse As Boolean = False) As Integer

        '---Purpose:    Gives index of the first occurrence of sElement (from start of the array) or
        '---            last occurrence (if bReverse = True)

        Dim k As Integer
        Dim lIndex As Integer

        ' -1 is the result when no element matches; for {"a","B","b"} and "b" with bMatchCase
        ' False, the forward search gives 1 and the reverse search gives 2.
        lIndex = -1

        If bReverse = False Then
            For k = LBound(a_sArray) To UBound(a_sArray)
                If bMatchCase Then
                    If a_sArray(k) = sElement Then
                        lIndex = k
                        Exit For
                    End If
                Else
                    If LCase(a_sArray(k)) = LCase(sElement) Then
                        lIndex = k
                        Exit For
                    End If
                End If
            Next k
        Else
            For k = UBound(a_sArray) To LBound(a_sArray) Step -1
                If bMatchCase Then
                    If a_sArray(k) = sElement Then
                        lIndex = k
                        Exit For
                    End If
                Else
                    If LCase(a_sArray(k)) = LCase(sElement) Then
                        lIndex = k
                        Exit For
                    End If
                End If
            Next k
        End If

        GetArrayElementIndex = lIndex
    End Function

    ''' <summary>
    ''' Keeps the first occurrence of each item in its original order, so "a;b;a;c" becomes "a;b;c";
    ''' when sDelim is empty, GetDelim picks the delimiter from the line.
    ''' </summary>
    Public Function GetUniqueItems(ByVal sLine As String, _
                                   Optional ByVal sDelim As String = ";") As String

        On Error Resume Next

        Dim a_sTmp() As String
        Dim lCount As Integer
        Dim sTmp As String

        sTmp = ""

        If sDelim = "" Then sDelim = GetDelim(sLine)
        a_sTmp = Split(sLine, sDelim)

        For lCount = 0 To UBound(a_sTmp)
            ' Wrapping the kept text in delimiters lets "*;a;*" match only whole items, so "ab" is
            ' not taken as a copy of "a"; items holding Like wildcards such as ? or * are used as
            ' patterns here.
            If Not ((sDelim & sTmp & sDelim) Like "*" & sDelim & a_sTmp(lCount) & sDelim & "*") Then
                sTmp = IIf(sTmp > "", sTmp & sDelim, "") & a_sTmp(lCount)
            End If
        Next lCount

        GetUniqueItems = sTmp
    End Function

    ''' <summary>
    ''' Reads a key from the object's ExtendedProperties; a Nothing object or a missing key gives
    ''' "".
    ''' </summary>
    Public Function ReadExtendedProperty(ByVal oObjectWithCol As Object, _
                                         ByVal sKey As String, _
                                         Optional ByVal bToBool As Boolean = False) As String
        Dim sValue As String

        If oObjectWithCol Is Nothing Then
            ReadExtendedProperty = ""
            Exit Function
        End If

        sValue = ""

        If oObjectWithCol.ExtendedProperties.ContainsKey(sKey) Then sValue = oObjectWithCol.ExtendedProperties(sKey)
        ' The CBoolPS result is stored back into a String, so the caller always gets text.
        If bToBool Then sValue = CBoolPS(sValue)

        ReadExtendedProperty = sValue
    End Function

    ''' <summary>
    ''' Adds or replaces a key in the object's ExtendedProperties; a Nothing object writes nothing.
    ''' </summary>
    Public Sub WriteExtendedProperty(ByVal oObjectWithCol As Object, _
                                     ByVal sKey As String, _
                                     ByVal sValue As String, _
                                     Optional ByVal bOnlyIfNotEmpty As Boolean = False)
        If sKey = "Format" Then
            ' A Format value of three digits, a space and any text, such as "123 abc", is blanked
            ' before storing.
            If sValue Like "### *" Then
                Debug.Assert(True)
                sValue = ""
            End If
        End If

        If oObjectWithCol Is Nothing Then Exit Sub

        If sValue = "KeyField" Then
            Debug.Assert(True)
        End If

        ' This check runs after the Format blanking, so with bOnlyIfNotEmpty True a blanked Format
        ' value is not written at all.
        If bOnlyIfNotEmpty Then
            If sValue = "" Then Exit Sub
        End If

        If oObjectWithCol.ExtendedProperties.ContainsKey(sKey) Then
            oObjectWithCol.ExtendedProperties(sKey) = sValue
        Else
            oObjectWithCol.ExtendedProperties.Add(sKey, sValue)
        End If
    End Sub

    ''' <summary>
    ''' Fills the a_sOut slots by position from the split parts: "a,b" with three slots fills the
    ''' first two and leaves the third unchanged.
    ''' </summary>
    Public Sub MySplit(ByVal sString As String, _
                       ByVal sDelim As String, _
                       ByVal ParamArray a_sOut() As String)

        On Error Resume Next

        Dim a_sTmp() As String
        Dim k As Integer

        a_sTmp = Split(sString, sDelim)

        For k = 0 To UBound(a_sOut)
            If UBound(a_sTmp) >= k Then
                a_sOut(k) = a_sTmp(k)
            End If
        Next
    End Sub

    Public Function MySplitEx(ByVal sString As String, _
                              ByVal sDelim As String, _
                              Optional ByVal bReplaceContentInQuotes As Boolean = True, _
                              Optional ByVal bReplaceContentInParenthesis As Boolean = False, _
                              Optional ByVal sQuote As String = "'", _
                              Optional ByVal sXxxLine As String = "") As String()

        '---Purpose:    Works like Split() for strings containing delimiters in quotes. If such a string is splitted
        '---            by Split(), the splitted string parts will not be complete array elements.

        On Error Resume Next

        Dim k As Integer
        Dim a_lDelimPos() As Integer
        Dim a_sDelimPositions() As String
        Dim a_vRet() As String
        Dim lDelimPos As Integer
        Dim lIndex As Integer
        Dim sSplitted As String
        Dim sDelimPosList As String
        Dim sTmp As String

        sDelimPosList = ""

        '---            Prepare a string with delimiters only for correct positions
        If sXxxLine > "" Then
            Debug.Assert(True)
        Else
            ' Delimiter positions are found in this masked copy and then applied to sString, so a
            ' caller-supplied sXxxLine must keep every character at the same position as in
            ' sString.
            sXxxLine = sString
            If bReplaceContentInParenthesis Then
                sXxxLine = ReplaceContentInParenthesesWithChars(sXxxLine, False, "X")
            End If
            If bReplaceContentInQuotes Then sXxxLine = ReplaceContentInQuotesWithChars(sXxxLine, True, sQuote, "X")
        End If

        lIndex = -1

        '---            Find positions of delimiters
        For k = 0 To 999
            ' lDelimPos starts at 0, so the first search begins at character 1; the scan stops
            ' after 1000 delimiters.
            lDelimPos = InStr(lDelimPos + 1, sXxxLine, sDelim)
            If lDelimPos > 0 Then
                sDelimPosList = IIf(sDelimPosList > "", sDelimPosList & ";", "") & lDelimPos
            Else
                ' The string length is added as a final position, so "a,b,c" with "," gives the
                ' list "2;4;5" and a string without delimiters gives a single entry.
                lDelimPos = Len(sXxxLine)
                sDelimPosList = IIf(sDelimPosList > "", sDelimPosList & ";", "") & lDelimPos
                Exit For
            End If
        Next k

        a_sDelimPositions = Split(sDelimPosList, ";")

        '====================================================================================================
        For k = 0 To UBound(a_sDelimPositions)

            lDelimPos = a_sDelimPositions(k)

            ' A single position means no delimiter, so Left returns the whole string; an empty
            ' string gives one element "". Otherwise the first part ends before the first
            ' delimiter and the last part starts after the last real delimiter, ignoring the added
            ' length.
            If k = 0 Then
                If UBound(a_sDelimPositions) = 0 Then
                    sSplitted = Left(sString, lDelimPos)
                Else
                    sSplitted = Left(sString, lDelimPos - 1)
                End If
            ElseIf k = UBound(a_sDelimPositions) Then
                sSplitted = Mid(sString, a_sDelimPositions(k - 1) + 1)
            Else
                ' Positions are stored as text, and under Option Strict Off the + and - here
                ' convert them to numbers before calling MyMid.
                sSplitted = MyMid(sString, a_sDelimPositions(k - 1) + 1, Val(a_sDelimPositions(k) - 1))
            End If

            lIndex = lIndex + 1

            ReDim Preserve a_vRet(lIndex)
            a_vRet(lIndex) = Trim(sSplitted)

        Next k
        '====================================================================================================

        MySplitEx = a_vRet

        ' k here is left over from the second loop and equals the number of parts, so the debug
        ' assertion fails once 999 or more parts are produced.
        Debug.Assert(k < 999)
    End Function

    ''' <summary>
    ''' Splits at a delimiter only when the text after it passes IsSqlCommand, so a delimiter that
    ''' does not start a new command stays inside the current one.
    ''' </summary>
    Public Function MySplitSqlCommands(ByVal sSqls As String, _
                                       Optional ByVal sDelim As String = ";") As String()

        ' ----------------------------------------------------------------------
        ' Purpose:    Splits sql commands delimited by e.g. ';'
        '             Cares about delimiters in quotes.
        '             Returns empty array on any error!
        ' ----------------------------------------------------------------------

        On Error Resume Next

        Dim sCommand As String
        Dim lDelim As Integer
        Dim sCommandNext As String
        Dim sCommandRest As String
        Dim lIndex As Integer
        Dim a_sSplit() As String

        ReDim a_sSplit(-1)

        If sSqls = "" Then
            ' Split on an empty string returns one empty element, unlike input with no accepted
            ' command, which returns the zero-length array made above.
            a_sSplit = Split("", sDelim)
        Else
            sCommand = MyTrim(sSqls)

            '=======================================================
            lIndex = -1
            lDelim = 0
            Do While True

                lDelim = InStr(lDelim + 1, sCommand, sDelim)
                If lDelim > 0 Then
                    sCommandNext = MyTrim(Left(sCommand, lDelim - 1))
                    sCommandRest = MyTrim(Mid(sCommand, lDelim + 1))
                    ' When the rest is not accepted, lDelim is kept and the search continues from
                    ' the next delimiter, so sCommandNext then runs up to that later delimiter.
                    If IsSqlCommand(sCommandRest, True) Then
                        lIndex = lIndex + 1
                        ReDim Preserve a_sSplit(lIndex)
                        a_sSplit(lIndex) = sCommandNext
                        sCommand = MyTrim(Mid(sCommand, lDelim + 1))
                        lDelim = 0
                    End If
                Else
                    ' The final chunk is added only if it passes IsSqlCommand; otherwise it is
                    ' dropped.
                    If IsSqlCommand(sCommand, True) Then
                        lIndex = lIndex + 1
                        ReDim Preserve a_sSplit(lIndex)
                        a_sSplit(lIndex) = sCommand
                        sCommand = ""
                        Exit Do
                    Else
                        Exit Do
                    End If
                End If
            Loop
            '=======================================================

        End If

        MySplitSqlCommands = a_sSplit
    End Function

    ''' <summary>
    ''' Joins the trimmed non-empty elements with sDelim between them, so {"a","","b"} with ";"
    ''' gives "a;b"; the result is an Object because no As clause is given.
    ''' </summary>
    Public Function MyJoin(ByVal a_sSourceArray() As String, _
                           ByVal sDelim As String, _
                           Optional ByVal iIgnoreArrayIndex As Integer = -1)

        '---Purpose:    Joins only elements with not empty strings in them
        '---            If iIgnoreArrayIndex >-1 the array element on this index will not be taken into account

        On Error Resume Next

        Dim k As Integer
        Dim sTmp As String
        Dim bTake As Boolean

        sTmp = ""

        For k = LBound(a_sSourceArray) To UBound(a_sSourceArray)
            bTake = False
            ' With an index to ignore, the emptiness test is done on the untrimmed element, while
            ' the default path trims it first.
            If iIgnoreArrayIndex > -1 Then
                If k <> iIgnoreArrayIndex Then
                    bTake = (a_sSourceArray(k) > "")
                End If
            Else
                bTake = (Trim(a_sSourceArray(k)) > "")
            End If

            If bTake Then
                sTmp = sTmp & IIf(sTmp > "", sDelim, "") & Trim(a_sSourceArray(k))
            End If
        Next

        MyJoin = sTmp
    End Function

    Public Function GetArrayElementByPattern(ByVal a_sArray() As String, _
                                             ByVal sPattern As String, _
                                             Optional ByVal bMatchCase As Boolean = False, _
                                             Optional ByRef iElementIndex_out As Integer = -1) As String

        '---Purpose:   Returns the first string from the array that is like the pattern.
        '---           sPattern - e.g. "*Auto*"
        '---           Returns empty string on any error

        On Error Resume Next

        Dim k As Integer
        Dim sReturn As String

        ' The out index is reset before the search, so it is -1 whenever no element matches or the
        ' search fails.
        iElementIndex_out = -1
        sReturn = ""

        For k = LBound(a_sArray) To UBound(a_sArray)
            If Likes(a_sArray(k), sPattern, bMatchCase) Then
                iElementIndex_out = k
                sReturn = a_sArray(k)
                Exit For
            End If
        Next

        GetArrayElementByPattern = sReturn
    End Function

    ''' <summary>
    ''' Splits an expression at AND and OR dividers and returns the dividers found, in order and
    ''' joined with "|", through sDividersLine_out, for example "AND|OR".
    ''' </summary>
    Public Function MySplitExpressionByAndOr(ByVal sExpression As String, _
                                             Optional ByRef sDividersLine_out As String = "") As String()

        ' ----------------------------------------------------------------------
        ' Purpose:   When it spplits an expression it takes 'AND'|'OR' as dividers only
        '            because e.g. BETWEEN <number> AND <number> may be part of the expression
        ' ----------------------------------------------------------------------

        On Error Resume Next

        sDividersLine_out = ""

        Dim lIndex As Integer
        Dim lPos As Integer
        Dim lCount As Integer
        Dim a_sOut() As String
        Dim sDivider As String
        Dim sSubstr As String
        Dim sDividersLine As String

        sDividersLine = ""
        ReDim a_sOut(0)

        ' Blank input returns one empty element and an empty divider line.
        If Trim(sExpression) = "" Then
            ReDim a_sOut(0)
            a_sOut(0) = ""
            MySplitExpressionByAndOr = a_sOut
            Exit Function
        End If

        lPos = 0
        lIndex = -1

        sSubstr = sExpression

        For lCount = 0 To 99
            lPos = GetNearestSubstrIn(sSubstr, False, " AND ", " OR ")
            If lPos > 0 Then
                Dim sPart As String

                ' lPos marks the space before the divider, so the part is the text before it and
                ' the divider is read from the next three characters, which Trim cuts to "AND" or
                ' "OR".
                sPart = MyTrim(Left(sSubstr, lPos - 1))
                sDivider = MyTrim(Mid(sSubstr, lPos + 1))
                sDivider = Trim(Left(sDivider, 3))
                sDividersLine = IIf(sDividersLine > "", sDividersLine & "|", "") & sDivider
                lIndex = lIndex + 1
                ReDim Preserve a_sOut(lIndex)
                a_sOut(lIndex) = sPart
                sSubstr = MyTrim(Mid(sSubstr, lPos + 1))
            Else
                lIndex = lIndex + 1
                ReDim Preserve a_sOut(lIndex)
                a_sOut(lIndex) = sSubstr
                Exit For
            End If
        Next lCount

        MySplitExpressionByAndOr = a_sOut
        sDividersLine_out = sDividersLine

        Debug.Assert(UBound(a_sOut) >= 0)
        ' The loop allows at most 100 parts; the debug assertion fails when the loop reaches that
        ' limit.
        Debug.Assert(lCount < 99)
    End Function

    ''' <summary>
    ''' Exact, case-sensitive test built on a forward GetArrayElementIndex search.
    ''' </summary>
    Public Function ArrayContainsValue(ByVal a_sArray() As String, ByVal sValue As String) As Boolean
        ArrayContainsValue = (GetArrayElementIndex(a_sArray, sValue) > -1)
    End Function

    ''' <summary>
    ''' Works like MySplitExpressionByAndOr, with one addition: an AND that closes an open BETWEEN
    ''' is not taken as a divider.
    ''' </summary>
    Public Function SplitExpressionByAndOr(ByVal sExpression As String, _
                                           Optional ByRef sDividersLine_out As String = "") As String()

        ' ----------------------------------------------------------------------
        ' Purpose:   When it spplits an expression it takes 'AND'|'OR' as dividers only
        '            because e.g. BETWEEN <number> AND <number> may be part of the expression
        '            a_sOut() are e.g. PRODUCTDESC <> 'or' and the dividers won't be validated
        '            CustomsReport.CustomAlertRuleCount(<Substring>) - the same
        ' ----------------------------------------------------------------------

        On Error Resume Next

        sDividersLine_out = ""

        Dim a_sOut() As String
        Dim lPos As Integer
        Dim lCount As Integer
        Dim lIndex As Integer
        Dim sDivider As String
        Dim sSubstr As String
        Dim sDividersLine As String
        Dim sPart As String

        If Trim(sExpression) = "" Then
            ReDim a_sOut(0)
            a_sOut(0) = ""
            SplitExpressionByAndOr = a_sOut
            Exit Function
        End If

        lPos = 0
        lIndex = -1

        sSubstr = sExpression

        For lCount = 0 To 99
            lPos = GetNearestSubstrIn(sSubstr, False, " AND ", " OR ")
            ' The "AND" that follows a 'BETWEEN' is not a divider, so the next one after it is taken.
            If lPos > 0 AndAlso UCase(Mid(sSubstr, lPos, 5)) = " AND " AndAlso InStrRev(Left(sSubstr, lPos), " BETWEEN ", -1, vbTextCompare) > InStrRev(Left(sSubstr, lPos), " AND ", -1, vbTextCompare) Then lPos = GetNearestSubstrInEx(sSubstr, False, lPos + 1, " AND ", " OR ")
            If lPos > 0 Then
                sPart = MyTrim(Left(sSubstr, lPos - 1))
                sDivider = MyTrim(Mid(sSubstr, lPos + 1))
                sDivider = Trim(Left(sDivider, 3))
                sDividersLine = IIf(sDividersLine > "", sDividersLine & "|", "") & sDivider
                lIndex = lIndex + 1
                ReDim Preserve a_sOut(lIndex)
                a_sOut(lIndex) = sPart
                sSubstr = MyTrim(Mid(sSubstr, lPos + 1))
            Else
                lIndex = lIndex + 1
                ReDim Preserve a_sOut(lIndex)
                a_sOut(lIndex) = sSubstr
                Exit For
            End If
        Next lCount

        SplitExpressionByAndOr = a_sOut
        sDividersLine_out = sDividersLine

        Debug.Assert(UBound(a_sOut) >= 0)
        Debug.Assert(lCount < 99)
    End Function


    ''' <summary>
    ''' Returns the element at lIndex, or Nothing when the argument is not an array or lIndex is
    ''' past the MyUBound count; a negative index raises an error that the trap ignores, so Nothing
    ''' is returned.
    ''' </summary>
    Public Function GetArrayElement(ByVal a_vArray As Object, _
                                    ByVal lIndex As Integer)

        On Error Resume Next

        Dim lCount As Integer
        Dim vRetf As Object

        vRetf = Nothing

        If IsArray(a_vArray) Then
            lCount = MyUBound(a_vArray)
            If lCount >= lIndex Then
                vRetf = a_vArray(lIndex)
            End If
        End If

        GetArrayElement = vRetf
    End Function

    ''' <summary>
    ''' Counts elements that match sPattern with Like, for example {"Auto1","auto2","x"} with
    ''' "AUTO*" gives 2 when case is ignored; empty elements are never counted.
    ''' </summary>
    Public Function CountArrayItemsByPattern(ByVal vStringArray As Object, _
                                             ByVal sPattern As String, _
                                             Optional ByVal bMatchCase As Boolean = False, _
                                             Optional ByVal bTakeBeforeApostrophe As Boolean = False) As Integer

        On Error Resume Next

        Dim k As Integer
        Dim sItem As String
        Dim lCount As Integer
        Dim bMatches As Boolean

        For k = 0 To UBound(vStringArray)
            sItem = ""
            sItem = vStringArray(k)
            If sItem > "" Then

                If bTakeBeforeApostrophe Then
                    ' With bTakeBeforeApostrophe, only the BeforeSubstr result for the apostrophe
                    ' is matched against the pattern.
                    sItem = BeforeSubstr(sItem, "'")
                End If

                If bMatchCase Then
                    bMatches = (sItem Like sPattern)
                Else
                    bMatches = (LCase(sItem) Like LCase(sPattern))
                End If

                If bMatches Then
                    lCount = lCount + 1
                End If
            End If
        Next k

        CountArrayItemsByPattern = lCount
    End Function

    ''' <summary>
    ''' Elements are compared as numbers through late binding, so string elements such as "10" work;
    ''' an empty array returns -1.
    ''' </summary>
    Public Function GetArrayElementIndexWithMinNumber(ByVal a_sArray As Object, _
                                                      Optional ByVal bAndNotZero As Boolean = True) As Integer

        '---Purpose: Get index of array element with the min number in it
        '---            bAndNotZero is valid for a_sArray - a_iArray needs bAndNotZero = False

        On Error Resume Next

        Dim k As Integer
        Dim lMin As Integer
        Dim iIndexMin As Integer
        Dim bSet As Boolean

        iIndexMin = -1
        bSet = False
        If bAndNotZero Then
            For k = LBound(a_sArray) To UBound(a_sArray)
                If k = LBound(a_sArray) Then
                    lMin = a_sArray(k)
                    iIndexMin = k
                ElseIf (a_sArray(k) < lMin And a_sArray(k) > 0) Or (lMin = 0 And a_sArray(k) > 0) Then
                    lMin = a_sArray(k)
                    iIndexMin = k
                End If
            Next k
        Else
            For k = LBound(a_sArray) To UBound(a_sArray)
                If k = LBound(a_sArray) Then
                    lMin = a_sArray(k)
                    iIndexMin = k
                ElseIf a_sArray(k) < lMin Then
                    lMin = a_sArray(k)
                    iIndexMin = k
                End If
            Next k
        End If
        GetArrayElementIndexWithMinNumber = iIndexMin
    End Function

End Module
