Partial Public Module MVBScript
  ''' <summary>
  ''' Rewrites sLine by replacing each occurrence of sConcatExp with sVariableValue, one occurrence
  ''' per pass, and returns the rewritten line; bWas_out reports whether anything was replaced.
  ''' </summary>
  Private Function ReplaceConcatVariableWithValue(ByVal sLine As String, ByVal sConcatExp As String, ByVal sVariableValue As String, Optional ByRef bWas_out As Boolean = False) As String

    Const c_pageThis As String = "MFileSystem.ReplaceConcatVariableWithValue"
    Dim p_bDebug As Boolean = True
    ' Any failing helper call is skipped and execution continues with the next statement.
    On Error Resume Next
    ' Because the flag is cleared on entry, a caller passing its own flag sees only whether this
    ' call replaced something.
    bWas_out = False
    Dim pos As Integer
    Dim p_bConcatIsSurrounded As Boolean
    Dim p_bContextAfterConcatExpIsSurrounded As Boolean
    Dim p_bContextAreSurroundedIsSqlCommand As Boolean
    Dim p_bValueIsSurrounded As Boolean
    Dim p_bValueShouldBeSurrounded As Boolean
    Dim posConcat As Integer
    Dim p_sAfterConcat As String
    Dim p_sBeforeConcat As String
    Dim p_sSurroundConcat As String
    Dim p_sFoundTable As String
    Dim p_sFoundField As String
    Dim p_sTestLine As String
    p_sSurroundConcat = ""
    p_sTestLine = sLine
    pos = 0
    ' Each pass restores the original value, because the date and quote handling below alters
    ' sVariableValue for the current match only.
    Dim p_sOriginalValue As String = sVariableValue
    Do
      ' The search always restarts at the beginning of the rewritten line, so a value that itself
      ' contains sConcatExp is matched again; the counter caps this at 1000 passes.
      If Contains(p_sTestLine, sConcatExp, , posConcat) Then
        sVariableValue = p_sOriginalValue
        p_sBeforeConcat = ""
        p_sAfterConcat = ""
        p_bValueShouldBeSurrounded = False
        p_bConcatIsSurrounded = False
        p_bContextAreSurroundedIsSqlCommand = False
        p_bValueIsSurrounded = False
        ' For example, the line "A='" & v & "'" with expression " & v & " gives posConcat 5,
        ' before "A=' and after '"; with value 7 the result is "A='7'".
        p_sBeforeConcat = Left(p_sTestLine, posConcat - 1)
        p_sAfterConcat = Mid(p_sTestLine, posConcat + Len(sConcatExp))
        If EndsWith(p_sBeforeConcat, "#") And StartsWith(p_sAfterConcat, "#") Then
          p_bConcatIsSurrounded = True
          If MyIsDate(sVariableValue) Then
            ' Inside hash signs a date value loses its own quotes or hashes and is reformatted
            ' with AbsDateFormat.
            sVariableValue = AbsDateFormat(RemoveSurround(sVariableValue, , "'", "#"))
          End If
        ElseIf EndsWith(p_sBeforeConcat, "'") And StartsWith(p_sAfterConcat, "'") Then
          p_bConcatIsSurrounded = True
          If MyIsDate(sVariableValue) Then
            If sVariableValue Like "########" And p_bDebug Then
              Debug.Assert(True)
            ElseIf sVariableValue Like "?####-##-##?" And Left(sVariableValue, 1) = "#" Then
              Debug.Assert(True)
              sVariableValue = RemoveSurround(sVariableValue, , "'", "#")
            Else
              Debug.Assert(Not IsSurrounded(sVariableValue) Or Day(Now) = 4)
            End If
          End If
        End If
        If p_bConcatIsSurrounded Then
          Debug.Assert(True)
        Else
          ' Without surrounding text in the line, IsSurrounded returns the value's own surround
          ' character; single-quoted non-dates and double-quoted values are stripped, while
          ' hash-surrounded values keep their hashes.
          p_bValueShouldBeSurrounded = IsSurrounded(sVariableValue, p_sSurroundConcat, , True)
          If p_bValueShouldBeSurrounded Then
            Debug.Assert(Day(Now) = 24)
            If p_sSurroundConcat = "'" Then
              If IsDate(sVariableValue) Then
                p_bValueIsSurrounded = False
              Else
                p_bValueIsSurrounded = True
              End If
            ElseIf p_sSurroundConcat = """" Then
              p_bValueIsSurrounded = True
            ElseIf p_sSurroundConcat = "#" Then
              p_bContextAreSurroundedIsSqlCommand = IsSqlCommand(p_sBeforeConcat, True)
              If p_bContextAreSurroundedIsSqlCommand Then
                If IsDate(RemoveSurround(sVariableValue)) Then
                  p_bValueIsSurrounded = False
                End If
              End If
            End If
            If p_bValueIsSurrounded Then
              sVariableValue = RemoveSurround(sVariableValue)
            End If
          End If
        End If
        ' An empty value becomes NULL after "UPDATE ... SET field =" or after a trailing "/"
        ' operand followed by ")".
        If sVariableValue = "" Then
          If Trim(UCase(p_sBeforeConcat)) Like "*UPDATE * SET *=" Then
            p_sFoundField = GetEndingFieldInExp(Trim(RemoveEndSubstr(Trim(p_sBeforeConcat), "=")))
            p_sFoundTable = GetStartingDbTableInExp(AfterSubstr(p_sBeforeConcat, "UPDATE "))
            sVariableValue = "NULL"
          ElseIf LikesAny(Trim(p_sBeforeConcat), True, "*# /", "*#/", "*? /", "*?/") Then
            If StartsWith(p_sAfterConcat, ")") Then
              Debug.Assert(Day(Now) = 14)
              sVariableValue = "NULL"
            End If
          End If
        End If
        p_sTestLine = p_sBeforeConcat & sVariableValue & p_sAfterConcat
        If UCase(sVariableValue) = "NULL" Then
          ' Text compare also turns 'null' or 'Null' into a bare NULL.
          p_sTestLine = Replace(p_sTestLine, "'NULL'", "NULL", , , CompareMethod.Text)
        End If
        bWas_out = True
      Else
        Exit Do
      End If
      pos = pos + 1
    Loop While pos <= 999

    ReplaceConcatVariableWithValue = p_sTestLine

  End Function
End Module
