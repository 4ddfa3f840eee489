' Helpers that search, filter, split and join string arrays, collections and delimited text.
' Collection lookups read one property from each item through CallByName, so any object exposing
' that property can be searched. Most routines run under On Error Resume Next, so a statement that
' fails is skipped and the routine goes on to the next one. The splitters scan with InStr starting
' just past the previous hit, grow their result arrays with ReDim Preserve, and stop their loops
' after a fixed number of passes. ReadExtendedProperty and WriteExtendedProperty work on any
' object that has a keyed ExtendedProperties dictionary.
Option Strict Off
Option Explicit On
Imports System
Imports System.Collections.Generic
Imports VB = Microsoft.VisualBasic
Imports GarvaNor.MSql

Public Module MArraysAndCollections

    'Returns true if at least one item exists in collection with given value
    '       for any given property
    Public Function ItemExists(ByRef oCollection As Collection, ByVal sPropValue As String, Optional ByVal sPropName As String = "Key") As Boolean
        On Error Resume Next
        Dim oItemLocal As Object
        ' The result is set to True first so that leaving from inside the loop returns True; only
        ' a loop that ends without a match reaches the False below.
        ItemExists = True
        For Each oItemLocal In oCollection
            ' The flag is reset for each item because, under Resume Next, a CallByName that fails
            ' skips the assignment below, and the item must then count as a non-match.
            Dim bMatch As Boolean = False
            ' Both sides are compared as strings, so the property value is converted with CStr
            ' before the test.
            bMatch = (CStr(CallByName(oItemLocal, sPropName, VbGet)) = sPropValue)
            If bMatch Then
                Exit Function
            End If 
        Next 
        ItemExists = False
        
    End Function

    Public Function RemoveItemsByPattern(ByRef oCollection As Object, ByVal sPattern As String, Optional ByVal sPropName As String = "ID") As Integer
        On Error Resume Next
        Dim lIndex As Integer
        Dim lItemsRemoved As Integer
        Dim oItemLocal As Object
        Dim sPropValue As String
        ' The loop runs backwards from Count - 1 to 0, so removing an item never shifts the index
        ' of an item still to be visited.
        For lIndex = oCollection.Count - 1 To 0 Step -1
            ' Both values are cleared before each read so that a failed read under Resume Next
            ' cannot leave the previous item's value in place and remove that item again.
            oItemLocal = Nothing
            sPropValue = ""
            oItemLocal = oCollection(lIndex)
            sPropValue = CallByName(oItemLocal, sPropName, VbGet)
            ' This is a VB Like test, so a pattern such as "A*" removes every item whose property
            ' starts with "A".
            If sPropValue Like sPattern Then
                ' The item is removed by passing the object itself, not its index.
                oCollection.Remove(oItemLocal)
                lItemsRemoved = lItemsRemoved + 1
            End If 
        Next 
        RemoveItemsByPattern = lItemsRemoved
        
    End Function

    Public Function GetItem(ByVal oCollection As Object, ByVal sPropValue As String, Optional ByVal sPropName As String = "Key") As Object
        On Error Resume Next
        Dim oItemLocal As Object
        For Each oItemLocal In oCollection
            Dim bMatch As Boolean = False
            ' Unlike ItemExists, there is no CStr here, so the comparison follows late-bound
            ' Option Strict Off rules.
            bMatch = (CallByName(oItemLocal, sPropName, VbGet) = sPropValue)
            If bMatch Then
                GetItem = oItemLocal
                Exit Function
            End If 
        Next 
        GetItem = Nothing
        
    End Function

    ''' <summary>
    ''' The object must have a ContainsKey member, as a dictionary does; a missing key gives ""
    ''' instead of an exception.
    ''' </summary>
    Function GetCollectionItem(ByVal oCollection As Object, ByVal sKey As String) As String
        If oCollection.ContainsKey(sKey) Then
            GetCollectionItem = oCollection(sKey)
        Else
            GetCollectionItem = ""
        End If
        
    End Function

    ''' <summary>
    ''' The test is a prefix match: with {"abc"}, "ab" returns True but "bc" returns False.
    ''' </summary>
    Public Function ArrayContainsStr(ByVal a_sAny() As String, ByVal sSubstring As String) As Boolean
        Dim i As Integer
        For i = 0 To UBound(a_sAny)
            If a_sAny(i).StartsWith(sSubstring) Then
                Return True
            End If 
        Next 
        Return False
        
    End Function

    Public Function ArrayContainsSubstr(ByVal a_sAny() As String, ByVal sSubstring As String) As Boolean
        Dim i As Integer
        For i = 0 To UBound(a_sAny)
            ' InStr returns a 1-based position, or 0 when the text is not found, so any position
            ' above 0 counts as a hit.
            If InStr(a_sAny(i), sSubstring) > 0 Then
                Return True
            End If 
        Next 
        Return False
        
    End Function

    Public Function MyUBound(ByVal vArray As Object) As Integer
        ' The elements are joined with the marker "<%x%>" and then split back apart. An array
        ' whose join is empty, such as {""}, gives -1. For {"a","b"}, the join is "a<%x%>b", which
        ' splits into 2 parts and gives 1.
        If Len(VB.Join(vArray, "<%x%>")) = 0 Then
            MyUBound = -1
        Else
            MyUBound = UBound(Split(VB.Join(vArray, "<%x%>"), "<%x%>"))
        End If 
        
    End Function

    Public Function ArrayIndexWithMaxNumber(ByVal a_iArray() As Integer) As Integer
        Dim i, iMaxValue, iIndexWithMaxValue As Integer
        For i = LBound(a_iArray) To UBound(a_iArray)
            ' The first element seeds the maximum and the index stays at 0. Only a strictly
            ' greater value moves the index, so ties keep the earliest position: {3,7,7} gives 1.
            If i = LBound(a_iArray) Then
                iMaxValue = a_iArray(i)
            ElseIf a_iArray(i) > iMaxValue Then
                iMaxValue = a_iArray(i)
                iIndexWithMaxValue = i
            End If 
        Next 
        ArrayIndexWithMaxNumber = iIndexWithMaxValue
        
    End Function

    ''' <summary>
    ''' Candidates are tried in the order given, and each one is checked against the whole
    ''' collection before the next is tried, so an earlier candidate wins even when a later one
    ''' matches an earlier element. The original element is returned, not its upper-cased form.
    ''' </summary>
    Public Function GetAnyElement(ByVal oCollection As Object, ByVal bExcludeSpecChars As Boolean, ByVal bMatchCase As Boolean, ByVal ParamArray a_sValues() As String) As String
        Dim i As Integer
        Dim oElement As Object
        Dim sValue As String
        Dim sElement As String
        If oCollection Is Nothing Then
            GetAnyElement = ""
            Exit Function
        End If 
        For i = 0 To UBound(a_sValues)
            sElement = a_sValues(i)
            For Each oElement In oCollection
                ' Each element is converted to a string for the test, so the elements must be
                ' convertible to String.
                sValue = oElement
                If Not bMatchCase Then
                    sValue = UCase(sValue)
                    sElement = UCase(sElement)
                End If 
                If sValue = sElement Then
                    GetAnyElement = oElement
                    Exit Function
                ElseIf bExcludeSpecChars Then
                    If RemoveSubstrs(sValue, True, ".", "\", "_", "-") = sElement Then
                        GetAnyElement = oElement
                        Exit Function
                    End If 
                End If 
            Next 
        Next 
        GetAnyElement = ""
        
    End Function

    Public Function GetArrayElementIndex(ByVal a_sArray() As String, ByVal sElement As String, Optional ByVal bMatchCase As Boolean = True, Optional ByVal bReverse As Boolean = False) As Integer
        Dim i As Integer
        ' -1 is returned when nothing matches. bReverse finds the last occurrence instead of the
        ' first: searching {"a","B","b"} for "b" without case gives 1 forward and 2 in reverse.
        GetArrayElementIndex = -1
        If Not bReverse Then
            For i = LBound(a_sArray) To UBound(a_sArray)
                If bMatchCase Then
                    If a_sArray(i) = sElement Then
                        GetArrayElementIndex = i
                        Exit Function
                    End If 
                Else
                    If LCase(a_sArray(i)) = LCase(sElement) Then
                        GetArrayElementIndex = i
                        Exit Function
                    End If 
                End If 
            Next 
        Else
            For i = UBound(a_sArray) To LBound(a_sArray) Step (-1)
                If bMatchCase Then
                    If a_sArray(i) = sElement Then
                        GetArrayElementIndex = i
                        Exit Function
                    End If 
                Else
                    If LCase(a_sArray(i)) = LCase(sElement) Then
                        GetArrayElementIndex = i
                        Exit Function
                    End If 
                End If 
            Next 
        End If 
        
    End Function

    Public Function GetUniqueItems(ByVal sLine As String, Optional ByVal sDelim As String = ";") As String
        On Error Resume Next
        Dim a_sItems() As String
        Dim i As Integer
        GetUniqueItems = ""
        ' An empty delimiter is first resolved with GetDelim, which is given ";".
        If sDelim = "" Then
            sDelim = GetDelim(sLine, ";")
        End If 
        a_sItems = Split(sLine, sDelim)
        For i = 0 To UBound(a_sItems)
            ' The result so far is wrapped in delimiters on both sides and tested for delimiter +
            ' item + delimiter, so only whole items match. Trace of "a;ab;a": ";;" has no ";a;",
            ' so the result becomes "a"; ";a;" has no ";ab;", so it becomes "a;ab"; ";a;ab;" does
            ' contain ";a;", so the last "a" is dropped.
            If Not (sDelim & GetUniqueItems & sDelim) Like "*" & sDelim & a_sItems(i) & sDelim & "*" Then
                ' The delimiter is added only when the result is already non-empty, which keeps a
                ' leading delimiter out of the output.
                GetUniqueItems = IIf(GetUniqueItems > "", GetUniqueItems & sDelim, "") & a_sItems(i)
            End If 
        Next 
        
    End Function

    Public Function ReadExtendedProperty(ByVal oObjectWithCol As Object, ByVal sKey As String, Optional ByVal bToBool As Boolean = False) As String
        ' A missing object or a missing key both give "".
        If oObjectWithCol Is Nothing Then
            ReadExtendedProperty = ""
            Exit Function
        End If 
        ReadExtendedProperty = ""
        If oObjectWithCol.ExtendedProperties.ContainsKey(sKey) Then
            ReadExtendedProperty = oObjectWithCol.ExtendedProperties(sKey)
        End If 
        ' With bToBool, the value goes through CBoolPS and comes back stored as a String, because
        ' that is the return type.
        If bToBool Then
            ReadExtendedProperty = CBoolPS(ReadExtendedProperty)
        End If 
        
    End Function

    Public Sub WriteExtendedProperty(ByVal oObjectWithCol As Object, ByVal sKey As String, ByVal sValue As String, Optional ByVal bOnlyIfNotEmpty As Boolean = False)
        ' A "Format" value that matches "### *" (three digits, a space, then anything) is blanked
        ' before it is stored.
        If sKey = "Format" AndAlso sValue Like "### *" Then
            Debug.Assert(True)
            sValue = ""
        End If 
        If oObjectWithCol Is Nothing Then
            Return
        ElseIf sValue = "KeyField" Then
            Debug.Assert(True)
        End If 
        ' With bOnlyIfNotEmpty, an empty value is not written at all, and that includes a Format
        ' value blanked above.
        If bOnlyIfNotEmpty Then
            If sValue = "" Then
                Exit Sub
            End If 
        End If 
        ' An existing key is overwritten and a new key is added, so Add is never called for a key
        ' that is already present.
        If oObjectWithCol.ExtendedProperties.ContainsKey(sKey) Then
            oObjectWithCol.ExtendedProperties(sKey) = sValue
        Else
            oObjectWithCol.ExtendedProperties.Add(sKey, sValue)
        End If 
        
    End Sub

    ''' <summary>
    ''' Pieces are copied into a_sOut in order. Output slots beyond the number of pieces keep their
    ''' old values. The copies reach the caller only when the caller passes an actual String array
    ''' to the ParamArray.
    ''' </summary>
    Public Sub MySplit(ByVal sString As String, ByVal sDelim As String, ByVal ParamArray a_sOut() As String)
        On Error Resume Next
        Dim i As Integer
        Dim a_sTmp() As String
        a_sTmp = Split(sString, sDelim)
        For i = 0 To UBound(a_sOut)
            If Not UBound(a_sTmp) < i Then
                a_sOut(i) = a_sTmp(i)
            End If 
        Next 
        
    End Sub

    Public Function MySplitEx(ByVal sString As String, ByVal sDelim As String, Optional ByVal bReplaceContentInQuotes As Boolean = True, Optional ByVal bReplaceContentInParenthesis As Boolean = False, Optional ByVal sQuote As String = "'", Optional ByVal sXxxLine As String = "") As String()
        On Error Resume Next
        Dim a_sItems() As String
        Dim lPos, lCount, lLastPos As Integer
        Dim sNewValue As String
        Dim a_sIndexes() As String
        Dim sIndexes As String
        sIndexes = ""
        ' A caller can supply an already-masked sXxxLine, in which case the masking below is
        ' skipped.
        If sXxxLine > "" Then
            Debug.Assert(True)
        Else
            ' Delimiters are searched for in a masked copy, where content in quotes or parentheses
            ' has been replaced with "X" characters, so delimiters inside that content are not
            ' found. The positions are then used to cut the original sString, so the two strings
            ' must line up character for character.
            sXxxLine = sString
            If bReplaceContentInParenthesis Then
                sXxxLine = ReplaceContentInParenthesesWithChars(sXxxLine, False, "X")
            End If 
            If bReplaceContentInQuotes Then
                sXxxLine = ReplaceContentInQuotesWithChars(sXxxLine, True, sQuote, "X", False)
            End If 
        End If 
        
        lLastPos = -1
        lCount = 0
        ' This loop collects the 1-based delimiter positions as a ";"-separated list and ends the
        ' list with Len of the line. It stops after 1000 passes.
        Do 
            lPos = InStr(lPos + 1, sXxxLine, sDelim)
            If lPos > 0 Then
                sIndexes = IIf(sIndexes > "", sIndexes & ";", "") & lPos
            Else
                lPos = Len(sXxxLine)
                sIndexes = IIf(sIndexes > "", sIndexes & ";", "") & lPos
                Exit Do 
            End If 
            lCount = lCount + 1
        Loop While lCount <= 999
        
        ' Trace of "a,b,c" with ",": the positions are 2;4;5. The first piece is Left(1) = "a",
        ' the middle piece is MyMid from 3 up to 3 = "b", and the last piece is Mid(5) = "c".
        ' Every piece is trimmed.
        a_sIndexes = Split(sIndexes, ";")
        For lCount = 0 To UBound(a_sIndexes)
            lPos = a_sIndexes(lCount)
            If lCount = 0 Then
                ' With no delimiter, the only entry is the string length, so Left returns the
                ' whole string.
                If UBound(a_sIndexes) = 0 Then
                    sNewValue = Left(sString, lPos)
                Else
                    sNewValue = Left(sString, lPos - 1)
                End If 
            ElseIf lCount = UBound(a_sIndexes) Then
                sNewValue = Mid(sString, a_sIndexes(lCount - 1) + 1)
            Else
                sNewValue = MyMid(sString, a_sIndexes(lCount - 1) + 1, Val(a_sIndexes(lCount) - 1), False)
            End If 
            lLastPos = lLastPos + 1
            ReDim Preserve a_sItems(lLastPos)
            a_sItems(lLastPos) = Trim(sNewValue)
        Next 
        MySplitEx = a_sItems
        Debug.Assert(lCount < 999)
        
    End Function

    Public Function MySplitSqlCommands(ByVal sSqls As String, Optional ByVal sDelim As String = ";") As String()
        On Error Resume Next
        Dim a_sSqls() As String
        Dim iPrevEnd As Integer
        Dim sSqlCommand, sNextCommand As String
        Dim iPotentialNextCommandStart As Integer
        ' The array starts with no elements, so input where no command is accepted returns an
        ' empty array.
        ReDim a_sSqls(-1)
        If sSqls = "" Then
            a_sSqls = Split("", sDelim)
            MySplitSqlCommands = a_sSqls
            Exit Function
        End If 
        sSqls = MyTrim(sSqls, "")
        iPrevEnd = -1
        iPotentialNextCommandStart = 0
        Do 
            ' The text is split at a delimiter only when IsSqlCommand accepts the text after it. A
            ' delimiter that fails that test is passed over and the search goes on further into
            ' the same text.
            iPotentialNextCommandStart = InStr(iPotentialNextCommandStart + 1, sSqls, sDelim)
            If iPotentialNextCommandStart > 0 Then
                sSqlCommand = MyTrim(Left(sSqls, iPotentialNextCommandStart - 1), "")
                sNextCommand = MyTrim(Mid(sSqls, iPotentialNextCommandStart + 1), "")
                If IsSqlCommand(sNextCommand, True, "") Then
                    iPrevEnd = iPrevEnd + 1
                    ReDim Preserve a_sSqls(iPrevEnd)
                    a_sSqls(iPrevEnd) = sSqlCommand
                    ' After a split, the rest of the text becomes the new input and the search
                    ' starts again at position 0.
                    sSqls = MyTrim(Mid(sSqls, iPotentialNextCommandStart + 1), "")
                    iPotentialNextCommandStart = 0
                End If 
            Else
                ' The last remaining text is added only if IsSqlCommand accepts it.
                If IsSqlCommand(sSqls, True, "") Then
                    iPrevEnd = iPrevEnd + 1
                    ReDim Preserve a_sSqls(iPrevEnd)
                    a_sSqls(iPrevEnd) = sSqls
                    sSqls = ""
                End If 
                Exit Do 
            End If 
        Loop
        MySplitSqlCommands = a_sSqls
        
    End Function

    Public Function MyJoin(ByVal a_sSourceArray() As String, ByVal sDelim As String, Optional ByVal iIgnoreArrayIndex As Integer = -1) As Object
        On Error Resume Next
        Dim bIncludeIt As Boolean
        Dim i As Integer
        Dim sResultString As String = ""
        For i = LBound(a_sSourceArray) To UBound(a_sSourceArray)
            bIncludeIt = False
            ' When an index is to be ignored, that index is skipped and the other elements are
            ' tested untrimmed against "". Otherwise, elements that are blank after Trim are
            ' dropped: {"a"," ","b"} with "," gives "a,b".
            If iIgnoreArrayIndex > -1 Then
                If Not i = iIgnoreArrayIndex Then
                    bIncludeIt = a_sSourceArray(i) > ""
                End If 
            Else
                bIncludeIt = Trim(a_sSourceArray(i)) > ""
            End If 
            If bIncludeIt Then
                sResultString = sResultString & IIf(sResultString > "", sDelim, "") & Trim(a_sSourceArray(i))
            End If 
        Next 
        Return sResultString
        
    End Function

    Public Function GetArrayElementByPattern(ByVal a_sArray() As String, ByVal sPattern As String, Optional ByVal bMatchCase As Boolean = False, Optional ByRef iElementIndex_out As Integer = -1) As String
        On Error Resume Next
        Dim i As Integer
        ' When no element matches the pattern through Likes, the result is "" and the out index is
        ' -1.
        iElementIndex_out = -1
        Dim sElement As String = ""
        For i = LBound(a_sArray) To UBound(a_sArray)
            If Likes(a_sArray(i), sPattern, bMatchCase) Then
                iElementIndex_out = i
                sElement = a_sArray(i)
                Exit For
            End If 
        Next 
        Return sElement
        
    End Function

    Public Function MySplitExpressionByAndOr(ByVal sExpression As String, Optional ByRef sDividersLine_out As String = "") As String()
        On Error Resume Next
        sDividersLine_out = ""
        Dim x, iStart, iCheckLen As Integer
        Dim sDivider As String
        Dim sDividersLine As String = ""
        Dim a_sOut() As String
        ReDim a_sOut(0)
        If Trim(sExpression) = "" Then
            ReDim a_sOut(0)
            a_sOut(0) = ""
            MySplitExpressionByAndOr = a_sOut
            Exit Function
        End If
        
        iStart = 0
        iCheckLen = -1
        Dim sTmp As String = sExpression
        For x = 0 To 99
            ' GetNearestSubstrIn gives the position of the nearer of " AND " and " OR ", or 0 when
            ' neither is found. The text before that point becomes a piece.
            iStart = GetNearestSubstrIn(sTmp, False, " AND ", " OR ")
            If iStart > 0 Then
                Dim sBefore As String = MyTrim(Left(sTmp, iStart - 1), "")
                Dim sAfter As String = MyTrim(Mid(sTmp, iStart + 1), "")
                ' The remainder starts at the keyword itself, so its first three characters,
                ' trimmed, are "AND" or "OR". The dividers are collected as a "|"-separated line
                ' such as "AND|OR".
                sDivider = Trim(Left(sAfter, 3))
                sDividersLine = IIf(sDividersLine > "", sDividersLine & "|", "") & sDivider
                iCheckLen = iCheckLen + 1
                ReDim Preserve a_sOut(iCheckLen)
                a_sOut(iCheckLen) = sBefore
                ' The kept remainder begins with the keyword, which has no space before it, so the
                ' same divider is not found again on the next pass.
                sTmp = MyTrim(Mid(sTmp, iStart + 1), "")
            Else
                ' When no divider is left, the remainder becomes the last piece. The loop allows
                ' at most 100 passes.
                iCheckLen = iCheckLen + 1
                ReDim Preserve a_sOut(iCheckLen)
                a_sOut(iCheckLen) = sTmp
                Exit For
            End If 
        Next 
        
        MySplitExpressionByAndOr = a_sOut
        sDividersLine_out = sDividersLine
        Debug.Assert(UBound(a_sOut) >= 0)
        Debug.Assert(x < 99)
        
    End Function

    Public Function ArrayContainsValue(ByVal a_sArray() As String, ByVal sValue As String) As Boolean
        ' The search is case-sensitive and runs forward, because GetArrayElementIndex is called
        ' with its default options.
        Return GetArrayElementIndex(a_sArray, sValue) > -1
        
    End Function

    Public Function SplitExpressionByAndOr(ByVal sExpression As String, Optional ByRef sDividersLine_out As String = "") As String()
        On Error Resume Next
        sDividersLine_out = ""
        Dim x, lStart, iCheckLen As Integer
        Dim sDivider, sDividersLine As String
        Dim a_sOut() As String
        Dim sTemp, sRange As String
        If Trim(sExpression) = "" Then
            ReDim a_sOut(0)
            a_sOut(0) = ""
            SplitExpressionByAndOr = a_sOut
            Exit Function
        End If
        
        lStart = 0
        iCheckLen = -1
        sTemp = sExpression
        For x = 0 To 99
            ' In "x BETWEEN 1 AND 5 OR y=2", the nearest match is the " AND " inside the range.
            ' The last " BETWEEN " before it lies after the last " AND ", so the search resumes
            ' and splits at " OR " instead. The position tests below are not case-sensitive.
            lStart = GetNearestSubstrIn(sTemp, False, " AND ", " OR ")
            ' The "AND" that follows a BETWEEN is not a divider, so the next one after it is taken.
            If lStart > 0 AndAlso UCase(Mid(sTemp, lStart, 5)) = " AND " AndAlso InStrRev(Left(sTemp, lStart), " BETWEEN ", -1, vbTextCompare) > InStrRev(Left(sTemp, lStart), " AND ", -1, vbTextCompare) Then lStart = GetNearestSubstrInEx(sTemp, False, lStart + 1, " AND ", " OR ")
            If lStart > 0 Then
                sRange = MyTrim(Left(sTemp, lStart - 1), "")
                sDivider = Trim(Left(MyTrim(Mid(sTemp, lStart + 1), ""), 3))
                sDividersLine = IIf(sDividersLine > "", sDividersLine & "|", "") & sDivider
                iCheckLen = iCheckLen + 1
                ReDim Preserve a_sOut(iCheckLen)
                a_sOut(iCheckLen) = sRange
                sTemp = MyTrim(Mid(sTemp, lStart + 1), "")
            Else
                iCheckLen = iCheckLen + 1
                ReDim Preserve a_sOut(iCheckLen)
                a_sOut(iCheckLen) = sTemp
                Exit For
            End If 
        Next 
        
        SplitExpressionByAndOr = a_sOut
        sDividersLine_out = sDividersLine
        Debug.Assert(UBound(a_sOut) >= 0)
        Debug.Assert(x < 99)
        
    End Function

    Public Function GetArrayElement(ByVal a_vArray As Object, ByVal lIndex As Integer) As Object
        On Error Resume Next
        Dim i As Integer
        Dim oItemLocal As Object = Nothing
        ' Anything that is not an array, or an index above the upper bound from MyUBound, returns
        ' Nothing. Under Resume Next, a read that fails also leaves Nothing.
        If IsArray(a_vArray) Then
            i = MyUBound(a_vArray)
            If Not i < lIndex Then
                oItemLocal = a_vArray(lIndex)
            End If 
        End If 
        Return oItemLocal
        
    End Function

    Public Function CountArrayItemsByPattern(ByVal vStringArray As Object, ByVal sPattern As String, Optional ByVal bMatchCase As Boolean = False, Optional ByVal bTakeBeforeApostrophe As Boolean = False) As Integer
        On Error Resume Next
        Dim bMatched As Boolean
        Dim i As Integer
        Dim sTest As String
        For i = 0 To UBound(vStringArray)
            sTest = ""
            sTest = vStringArray(i)
            ' Empty elements are never counted.
            If sTest > "" Then
                ' With bTakeBeforeApostrophe, only the part that BeforeSubstr returns for "'" is
                ' tested.
                If bTakeBeforeApostrophe Then
                    sTest = BeforeSubstr(sTest, "'", False, 1, True, True, False, 0)
                End If 
                If bMatchCase Then
                    bMatched = sTest Like sPattern
                Else
                    ' Matching that ignores case lowercases both the element and the pattern
                    ' before the Like test.
                    bMatched = LCase(sTest) Like LCase(sPattern)
                End If 
                If bMatched Then
                    CountArrayItemsByPattern = CountArrayItemsByPattern + 1
                End If 
            End If 
        Next 
        
    End Function

    Public Function GetArrayElementIndexWithMinNumber(ByVal a_sArray As Object, Optional ByVal bAndNotZero As Boolean = True) As Integer
        On Error Resume Next
        Dim i As Integer
        Dim iMinValue As Integer
        Dim iIndexWithMinValue As Integer = -1
        Dim bBelowZero As Boolean = False
        ' In this mode the first element seeds the minimum, and later elements must be greater
        ' than 0 to replace it. A positive value also replaces a seed of 0: {0,4,2} gives 0, then
        ' 4 at index 1, then 2 at index 2, so the result is 2. An empty array skips the loop and
        ' returns -1.
        If bAndNotZero Then
            For i = LBound(a_sArray) To UBound(a_sArray)
                If i = LBound(a_sArray) Then
                    iMinValue = a_sArray(i)
                    iIndexWithMinValue = i
                ElseIf (a_sArray(i) < iMinValue And a_sArray(i) > 0) Or (iMinValue = 0 And a_sArray(i) > 0) Then
                    iMinValue = a_sArray(i)
                    iIndexWithMinValue = i
                End If 
            Next 
        Else
            For i = LBound(a_sArray) To UBound(a_sArray)
                If i = LBound(a_sArray) Then
                    iMinValue = a_sArray(i)
                    iIndexWithMinValue = i
                ElseIf a_sArray(i) < iMinValue Then
                    iMinValue = a_sArray(i)
                    iIndexWithMinValue = i
                End If 
            Next 
        End If 
        Return iIndexWithMinValue
        
    End Function

End Module
