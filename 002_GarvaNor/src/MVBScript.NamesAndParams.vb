' Holds the lookup tables and parsers that classify words found in script text and turn parameter
' text into values. IsKnownFunction checks a name against four sources in a fixed order: program
' commands, the procedure list kept in the web session under "ProceduresLine", the VBA function
' list, and the reserved words. IsStandardVbaFunction depends on that order.
' ConsiderConcatenations splits a line on its concatenation character outside quotes and resolves
' each piece through VB constants, a variables dictionary, quote stripping or a known function
' call. ParseParamsIntoArray breaks a parameter list into values, hands quoted pieces to
' ConsiderConcatenations, and calls itself for a nested single-argument call.
Imports System.Web

Partial Public Module MVBScript


#Region " Components: CallByName(), InStr(), Left(), MyTrim() "
#End Region

#Region " String Extensions "
#End Region

#Region " InsertText() "
#End Region

#Region " Named Colors "

    ''' <summary>
    ''' Builds one string of "Name=#hex" entries joined by "|", with no leading or trailing
    ''' separator. Several grays are listed under both the "Gray" and "Grey" spellings with the same
    ''' value, so callers can split on "|" and then on "=" and find either spelling.
    ''' </summary>
    Public Function GetNamedColorPairs() As String
        Dim sRes As String = ""
        sRes &= "AliceBlue=#F0F8FF"
        sRes &= "|AntiqueWhite=#FAEBD7"
        sRes &= "|Aqua=#00FFFF"
        sRes &= "|Aquamarine=#7FFFD4"
        sRes &= "|Azure=#F0FFFF"
        sRes &= "|Beige=#F5F5DC"
        sRes &= "|Bisque=#FFE4C4"
        sRes &= "|Black=#000000"
        sRes &= "|BlanchedAlmond=#FFEBCD"
        sRes &= "|Blue=#0000FF"
        sRes &= "|BlueViolet=#8A2BE2"
        sRes &= "|Brown=#A52A2A"
        sRes &= "|BurlyWood=#DEB887"
        sRes &= "|CadetBlue=#5F9EA0"
        sRes &= "|Chartreuse=#7FFF00"
        sRes &= "|Chocolate=#D2691E"
        sRes &= "|Coral=#FF7F50"
        sRes &= "|CornflowerBlue=#6495ED"
        sRes &= "|Cornsilk=#FFF8DC"
        sRes &= "|Crimson=#DC143C"
        sRes &= "|Cyan=#00FFFF"
        sRes &= "|DarkBlue=#00008B"
        sRes &= "|DarkCyan=#008B8B"
        sRes &= "|DarkGoldenrod=#B8860B"
        sRes &= "|DarkGray=#A9A9A9"
        sRes &= "|DarkGrey=#A9A9A9"
        sRes &= "|DarkGreen=#006400"
        sRes &= "|DarkKhaki=#BDB76B"
        sRes &= "|DarkMagenta=#8B008B"
        sRes &= "|DarkOliveGreen=#556B2F"
        sRes &= "|DarkOrange=#FF8C00"
        sRes &= "|DarkOrchid=#9932CC"
        sRes &= "|DarkRed=#8B0000"
        sRes &= "|DarkSalmon=#E9967A"
        sRes &= "|DarkSeaGreen=#8FBC8F"
        sRes &= "|DarkSlateBlue=#483D8B"
        sRes &= "|DarkSlateGray=#2F4F4F"
        sRes &= "|DarkSlateGrey=#2F4F4F"
        sRes &= "|DarkTurquoise=#00CED1"
        sRes &= "|DarkViolet=#9400D3"
        sRes &= "|DeepPink=#FF1493"
        sRes &= "|DeepSkyBlue=#00BFFF"
        sRes &= "|DimGray=#696969"
        sRes &= "|DimGrey=#696969"
        sRes &= "|DodgerBlue=#1E90FF"
        sRes &= "|FireBrick=#B22222"
        sRes &= "|FloralWhite=#FFFAF0"
        sRes &= "|ForestGreen=#228B22"
        sRes &= "|Fuchsia=#FF00FF"
        sRes &= "|Gainsboro=#DCDCDC"
        sRes &= "|GhostWhite=#F8F8FF"
        sRes &= "|Gold=#FFD700"
        sRes &= "|Goldenrod=#DAA520"
        sRes &= "|Gray=#808080"
        sRes &= "|Grey=#808080"
        sRes &= "|Green=#008000"
        sRes &= "|GreenYellow=#ADFF2F"
        sRes &= "|Honeydew=#F0FFF0"
        sRes &= "|HotPink=#FF69B4"
        sRes &= "|IndianRed=#CD5C5C"
        sRes &= "|Indigo=#4B0082"
        sRes &= "|Ivory=#FFFFF0"
        sRes &= "|Khaki=#F0E68C"
        sRes &= "|Lavender=#E6E6FA"
        sRes &= "|LavenderBlush=#FFF0F5"
        sRes &= "|LawnGreen=#7CFC00"
        sRes &= "|LemonChiffon=#FFFACD"
        sRes &= "|LightBlue=#ADD8E6"
        sRes &= "|LightCoral=#F08080"
        sRes &= "|LightCyan=#E0FFFF"
        sRes &= "|LightGoldenrodYellow=#FAFAD2"
        sRes &= "|LightGreen=#90EE90"
        sRes &= "|LightGray=#D3D3D3"
        sRes &= "|LightGrey=#D3D3D3"
        sRes &= "|LightPink=#FFB6C1"
        sRes &= "|LightSalmon=#FFA07A"
        sRes &= "|LightSeaGreen=#20B2AA"
        sRes &= "|LightSkyBlue=#87CEFA"
        sRes &= "|LightSlateGray=#778899"
        sRes &= "|LightSlateGrey=#778899"
        sRes &= "|LightSteelBlue=#B0C4DE"
        sRes &= "|LightYellow=#FFFFE0"
        sRes &= "|Lime=#00FF00"
        sRes &= "|LimeGreen=#32CD32"
        sRes &= "|Linen=#FAF0E6"
        sRes &= "|Magenta=#FF00FF"
        sRes &= "|Maroon=#800000"
        sRes &= "|MediumAquamarine=#66CDAA"
        sRes &= "|MediumBlue=#0000CD"
        sRes &= "|MediumOrchid=#BA55D3"
        sRes &= "|MediumPurple=#9370DB"
        sRes &= "|MediumSeaGreen=#3CB371"
        sRes &= "|MediumSlateBlue=#7B68EE"
        sRes &= "|MediumSpringGreen=#00FA9A"
        sRes &= "|MediumTurquoise=#48D1CC"
        sRes &= "|MediumVioletRed=#C71585"
        sRes &= "|MidnightBlue=#191970"
        sRes &= "|MintCream=#F5FFFA"
        sRes &= "|MistyRose=#FFE4E1"
        sRes &= "|Moccasin=#FFE4B5"
        sRes &= "|NavajoWhite=#FFDEAD"
        sRes &= "|Navy=#000080"
        sRes &= "|OldLace=#FDF5E6"
        sRes &= "|Olive=#808000"
        sRes &= "|OliveDrab=#6B8E23"
        sRes &= "|Orange=#FFA500"
        sRes &= "|OrangeRed=#FF4500"
        sRes &= "|Orchid=#DA70D6"
        sRes &= "|PaleGoldenrod=#EEE8AA"
        sRes &= "|PaleGreen=#98FB98"
        sRes &= "|PaleTurquoise=#AFEEEE"
        sRes &= "|PaleVioletRed=#DB7093"
        sRes &= "|PapayaWhip=#FFEFD5"
        sRes &= "|PeachPuff=#FFDAB9"
        sRes &= "|Peru=#CD853F"
        sRes &= "|Pink=#FFC0CB"
        sRes &= "|Plum=#DDA0DD"
        sRes &= "|PowderBlue=#B0E0E6"
        sRes &= "|Purple=#800080"
        sRes &= "|Red=#FF0000"
        sRes &= "|RosyBrown=#BC8F8F"
        sRes &= "|RoyalBlue=#4169E1"
        sRes &= "|SaddleBrown=#8B4513"
        sRes &= "|Salmon=#FA8072"
        sRes &= "|SandyBrown=#F4A460"
        sRes &= "|SeaGreen=#2E8B57"
        sRes &= "|Seashell=#FFF5EE"
        sRes &= "|Sienna=#A0522D"
        sRes &= "|Silver=#C0C0C0"
        sRes &= "|SkyBlue=#87CEEB"
        sRes &= "|SlateBlue=#6A5ACD"
        sRes &= "|SlateGray=#708090"
        sRes &= "|SlateGrey=#708090"
        sRes &= "|Snow=#FFFAFA"
        sRes &= "|SpringGreen=#00FF7F"
        sRes &= "|SteelBlue=#4682B4"
        sRes &= "|Tan=#D2B48C"
        sRes &= "|Teal=#008080"
        sRes &= "|Thistle=#D8BFD8"
        sRes &= "|Tomato=#FF6347"
        sRes &= "|Turquoise=#40E0D0"
        sRes &= "|Violet=#EE82EE"
        sRes &= "|Wheat=#F5DEB3"
        sRes &= "|White=#FFFFFF"
        sRes &= "|WhiteSmoke=#F5F5F5"
        sRes &= "|Yellow=#FFFF00"
        sRes &= "|YellowGreen=#9ACD32"
        Return sRes
    End Function

#End Region

#Region " Reserved Words, Commands and Functions "

    ''' <summary>
    ''' Returns True when sText equals a whole entry of the "~"-separated word list, ignoring case.
    ''' Because of On Error Resume Next, any error inside leaves the Boolean default, False.
    ''' </summary>
    Public Function IsReservedWord(ByVal sText As String, Optional ByVal bWhenAddField As Boolean = False) As Boolean
        On Error Resume Next
        ' An empty name exits at once and returns False, so "~~" can never be matched against the
        ' list.
        If sText = "" Then Exit Function

        Dim nPos As Integer
        Dim sWords As String = "ABSOLUTE~ACTION~ADD~ADMINDB~ALL~ALLOCATE~Alphanumeric~ALTER~AND~ANY~Application~ARE~AS~ASC~ASSERTION~Assistant~AT"
        sWords &= "~AUTHORIZATION~AUTOINCREMENT~Avg~BAND~BEGIN~BETWEEN~BINARY~BIT_LENGTH~BIT~BNOT~BOOLEAN~BOR~BOTH~BXOR~BY~BYTE"
        sWords &= "~CASCADE~CASCADED~CASE~CAST~CATALOG~CHAR~CHARACTER~CHAR_LENGTH~CHAR~CHARACTER_LENGTH~CHARACTER~CHECK~CLOSE"
        sWords &= "~COALESCE~COLLATE~COLLATION~COLUMN~COMMIT~COMP~CompactDatabase~COMPRESSION~CONNECT~CONNECTION~CONSTRAINT"
        sWords &= "~CONSTRAINTS~Container~CONTINUE~CONVERT~CORRESPONDING~Count~COUNTER~CREATE~CreateDatabase~CREATEDB~CreateField"
        sWords &= "~CreateGroup~CreateIndex~CreateObject~CreateProperty~CreateRelation~CreateTableDef~CreateUser~CreateWorkspace"
        sWords &= "~CROSS~CURRENCY~CURRENT_DATE~CURRENT_TIME~CURRENT_TIMESTAMP~CURRENT_USER~CURRENT~CurrentUser~CURSOR"
        sWords &= "~DATABASE~DATE~DATETIME~DAY~DEALLOCATE~DEC~DECIMAL~DECLARE~DEFAULT~DEFERRABLE~DEFERRED~DELETE~DESC~DESCRIBE"
        sWords &= "~DESCRIPTOR~DIAGNOSTICS~DISALLOW~DISCONNECT~DISTINCT~DISTINCTROW~DOMAIN~DOUBLE~DROP"
        sWords &= "~Echo~Else~End~END-EXEC~Eqv~Error~ESCAPE~EXCEPT~EXCEPTION~EXCLUSIVECONNECT~EXEC~EXECUTE~EXISTS~Exit~EXTERNAL"
        sWords &= "~EXTRACT~FALSE~FETCH~Field~Fields~FillCache~FIRST~FLOAT~FLOAT4~FLOAT8~FLOAT~FLOAT4~FLOAT8~FOR~FOREIGN~Form~Forms"
        sWords &= "~FOUND~FROM~Full~FUNCTION~GENERAL~GET~GetObject~GetOption~GLOBAL~GO~GOTO~GotoPage~GRANT~GROUP BY~GROUP~GUID"
        sWords &= "~HAVING~HOUR~IDENTITY~Idle~IEEEDOUBLE~IEEESINGLE~IEEEDOUBLE~IEEESINGLE~If~IGNORE~IMAGE~IMMEDIATE~Imp~IN~Index"
        sWords &= "~Indexes~INDEX~INDICATOR~INHERITABLE~ININDEX~INITIALLY~INNER~INPUT~INSENSITIVE~INSERT~InsertText~INT~INTEGER"
        sWords &= "~INTEGER1~INTEGER2~INTEGER3~INTEGER4~INTERSECT~INTERVAL~INTO~IS~ISOLATION~JOIN~KEY~LANGUAGE~LAST~LastModified"
        sWords &= "~INTEGER2~LEADING~LEFT~Level~Like~LOCAL~LOGICAL~LOGICAL1~LONG~LONGBINARY~LONGTEXT~LONGCHAR~LOWER~Macro~Match"
        sWords &= "~Max~Min~Mod~MEMO~MIN~MINUTE~Module~MONEY~MONTH~Move~NAMES~NATIONAL~NATURAL~NCHAR~NEXT~NO~Not~Note~NewPassword"
        sWords &= "~NULL~NULLIF~NUMBER~NUMERIC~NUMBER~Object~OCTET_LENGTH~OFF~OF~OLEOBJECT~OLEOBJECT~ON~ON~ONLY~OPEN~OpenRecordset"
        sWords &= "~OPTION~OR~ORDER~Orientation~ORORDER~Outer~OUTPUT~OVERLAPS~OWNERACCESS~PAD~Parameter~PARAMETERS~Partial"
        sWords &= "~PASSWORD"
        sWords &= "~PERCENT"
        sWords &= "~PIVOT~POSITION~PRECISION~PREPARE~PRESERVE~PRIMARY~PRIOR~PRIVILEGES~PROC~PROCEDURE"
        sWords &= "~Property~PUBLIC~Queries~Query~Quit~READ~REAL~Recalc~Recordset~REFERENCES~Refresh~RefreshLink~RegisterDatabase"
        sWords &= "~Relation~RELATIVE~Repaint~RepairDatabase~Report~Reports~Requery~RESTRICT~REVOKE~RIGHT~ROLLBACK~ROWS"
        sWords &= "~SCHEMA~SCREEN~SCROLL~SECOND~SECTION~SELECT~SELECTSCHEMA~SELECTSECURITY~SESSION_USER~SESSION~SET~SetFocus"
        sWords &= "~SetOption~SHORT~SINGLE~SIZE~SMALLINT~SOME~SPACE~SQL~SQLCODE~SQLERROR~SQLSTATE~StDev~StDevP~STRING~SUBSTRING~Sum"
        sWords &= "~SYSTEM_USER~TABLE~TableDef~TableDefs~TableID~TEMPORARY~TEXT~THEN~TIME~TIMESTAMP~TIMEZONE_HOUR~TIMEZONE_MINUTE"
        sWords &= "~TO~TOP~TRAILING~TRANSACTION~TRANSFORM~TRANSLATE~TRANSLATION~TRIM~TRUE~Type~UNION~UNIQUE~UNIQUEIDENTIFIER"
        sWords &= "~UNKNOWN~UPDATE~UPDATEIDENTITY~UPDATEOWNER~UPDATESECURITY~UPPER~USAGE~USER~USING~VALUE~VALUES~Var~VarP~VARBINARY"
        sWords &= "~VARCHAR~VARYING~VIEW~WHEN~WHENEVER~WHERE~WITH~WORK~Workspace~WRITE~Xor~Year~YES~YESNO~ZONE~Print"
        sWords &= "~BACKUP~BREAK~BROWSE~BULK~CHECKPOINT~CLUSTERED~COMPUTE~CONTAINS~CONTAINSTABLE~DBCC~DENY~DISK~DISTRIBUTED~DUMMY"
        sWords &= "~DUMP~ERRLVL~FILE~FILLFACTOR~FREETEXT~FREETEXTTABLE~HOLDLOCK~IDENTITY_INSERT~IDENTITYCOL~KILL~LINENO~LOAD~NOCHECK"
        sWords &= "~NONCLUSTERED~OFFSETS~OPENDATASOURCE~OPENQUERY~OPENROWSET~OPENXML~PLAN~RAISERROR~READTEXT~RECONFIGURE~REPLICATION"
        sWords &= "~RESTORE~ROWCOUNT~ROWGUIDCOL~RULE~SAVE~SETUSER~SHUTDOWN~STATISTICS~TEXTSIZE~TRAN~TRUNCATE~TSEQUAL~UPDATETEXT~USE"
        sWords &= "~WAITFOR~WRITETEXT~DATA~SPLIT~UBOUND~LBOUND~FORMAT~LEN~NOW"
        sWords &= GetVbaFunctions()
        ' When the caller is adding a field, three more names count as reserved, so they are
        ' refused as field names but allowed elsewhere.
        If bWhenAddField Then
            sWords &= "~Description~Document~NAME"
        End If

        ' Both the list and the word are wrapped in "~", so only a whole entry matches. For
        ' example, "select" becomes "~select~" and is found against "~SELECT~" under text
        ' comparison, while "SEL" becomes "~SEL~" and is not found. An entry with a space, such as
        ' "GROUP BY", matches only that exact phrase. A word listed twice gives the same result as
        ' a word listed once.
        nPos = Strings.InStr(1, "~" & sWords & "~~", "~" & sText & "~", CompareMethod.Text)
        IsReservedWord = nPos > 0
    End Function

    ''' <summary>
    ''' Classifies a name and reports the source that matched in sFunctionType_out
    ''' ("ProgramCommand", "UdfProcedure", "VbaFunction" or "ReservedWord"). The first source that
    ''' matches wins, so a name found in several sources reports the earliest one.
    ''' </summary>
    Public Function IsKnownFunction(ByVal sText As String, Optional ByRef sFunctionType_out As String = "") As Boolean
        On Error Resume Next
        ' The out value is cleared first, so a caller that gets False also sees "" and not a value
        ' left over from an earlier call.
        sFunctionType_out = ""
        sText = Trim(sText)

        ' The checks run in priority order: a program command shadows a session procedure of the
        ' same name, which in turn shadows a VBA function.
        If ProgramCommandExists(sText) Then
            IsKnownFunction = True
            sFunctionType_out = "ProgramCommand"

        ElseIf ProcedureExists(sText) Then
            IsKnownFunction = True
            sFunctionType_out = "UdfProcedure"

        ElseIf IsVbaFunction(sText) Then
            IsKnownFunction = True
            sFunctionType_out = "VbaFunction"

        ElseIf IsReservedWord(sText) Then
            IsKnownFunction = True
            sFunctionType_out = "ReservedWord"
        End If
    End Function

    ''' <summary>
    ''' Returns True only when IsKnownFunction classifies the name as "VbaFunction". A VBA function
    ''' name that is also a program command or a session procedure therefore gives False here.
    ''' </summary>
    Public Function IsStandardVbaFunction(ByVal sText As String) As Boolean
        On Error Resume Next
        Dim sFunctionType As String = ""

        If IsKnownFunction(sText, sFunctionType) Then
            If sFunctionType = "VbaFunction" Then
                IsStandardVbaFunction = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Searches the command list returned by GetProgramCommands. On a match, sCommand_out receives
    ''' the caller's own text, not the casing stored in the list.
    ''' </summary>
    Public Function ProgramCommandExists(ByVal sText As String, Optional ByRef sCommand_out As String = "") As Boolean
        sCommand_out = ""
        Dim bRes As Boolean
        Dim nPos As Integer
        Dim sCommands As String = GetProgramCommands()

        ' The first search accepts an entry that begins after "~" and ends at ";". The second
        ' search accepts an entry closed by "~". For example, "open" matches either "~Open;" or
        ' "~Open~" under text comparison.
        nPos = Strings.InStr(1, "~" & sCommands & ";", "~" & sText & ";", CompareMethod.Text)
        If nPos = 0 Then nPos = Strings.InStr(1, "~" & sCommands & "~", "~" & sText & "~", CompareMethod.Text)

        If nPos > 0 Then
            sCommand_out = sText
            bRes = True
        End If

        Return bRes
    End Function

    Public Function IsProgramCommand(ByVal sText As String) As Boolean
        Return ProgramCommandExists(sText)
    End Function

    ''' <summary>
    ''' Angle brackets are removed from the name before the whole-word search. The word boundary is
    ''' any character outside the class of Latin and Cyrillic letters, digits and underscore, so
    ''' "&lt;Left&gt;" is looked up as "Left".
    ''' </summary>
    Public Function IsVbaFunction(ByVal sText As String) As Boolean
        Dim sFunctions As String = GetVbaFunctions()
        Return ContainsWholeWord(sFunctions, RemoveAngles(sText, "<", ">"), False, "[!A-zА-я0-9_]", 0, "", "")
    End Function

    Public Function ProcedureExists(ByVal sText As String) As Boolean
        On Error Resume Next
        ' The procedure list is read from the current request's session, so the result depends on
        ' that session value having been filled earlier. Errors are suppressed, and when the
        ' lookup itself fails the Boolean default, False, is returned.
        Dim sProcedures As String = CStr(HttpContext.Current.Session("ProceduresLine"))
        ProcedureExists = ContainsWholeWord(sProcedures, RemoveAngles(sText, "<", ">"), False, "[!A-zА-я0-9_]", 0, "", "")
    End Function

    Public Function IsProgramProcedure(ByVal sText As String) As Boolean
        Return ProcedureExists(sText)
    End Function

#End Region

#Region " ConsiderConcatenations() "

    ''' <summary>
    ''' Joins the pieces of a concatenated expression into one string without separators. For
    ''' example, "ab" &amp; 'cd' is split into two pieces, the quotes of each are stripped, and the
    ''' result is abcd. A line that does not contain the concatenation character is returned
    ''' unchanged.
    ''' </summary>
    Public Function ConsiderConcatenations(sCodeLine As String, Optional ByVal sConcatenationChar As String = "&", Optional ByVal dicVarsTable As Object = Nothing) As String
        On Error Resume Next
        Dim aConcats() As String
        Dim i As Integer
        Dim sRes As String = "", sResS As String, sFn As String
        Dim sParams As String

        ' This test looks at the raw line, quotes included, so "a&b" written in double quotes
        ' still takes this path. It splits into a single piece, and that piece comes back as a&b
        ' with its quotes removed.
        If Strings.InStr(1, sCodeLine, sConcatenationChar) > 0 Then
            aConcats = SplitOutsideQuotes(MStrings.MyTrim(sCodeLine, ""), sConcatenationChar)
            For i = 0 To UBound(aConcats)
                sResS = Trim(aConcats(i))

                ' Substitution happens before the quote checks below. A variable whose stored
                ' value is quoted text therefore also has its quotes removed.
                If IsVbConstant(sResS) Then
                    sResS = EvalVbConstant(sResS)

                ElseIf DicItemExists(dicVarsTable, sResS) Then
                    sResS = dicVarsTable(sResS)
                End If

                If IsInApostrophe(sResS) Then
                    sResS = RemoveQuotes(sResS)

                ElseIf IsInDblQuotes(sResS) Then
                    sResS = RemoveQuotes(sResS)

                ElseIf ContainsParenthesis(sResS) Then
                    ' For Trim(...) the unquoted argument text becomes the piece itself; it is not
                    ' passed through a trim call.
                    If StartsWith(sResS, "Trim(") Then
                        sParams = GetContentInParenthesis(sResS, "(", ")")
                        sParams = RemoveQuotes(sParams)
                        sResS = sParams

                    ElseIf IsReservedWord(BeforeSubstr(sResS, "(")) Then
                        sFn = BeforeSubstr(sResS, "(")
                        sParams = GetContentInParenthesis(sResS, "(", ")")
                        sParams = RemoveQuotes(sParams)
                        sResS = MyCallByNameStandardVbaFunction(sFn, sParams)

                    Else
                        Debug.Assert(True)
                    End If
                End If

                ' A piece that matched none of the cases above, such as an unknown call, is
                ' appended as written.
                sRes &= sResS
            Next
        Else
            sRes = sCodeLine
        End If

        ConsiderConcatenations = sRes
    End Function

    ''' <summary>
    ''' Splits text on sSep while ignoring separators inside single or double quotes. For example,
    ''' splitting a &amp; "x&amp;y" &amp; b on "&amp;" gives "a ", the quoted part with its spaces,
    ''' and " b". The parts are not trimmed. A trailing separator adds an empty last part, and an
    ''' empty sSep returns the whole text as one part.
    ''' </summary>
    Private Function SplitOutsideQuotes(ByVal sText As String, ByVal sSep As String) As String()
        Dim aParts As New System.Collections.Generic.List(Of String)
        Dim nStart As Integer = 1
        Dim sQuote As String = ""
        Dim i As Integer = 1
        Do While i <= Len(sText)
            Dim c As String = Mid(sText, i, 1)
            If sQuote <> "" Then
                ' A quote is closed only by the same character that opened it, so an apostrophe
                ' inside double quotes does not end the quoted run. An unclosed quote keeps the
                ' rest of the text in the current part.
                If c = sQuote Then sQuote = ""
            ElseIf c = "'" Or c = ControlChars.Quote Then
                sQuote = c
            ElseIf sSep <> "" AndAlso Mid(sText, i, Len(sSep)) = sSep Then
                aParts.Add(Mid(sText, nStart, i - nStart))
                nStart = i + Len(sSep)
                i = nStart
                Continue Do
            End If
            i += 1
        Loop
        aParts.Add(Mid(sText, nStart))
        Return aParts.ToArray()
    End Function

#End Region

#Region " ParseParamsIntoArray() "

    ''' <summary>
    ''' Returns one array element per parameter. Quoted text loses its quotes, numbers are
    ''' converted, VB constants and simple comparisons are evaluated, and dictionary variables are
    ''' replaced by their values. Unresolved pieces stay as text, and a few recognized cases leave
    ''' their element unset.
    ''' </summary>
    Public Function ParseParamsIntoArray(ByVal sParameters As String, Optional ByVal dicVarsTable As Object = Nothing) As Object()
        On Error Resume Next
        Dim aPs() As String, aRes() As Object
        Dim nCommas As Integer
        Dim i, nLenPair, nApostr1 As Integer
        Dim sTypeFn As String = ""
        Dim nMaxElem As Integer = -1, sParamsS As String = "", sPair As String
        Dim sTypeName As String, sLeft As String = "", sRight As String = "", sOp As String = ""
        Dim sParams As String
        Dim sParamsInFn As String

        sParamsS = sParameters
        sParamsS = RemoveParentheses(sParamsS)

        ' Quoted content is masked with "X" so that commas inside string literals are not counted
        ' or split. Positions and lengths found in this masked copy are then applied to sParamsS,
        ' so the code treats the two strings as aligned character by character.
        sParamsInFn = ReplaceContentInQuotesWithChars(sParamsS, True, , "X")
        nCommas = SubstringCount(sParamsInFn, ",")
        If nCommas = 0 Then
            ' With no top-level comma the result always has exactly one element.
            ReDim Preserve aRes(0)
            If IsExpression(sParamsS) Then
                If EndsWith(sParamsS, ")") And IsKnownFunction(BeforeParenthesis(sParamsS), sTypeFn) Then
                    ' A call with empty parentheses, such as Now(), leaves element 0 unset.
                    If EndsWith(sParamsS, "()") Then
                    Else
                        sParams = GetContentInParenthesis(sParamsS)
                        Debug.Assert(Not Contains(sParams, ","))

                        ' The inner text is parsed recursively, and the function is then applied
                        ' to the first parsed value only. The assertion above states that the
                        ' inner text holds a single argument.
                        aRes = ParseParamsIntoArray(sParams, dicVarsTable)
                        aRes(0) = MyCallByNameStandardVbaFunction(BeforeParenthesis(sParamsS), aRes(0))
                    End If
                Else
                    aRes(0) = sParamsS      'Just String
                End If
            Else
                If DicItemExists(dicVarsTable, sParamsS) Then
                    aRes(0) = dicVarsTable(sParamsS)

                Else
                    aRes(0) = sParamsS
                End If
            End If

        ElseIf sParamsInFn Like "'*', '*'" And nCommas = 1 Then        'Fn(ByVal s1 As String, Optional ByVal s2 As String = "")
            ' Two quoted parameters. For 'ab', 'cd', the first "', '" is at position 4, so Left
            ' gives 'ab'. Mid from position 6 gives " 'cd'", which is trimmed to 'cd'. Both then
            ' lose their quotes.
            nLenPair = Strings.InStr(sParamsInFn, "', '")
            ReDim Preserve aRes(1)
            aRes(0) = RemoveQuotes(Trim(Strings.Left(sParamsS, nLenPair)))
            aRes(1) = RemoveQuotes(Trim(Mid(sParamsS, nLenPair + 2)))

        ElseIf sParamsInFn Like "'*', '*', '*'" And nCommas = 2 Then       'Fn(ByVal i As Integer, ByVal s As String, ByVal b As Boolean)
            ' Three quoted parameters. For 'a', 'b', 'c', the separators are found at positions 3
            ' and 8. The first value is Left(…, 3) = 'a', the second is taken between the two
            ' separators, and the third is Mid from position 10, giving 'c'.
            nLenPair = Strings.InStr(sParamsInFn, "', '")
            nApostr1 = Strings.InStr(nLenPair + 1, sParamsInFn, "', '")
            ReDim Preserve aRes(2)
            aRes(0) = RemoveQuotes(Trim(Strings.Left(sParamsS, nLenPair)))
            aRes(1) = RemoveQuotes(Trim(MyMid(sParamsS, nLenPair + 2, nApostr1)))
            aRes(2) = RemoveQuotes(Trim(Mid(sParamsS, nApostr1 + 2)))

        Else
            nMaxElem = -1
            ' General case: each comma-separated piece of the masked text only supplies a length.
            ' The real piece is taken as that many characters from the front of the remaining
            ' unmasked text.
            aPs = Split(sParamsInFn, ",")

            For i = 0 To UBound(aPs)
                aPs(i) = Trim(aPs(i))
                nLenPair = Len(aPs(i))
                sPair = Strings.Left(sParamsS, nLenPair)

                ' A piece that starts or ends with an apostrophe may be a concatenation, such as
                ' 'a' & 'b'. It is joined first, so the quote tests below see the joined result.
                If StartsWith(sPair, "'") Or EndsWith(sPair, "'") Then
                    sPair = ConsiderConcatenations(sPair, "&", dicVarsTable)
                End If
                nMaxElem += 1
                ReDim Preserve aRes(nMaxElem)

                ' A piece matching CDB.CON, quoted or not, gets its element allocated but left
                ' unset.
                If LikesAny(sPair, False, "CDB.CON", "'CDB.CON'") Then
                ElseIf IsInQuotes(sPair) Then
                    aRes(nMaxElem) = RemoveQuotes(sPair)
                ElseIf IsInSharps(sPair) Then      'Date value: #01/15/2008#
                    aRes(nMaxElem) = RemoveSurround(sPair, ControlChars.Quote, "'", "#")

                ElseIf sPair Like "vb[A-Z][A-Za-z]*" And Not ContainsSpaces(sPair) Then        'VB Constants
                    ' Only a single word of the form vb followed by a capital letter is evaluated
                    ' as a constant here; text containing spaces falls through.
                    sPair = EvalVbConstant(sPair)
                    aRes(nMaxElem) = sPair

                ElseIf IsNumeric(sPair) Then
                    ' For example, with 5, 'ab' the first piece has length 1, so "5" is converted
                    ' here. The remaining text then advances to 'ab'.
                    aRes(nMaxElem) = MyCNumeric(sPair)

                Else
                    ' Dictionary variables take priority over the call and expression checks
                    ' below. In those later branches sPair keeps its text unless a simple
                    ' comparison is evaluated.
                    If DicItemExists(dicVarsTable, sPair) Then
                        sPair = dicVarsTable(sPair)

                    ElseIf ContainsAll(sPair, "(", ")") Then        'rs() or rs(0)
                        If DicItemExists(dicVarsTable, BeforeSubstr(sPair, "(")) Then
                            sTypeName = TypeName(dicVarsTable(BeforeSubstr(sPair, "(")))

                            If sTypeName = "Recordset" Then
                            Else
                            End If
                        End If

                    ElseIf LikesAny(sPair, False, "Now", "Now()") Then
                        Debug.Assert(True)
                    ElseIf IsExpression(sPair) Then
                        ' A simple comparison such as a = b is split into its two sides and
                        ' operator. It is replaced by the result of comparing the two sides.
                        If IsSimpleBooleanExpression(sPair, , sOp, sLeft, sRight) Then

                            sPair = CompareTwoValues(sLeft, sRight, sOp, "", False)

                        ElseIf sPair Like "vb[A-Z][A-Za-z]*" Then
                            sPair = EvalVbConstant(sPair)

                        Else
                            Debug.Assert(Now.Day = 8)
                        End If
                    End If

                    aRes(nMaxElem) = sPair
                End If

                ' Skips the piece just consumed plus one character for the comma, then trims. This
                ' assumes the comma directly follows the trimmed piece.
                sParamsS = Trim(Mid(sParamsS, nLenPair + 2))
            Next
        End If

        ' When an error was suppressed partway through, the array holds only the elements filled
        ' so far.
        ParseParamsIntoArray = aRes
    End Function

#End Region

#Region " Obsolete "
#End Region

End Module
