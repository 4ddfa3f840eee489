' Stand-in for the MSScriptControl.ScriptControl COM component, which can't be had here.
' CreateObject("ScriptControl") makes it through its ProgId. Eval reads one VBScript expression:
' numbers, "strings", #dates#, the vb... constants (read by reflection from
' Microsoft.VisualBasic.Constants), True/False/Empty/Null/Nothing, calls of the VB runtime's
' functions, and the operators, which are worked by the VB runtime's own Operators class.
<System.Runtime.InteropServices.ProgId("ScriptControl")>
Public Class ScriptControl

    Public Property Language As String = "VBScript"
    ''' <summary>
    ''' Stored but never read here, unlike the COM control, where True stops scripts from creating
    ''' objects that are not marked safe for scripting.
    ''' </summary>
    Public Property UseSafeSubset As Boolean

    Private m_sText As String
    Private m_iPos As Integer

    ' Operators by level, lowest binding first; level 5 is Not, level 12 unary minus.
    Private Shared ReadOnly s_aLevels()() As String = {
        New String() {"IMP"}, New String() {"EQV"}, New String() {"XOR"}, New String() {"OR"}, New String() {"AND"},
        New String() {}, New String() {"<=", ">=", "<>", "=", "<", ">"}, New String() {"&"}, New String() {"+", "-"},
        New String() {"MOD"}, New String() {"\"}, New String() {"*", "/"}, New String() {}, New String() {"^"}}

    ' Modules of the VB runtime (and System.Math) whose public functions a script can call.
    Private Shared ReadOnly s_aModules() As Type = {GetType(Strings), GetType(Conversion), GetType(DateAndTime),
        GetType(Information), GetType(Interaction), GetType(VBMath), GetType(Financial), GetType(Math)}

    ''' <summary>
    ''' Eval is the stub's only way in: the COM control's AddCode, ExecuteStatement, Run and
    ''' AddObject are absent, and the Is operator is not parsed, so "a Is b" raises 1025 where
    ''' VBScript compares the two references.
    ''' </summary>
    Public Function Eval(ByVal Expression As String) As Object
        m_sText = Expression : m_iPos = 0
        Dim oValue As Object = ParseLevel(0)
        SkipSpaces()
        If m_iPos < m_sText.Length Then Err.Raise(1025, "ScriptControl", "Expected end of statement")
        Return oValue
    End Function

    Private Function ParseLevel(ByVal iLevel As Integer) As Object
        If iLevel = 5 Then
            If TakeWord("NOT") Then Return CompilerServices.Operators.NotObject(ParseLevel(5))
            Return ParseLevel(6)
        ElseIf iLevel = 12 Then
            If Take("-") Then Return CompilerServices.Operators.NegateObject(ParseLevel(12))
            If Take("+") Then Return CompilerServices.Operators.PlusObject(ParseLevel(12))
            Return ParseLevel(13)
        ElseIf iLevel > 13 Then
            Return ParsePrimary()
        End If
        Dim oLeft As Object = ParseLevel(iLevel + 1)
        Do
            Dim sOp As String = Nothing
            For Each s As String In s_aLevels(iLevel)
                If If(Char.IsLetter(s(0)), TakeWord(s), Take(s)) Then sOp = s : Exit For
            Next
            If sOp Is Nothing Then Return oLeft
            oLeft = Apply(sOp, oLeft, ParseLevel(iLevel + 1))
        Loop
    End Function

    Private Shared Function Apply(ByVal sOp As String, ByVal a As Object, ByVal b As Object) As Object
        Select Case sOp
            Case "IMP" : Return CompilerServices.Operators.OrObject(CompilerServices.Operators.NotObject(a), b)
            Case "EQV" : Return CompilerServices.Operators.NotObject(CompilerServices.Operators.XorObject(a, b))
            Case "XOR" : Return CompilerServices.Operators.XorObject(a, b)
            Case "OR" : Return CompilerServices.Operators.OrObject(a, b)
            Case "AND" : Return CompilerServices.Operators.AndObject(a, b)
            Case "<=" : Return CompilerServices.Operators.CompareObjectLessEqual(a, b, False)
            Case ">=" : Return CompilerServices.Operators.CompareObjectGreaterEqual(a, b, False)
            Case "<>" : Return CompilerServices.Operators.CompareObjectNotEqual(a, b, False)
            Case "=" : Return CompilerServices.Operators.CompareObjectEqual(a, b, False)
            Case "<" : Return CompilerServices.Operators.CompareObjectLess(a, b, False)
            Case ">" : Return CompilerServices.Operators.CompareObjectGreater(a, b, False)
            Case "&" : Return CompilerServices.Operators.ConcatenateObject(a, b)
            Case "+" : Return CompilerServices.Operators.AddObject(a, b)
            Case "-" : Return CompilerServices.Operators.SubtractObject(a, b)
            Case "MOD" : Return CompilerServices.Operators.ModObject(a, b)
            Case "\" : Return CompilerServices.Operators.IntDivideObject(a, b)
            Case "*" : Return CompilerServices.Operators.MultiplyObject(a, b)
            Case "/" : Return CompilerServices.Operators.DivideObject(a, b)
            Case Else : Return CompilerServices.Operators.ExponentObject(a, b)
        End Select
    End Function

    Private Function ParsePrimary() As Object
        SkipSpaces()
        If m_iPos >= m_sText.Length Then Err.Raise(1002, "ScriptControl", "Syntax error")
        Dim c As Char = m_sText(m_iPos)
        Dim iStart As Integer = m_iPos
        If Take("(") Then
            Dim oInner As Object = ParseLevel(0)
            If Not Take(")") Then Err.Raise(1006, "ScriptControl", "Expected ')'")
            Return oInner
        ElseIf c = """"c Then
            Dim sb As New System.Text.StringBuilder()
            Do
                m_iPos += 1
                If m_iPos >= m_sText.Length Then Err.Raise(1033, "ScriptControl", "Unterminated string constant")
                If m_sText(m_iPos) = """"c Then
                    If m_iPos + 1 < m_sText.Length AndAlso m_sText(m_iPos + 1) = """"c Then m_iPos += 1 Else Exit Do
                End If
                sb.Append(m_sText(m_iPos))
            Loop
            m_iPos += 1
            Return sb.ToString()
        ElseIf c = "#"c Then
            Dim iEnd As Integer = m_sText.IndexOf("#"c, m_iPos + 1)
            If iEnd < 0 Then Err.Raise(1002, "ScriptControl", "Syntax error")
            m_iPos = iEnd + 1
            Return Date.Parse(m_sText.Substring(iStart + 1, iEnd - iStart - 1), Globalization.CultureInfo.InvariantCulture)
        ElseIf Char.IsDigit(c) OrElse c = "."c OrElse (c = "&"c AndAlso m_iPos + 1 < m_sText.Length AndAlso Char.ToUpper(m_sText(m_iPos + 1)) = "H"c) Then
            If c = "&"c Then m_iPos += 2
            Do While m_iPos < m_sText.Length AndAlso If(c = "&"c, Uri.IsHexDigit(m_sText(m_iPos)), Char.IsDigit(m_sText(m_iPos)) OrElse
                m_sText(m_iPos) = "."c OrElse Char.ToUpper(m_sText(m_iPos)) = "E"c OrElse
                ((m_sText(m_iPos) = "-"c OrElse m_sText(m_iPos) = "+"c) AndAlso Char.ToUpper(m_sText(m_iPos - 1)) = "E"c))
                m_iPos += 1
            Loop
            Dim oNumber As Object = Conversion.Val(m_sText.Substring(iStart, m_iPos - iStart))
            ' Any whole value becomes Integer, so 2.0 and 1E3 give 2 and 1000, where VBScript
            ' keeps a literal with a point or an exponent as Double.
            If CDbl(oNumber) = Math.Floor(CDbl(oNumber)) AndAlso Math.Abs(CDbl(oNumber)) <= Integer.MaxValue Then Return CInt(oNumber)
            Return oNumber
        ElseIf Char.IsLetter(c) OrElse c = "_"c Then
            Do While m_iPos < m_sText.Length AndAlso (Char.IsLetterOrDigit(m_sText(m_iPos)) OrElse m_sText(m_iPos) = "_"c)
                m_iPos += 1
            Loop
            Dim sName As String = m_sText.Substring(iStart, m_iPos - iStart)
            Dim aArgs As New List(Of Object)
            Dim bCall As Boolean = Take("(")
            If bCall AndAlso Not Take(")") Then
                Do
                    aArgs.Add(ParseLevel(0))
                Loop While Take(",")
                If Not Take(")") Then Err.Raise(1006, "ScriptControl", "Expected ')'")
            End If
            Return NameValue(sName, aArgs.ToArray(), bCall)
        End If
        Err.Raise(1002, "ScriptControl", "Syntax error")
        Return Nothing
    End Function

    ' A constant, a keyword value or a function of the VB runtime; any other name is an
    ' undeclared variable, which VBScript reads as Empty.
    Private Shared Function NameValue(ByVal sName As String, ByVal aArgs() As Object, ByVal bCall As Boolean) As Object
        Select Case UCase(sName)
            Case "TRUE" : Return True
            Case "FALSE" : Return False
            Case "EMPTY", "NOTHING" : Return Nothing
            Case "NULL" : Return DBNull.Value
            Case "SQR" : sName = "Sqrt"
            Case "ATN" : sName = "Atan"
            Case "SGN" : sName = "Sign"
            Case "CBOOL", "CBYTE", "CDATE", "CDBL", "CINT", "CLNG", "CSNG", "CSTR", "CCUR"
                Dim sTarget As String = Mid(sName, 2)
                Select Case UCase(sTarget)
                    Case "BOOL" : sTarget = "Boolean"
                    Case "DBL" : sTarget = "Double"
                    Case "INT" : sTarget = "Integer"
                    Case "LNG" : sTarget = "Long"
                    Case "SNG" : sTarget = "Single"
                    Case "STR" : sTarget = "String"
                    Case "CUR" : sTarget = "Decimal"
                End Select
                Return CompilerServices.NewLateBinding.LateGet(Nothing, GetType(CompilerServices.Conversions), "To" & sTarget, aArgs, Nothing, Nothing, Nothing)
        End Select
        If Not bCall Then
            Dim oField As Reflection.FieldInfo = GetType(Constants).GetField(sName, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.IgnoreCase)
            If oField IsNot Nothing Then
                Dim oConst As Object = oField.GetValue(Nothing)
                If TypeOf oConst Is [Enum] Then oConst = Convert.ChangeType(oConst, [Enum].GetUnderlyingType(oConst.GetType()))
                Return oConst
            End If
        End If
        ' Every public member of these types can be called, Math.Max and Strings.StrDup included,
        ' though VBScript has neither; no member is named Date or Time, so those read as Empty
        ' rather than VBScript's current date and time.
        For Each oModule As Type In s_aModules
            If oModule.GetMember(sName, Reflection.MemberTypes.Method Or Reflection.MemberTypes.Property, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.IgnoreCase).Length > 0 Then
                Dim oResult As Object = CompilerServices.NewLateBinding.LateGet(Nothing, oModule, sName, aArgs, Nothing, Nothing, Nothing)
                If TypeOf oResult Is [Enum] Then oResult = Convert.ChangeType(oResult, [Enum].GetUnderlyingType(oResult.GetType()))
                Return oResult
            End If
        Next
        If bCall Then Err.Raise(13, "ScriptControl", "Type mismatch: '" & sName & "'")
        Return Nothing
    End Function

    Private Sub SkipSpaces()
        Do While m_iPos < m_sText.Length AndAlso Char.IsWhiteSpace(m_sText(m_iPos))
            m_iPos += 1
        Loop
    End Sub

    Private Function Take(ByVal s As String) As Boolean
        SkipSpaces()
        If String.CompareOrdinal(m_sText, m_iPos, s, 0, s.Length) <> 0 Then Return False
        m_iPos += s.Length
        Return True
    End Function

    ' A keyword operator must stand as a whole word.
    Private Function TakeWord(ByVal s As String) As Boolean
        SkipSpaces()
        If m_iPos + s.Length > m_sText.Length OrElse String.Compare(m_sText.Substring(m_iPos, s.Length), s, True) <> 0 Then Return False
        If m_iPos + s.Length < m_sText.Length AndAlso (Char.IsLetterOrDigit(m_sText(m_iPos + s.Length)) OrElse m_sText(m_iPos + s.Length) = "_"c) Then Return False
        m_iPos += s.Length
        Return True
    End Function

End Class
