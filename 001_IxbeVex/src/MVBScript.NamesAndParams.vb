' Classifies words and parses argument text for a script interpreter. It also supplies a table of
' named colours. The lookups decide whether a word is a program command, a procedure stored in the
' web session, a VBA function or a reserved word. IsKnownFunction tries these in a fixed order, so
' the first match alone sets the type label. ParseParamsIntoArray turns argument text into an
' Object array, resolving each piece as a literal, constant, number, variable or simple
' comparison. It hands quoted pieces joined with & to ConsiderConcatenations. Most functions run
' under On Error Resume Next, so a failing helper leaves default results instead of raising.
Option Strict Off
Option Explicit On

Imports IxbeVex.MDictionary
Imports IxbeVex.MMisc
Imports IxbeVex.MNumbers
Imports IxbeVex.MSql
Imports IxbeVex.MStrings
Imports IxbeVex.MXml

Partial Public Module MVBScript

#Region "Public Fields..."

    ''' <summary>
    ''' Builds one string of Name=#RRGGBB hex pairs separated by "|", for example
    ''' "AliceBlue=#F0F8FF|AntiqueWhite=#FAEBD7...". Several names share a value (Gray/Grey,
    ''' Aqua/Cyan, Fuchsia/Magenta). A reverse lookup by value can therefore find more than one
    ''' name, while every name stays unique as a key.
    ''' </summary>
    Public Function GetNamedColorPairs() As String

        Dim S As String = ""

        ' Only the first entry lacks the leading "|", so splitting on "|" yields no empty first or
        ' last element.
        S = S & "AliceBlue=#F0F8FF"
        S = S & "|AntiqueWhite=#FAEBD7"
        S = S & "|Aqua=#00FFFF"
        S = S & "|Aquamarine=#7FFFD4"
        S = S & "|Azure=#F0FFFF"
        S = S & "|Beige=#F5F5DC"
        S = S & "|Bisque=#FFE4C4"
        S = S & "|Black=#000000"
        S = S & "|BlanchedAlmond=#FFEBCD"
        S = S & "|Blue=#0000FF"
        S = S & "|BlueViolet=#8A2BE2"
        S = S & "|Brown=#A52A2A"
        S = S & "|BurlyWood=#DEB887"
        S = S & "|CadetBlue=#5F9EA0"
        S = S & "|Chartreuse=#7FFF00"
        S = S & "|Chocolate=#D2691E"
        S = S & "|Coral=#FF7F50"
        S = S & "|CornflowerBlue=#6495ED"
        S = S & "|Cornsilk=#FFF8DC"
        S = S & "|Crimson=#DC143C"
        S = S & "|Cyan=#00FFFF"
        S = S & "|DarkBlue=#00008B"
        S = S & "|DarkCyan=#008B8B"
        S = S & "|DarkGoldenrod=#B8860B"
        S = S & "|DarkGray=#A9A9A9"
        S = S & "|DarkGrey=#A9A9A9"
        S = S & "|DarkGreen=#006400"
        S = S & "|DarkKhaki=#BDB76B"
        S = S & "|DarkMagenta=#8B008B"
        S = S & "|DarkOliveGreen=#556B2F"
        S = S & "|DarkOrange=#FF8C00"
        S = S & "|DarkOrchid=#9932CC"
        S = S & "|DarkRed=#8B0000"
        S = S & "|DarkSalmon=#E9967A"
        S = S & "|DarkSeaGreen=#8FBC8F"
        S = S & "|DarkSlateBlue=#483D8B"
        S = S & "|DarkSlateGray=#2F4F4F"
        S = S & "|DarkSlateGrey=#2F4F4F"
        S = S & "|DarkTurquoise=#00CED1"
        S = S & "|DarkViolet=#9400D3"
        S = S & "|DeepPink=#FF1493"
        S = S & "|DeepSkyBlue=#00BFFF"
        S = S & "|DimGray=#696969"
        S = S & "|DimGrey=#696969"
        S = S & "|DodgerBlue=#1E90FF"
        S = S & "|FireBrick=#B22222"
        S = S & "|FloralWhite=#FFFAF0"
        S = S & "|ForestGreen=#228B22"
        S = S & "|Fuchsia=#FF00FF"
        S = S & "|Gainsboro=#DCDCDC"
        S = S & "|GhostWhite=#F8F8FF"
        S = S & "|Gold=#FFD700"
        S = S & "|Goldenrod=#DAA520"
        S = S & "|Gray=#808080"
        S = S & "|Grey=#808080"
        S = S & "|Green=#008000"
        S = S & "|GreenYellow=#ADFF2F"
        S = S & "|Honeydew=#F0FFF0"
        S = S & "|HotPink=#FF69B4"
        S = S & "|IndianRed=#CD5C5C"
        S = S & "|Indigo=#4B0082"
        S = S & "|Ivory=#FFFFF0"
        S = S & "|Khaki=#F0E68C"
        S = S & "|Lavender=#E6E6FA"
        S = S & "|LavenderBlush=#FFF0F5"
        S = S & "|LawnGreen=#7CFC00"
        S = S & "|LemonChiffon=#FFFACD"
        S = S & "|LightBlue=#ADD8E6"
        S = S & "|LightCoral=#F08080"
        S = S & "|LightCyan=#E0FFFF"
        S = S & "|LightGoldenrodYellow=#FAFAD2"
        S = S & "|LightGreen=#90EE90"
        S = S & "|LightGray=#D3D3D3"
        S = S & "|LightGrey=#D3D3D3"
        S = S & "|LightPink=#FFB6C1"
        S = S & "|LightSalmon=#FFA07A"
        S = S & "|LightSeaGreen=#20B2AA"
        S = S & "|LightSkyBlue=#87CEFA"
        S = S & "|LightSlateGray=#778899"
        S = S & "|LightSlateGrey=#778899"
        S = S & "|LightSteelBlue=#B0C4DE"
        S = S & "|LightYellow=#FFFFE0"
        S = S & "|Lime=#00FF00"
        S = S & "|LimeGreen=#32CD32"
        S = S & "|Linen=#FAF0E6"
        S = S & "|Magenta=#FF00FF"
        S = S & "|Maroon=#800000"
        S = S & "|MediumAquamarine=#66CDAA"
        S = S & "|MediumBlue=#0000CD"
        S = S & "|MediumOrchid=#BA55D3"
        S = S & "|MediumPurple=#9370DB"
        S = S & "|MediumSeaGreen=#3CB371"
        S = S & "|MediumSlateBlue=#7B68EE"
        S = S & "|MediumSpringGreen=#00FA9A"
        S = S & "|MediumTurquoise=#48D1CC"
        S = S & "|MediumVioletRed=#C71585"
        S = S & "|MidnightBlue=#191970"
        S = S & "|MintCream=#F5FFFA"
        S = S & "|MistyRose=#FFE4E1"
        S = S & "|Moccasin=#FFE4B5"
        S = S & "|NavajoWhite=#FFDEAD"
        S = S & "|Navy=#000080"
        S = S & "|OldLace=#FDF5E6"
        S = S & "|Olive=#808000"
        S = S & "|OliveDrab=#6B8E23"
        S = S & "|Orange=#FFA500"
        S = S & "|OrangeRed=#FF4500"
        S = S & "|Orchid=#DA70D6"
        S = S & "|PaleGoldenrod=#EEE8AA"
        S = S & "|PaleGreen=#98FB98"
        S = S & "|PaleTurquoise=#AFEEEE"
        S = S & "|PaleVioletRed=#DB7093"
        S = S & "|PapayaWhip=#FFEFD5"
        S = S & "|PeachPuff=#FFDAB9"
        S = S & "|Peru=#CD853F"
        S = S & "|Pink=#FFC0CB"
        S = S & "|Plum=#DDA0DD"
        S = S & "|PowderBlue=#B0E0E6"
        S = S & "|Purple=#800080"
        S = S & "|Red=#FF0000"
        S = S & "|RosyBrown=#BC8F8F"
        S = S & "|RoyalBlue=#4169E1"
        S = S & "|SaddleBrown=#8B4513"
        S = S & "|Salmon=#FA8072"
        S = S & "|SandyBrown=#F4A460"
        S = S & "|SeaGreen=#2E8B57"
        S = S & "|Seashell=#FFF5EE"
        S = S & "|Sienna=#A0522D"
        S = S & "|Silver=#C0C0C0"
        S = S & "|SkyBlue=#87CEEB"
        S = S & "|SlateBlue=#6A5ACD"
        S = S & "|SlateGray=#708090"
        S = S & "|SlateGrey=#708090"
        S = S & "|Snow=#FFFAFA"
        S = S & "|SpringGreen=#00FF7F"
        S = S & "|SteelBlue=#4682B4"
        S = S & "|Tan=#D2B48C"
        S = S & "|Teal=#008080"
        S = S & "|Thistle=#D8BFD8"
        S = S & "|Tomato=#FF6347"
        S = S & "|Turquoise=#40E0D0"
        S = S & "|Violet=#EE82EE"
        S = S & "|Wheat=#F5DEB3"
        S = S & "|White=#FFFFFF"
        S = S & "|WhiteSmoke=#F5F5F5"
        S = S & "|Yellow=#FFFF00"
        S = S & "|YellowGreen=#9ACD32"

        Return S

    End Function

#End Region

#Region "Vba And Sql Functions"

    ''' <summary>
    ''' Makes a case-insensitive whole-token test against a tilde-delimited list. The list holds SQL
    ''' and T-SQL keywords, database-object words and the VBA function names. Empty input returns
    ''' False before the list is built.
    ''' </summary>
    Public Function IsReservedWord(sText As String, Optional ByVal bWhenAddField As Boolean = False) As Boolean
        On Error Resume Next

        If sText = "" Then
            Return False
        End If

        Dim sWordsList As String
        ' Duplicate entries such as FLOAT4 or NUMBER are harmless because a single hit is enough.
        ' Entries with a space or hyphen ("GROUP BY", "END-EXEC") match only when sText is exactly
        ' that text.
        sWordsList = "ABSOLUTE~ACTION~ADD~ADMINDB~ALL~ALLOCATE~Alphanumeric~ALTER~AND~ANY~Application~ARE~AS~ASC~ASSERTION~Assistant~AT" & _
                     "~AUTHORIZATION~AUTOINCREMENT~Avg~BAND~BEGIN~BETWEEN~BINARY~BIT_LENGTH~BIT~BNOT~BOOLEAN~BOR~BOTH~BXOR~BY~BYTE" & _
                     "~CASCADE~CASCADED~CASE~CAST~CATALOG~CHAR~CHARACTER~CHAR_LENGTH~CHAR~CHARACTER_LENGTH~CHARACTER~CHECK~CLOSE" & _
                     "~COALESCE~COLLATE~COLLATION~COLUMN~COMMIT~COMP~CompactDatabase~COMPRESSION~CONNECT~CONNECTION~CONSTRAINT" & _
                     "~CONSTRAINTS~Container~CONTINUE~CONVERT~CORRESPONDING~Count~COUNTER~CREATE~CreateDatabase~CREATEDB~CreateField" & _
                     "~CreateGroup~CreateIndex~CreateObject~CreateProperty~CreateRelation~CreateTableDef~CreateUser~CreateWorkspace" & _
                     "~CROSS~CURRENCY~CURRENT_DATE~CURRENT_TIME~CURRENT_TIMESTAMP~CURRENT_USER~CURRENT~CurrentUser~CURSOR" & _
                     "~DATABASE~DATE~DATETIME~DAY~DEALLOCATE~DEC~DECIMAL~DECLARE~DEFAULT~DEFERRABLE~DEFERRED~DELETE~DESC~DESCRIBE" & _
                     "~DESCRIPTOR~DIAGNOSTICS~DISALLOW~DISCONNECT~DISTINCT~DISTINCTROW~DOMAIN~DOUBLE~DROP" & _
                     "~Echo~Else~End~END-EXEC~Eqv~Error~ESCAPE~EXCEPT~EXCEPTION~EXCLUSIVECONNECT~EXEC~EXECUTE~EXISTS~Exit~EXTERNAL" & _
                     "~EXTRACT~FALSE~FETCH~Field~Fields~FillCache~FIRST~FLOAT~FLOAT4~FLOAT8~FLOAT~FLOAT4~FLOAT8~FOR~FOREIGN~Form~Forms" & _
                     "~FOUND~FROM~Full~FUNCTION~GENERAL~GET~GetObject~GetOption~GLOBAL~GO~GOTO~GotoPage~GRANT~GROUP BY~GROUP~GUID" & _
                     "~HAVING~HOUR~IDENTITY~Idle~IEEEDOUBLE~IEEESINGLE~IEEEDOUBLE~IEEESINGLE~If~IGNORE~IMAGE~IMMEDIATE~Imp~IN~Index" & _
                     "~Indexes~INDEX~INDICATOR~INHERITABLE~ININDEX~INITIALLY~INNER~INPUT~INSENSITIVE~INSERT~InsertText~INT~INTEGER" & _
                     "~INTEGER1~INTEGER2~INTEGER3~INTEGER4~INTERSECT~INTERVAL~INTO~IS~ISOLATION~JOIN~KEY~LANGUAGE~LAST~LastModified" & _
                     "~INTEGER2LEADING~LEFT~Level~Like~LOCAL~LOGICAL~LOGICAL1~LONG~LONGBINARY~LONGTEXT~LONGCHAR~LOWER~Macro~Match" & _
                     "~Max~Min~Mod~MEMO~MIN~MINUTE~Module~MONEY~MONTH~Move~NAMES~NATIONAL~NATURAL~NCHAR~NEXT~NO~Not~Note~NewPassword" & _
                     "~NULL~NULLIF~NUMBER~NUMERIC~NUMBER~Object~OCTET_LENGTH~OFF~OFOLEOBJECT~OLEOBJECT~ON~ONONLY~OPEN~OpenRecordset" & _
                     "~OPTION~OR~ORDER~Orientation~ORORDER~Outer~OUTPUT~OVERLAPS~OWNERACCESS~PAD~Parameter~PARAMETERS~Partial" & _
                     "~PASSWORD" & _
                     "~PERCENT" & _
                     "~PIVOT~POSITION~PRECISION~PREPARE~PRESERVE~PRIMARY~PRIOR~PRIVILEGES~PROC~PROCEDURE" & _
                     "~Property~PUBLIC~Queries~Query~Quit~READ~REAL~Recalc~Recordset~REFERENCES~Refresh~RefreshLink~RegisterDatabase" & _
                     "~Relation~RELATIVE~Repaint~RepairDatabase~Report~Reports~Requery~RESTRICT~REVOKE~RIGHT~ROLLBACK~ROWS" & _
                     "~SCHEMA~SCREEN~SCROLL~SECOND~SECTION~SELECT~SELECTSCHEMA~SELECTSECURITY~SESSION_USER~SESSION~SET~SetFocus" & _
                     "~SetOption~SHORT~SINGLE~SIZE~SMALLINT~SOME~SPACE~SQL~SQLCODE~SQLERROR~SQLSTATE~StDev~StDevP~STRING~SUBSTRING~Sum" & _
                     "~SYSTEM_USER~TABLE~TableDef~TableDefs~TableID~TEMPORARY~TEXT~THEN~TIME~TIMESTAMP~TIMEZONE_HOUR~TIMEZONE_MINUTE" & _
                     "~TO~TOP~TRAILING~TRANSACTION~TRANSFORM~TRANSLATE~TRANSLATION~TRIM~TRUE~Type~UNION~UNIQUE~UNIQUEIDENTIFIER" & _
                     "~UNKNOWN~UPDATE~UPDATEIDENTITY~UPDATEOWNER~UPDATESECURITY~UPPER~USAGE~USER~USING~VALUE~VALUES~Var~VarP~VARBINARY" & _
                     "~VARCHAR~VARYING~VIEW~WHEN~WHENEVER~WHERE~WITH~WORK~Workspace~WRITE~Xor~Year~YES~YESNO~ZONE~Print" & _
                     "~BACKUP~BREAK~BROWSE~BULK~CHECKPOINT~CLUSTERED~COMPUTE~CONTAINS~CONTAINSTABLE~DBCC~DENY~DISK~DISTRIBUTED~DUMMY" & _
                     "~DUMP~ERRLVL~FILE~FILLFACTOR~FREETEXT~FREETEXTTABLE~HOLDLOCK~IDENTITY_INSERT~IDENTITYCOL~KILL~LINENO~LOAD~NOCHECK" & _
                     "~NONCLUSTERED~OFFSETS~OPENDATASOURCE~OPENQUERY~OPENROWSET~OPENXML~PLAN~RAISERROR~READTEXT~RECONFIGURE~REPLICATION" & _
                     "~RESTORE~ROWCOUNT~ROWGUIDCOL~RULE~SAVE~SETUSER~SHUTDOWN~STATISTICS~TEXTSIZE~TRAN~TRUNCATE~TSEQUAL~UPDATETEXT~USE" & _
                     "~WAITFOR~WRITETEXT~DATA"
        ' Adds a few script keywords plus the full VBA function list, so any VBA function name
        ' also counts as reserved. ConsiderConcatenations relies on this to recognise calls.
        sWordsList = sWordsList & "~SPLIT~UBOUND~LBOUND~FORMAT" &
                               "~LEN~NOW" &
                               GetVbaFunctions()


        ' InStr returns a 1-based position, or 0 when the token is absent.
        Dim iExists As Integer
        ' When a field is being added, three more words (Description, Document, NAME) are also
        ' treated as reserved.
        If bWhenAddField = True Then

            Dim sWordsListAddField As String
            sWordsListAddField = sWordsList & "~Description~Document~NAME"
            ' Wrapping both the list and the word in "~" forces whole-token matching. "DATE" finds
            ' "~DATE~", but "DAT" does not, since "~DAT~" never occurs. CompareMethod.Text makes
            ' "select" match "SELECT".
            iExists = InStr(1, "~" & sWordsListAddField & "~~", "~" & sText & "~", CompareMethod.Text)
            IsReservedWord = (iExists > 0)

        Else

            iExists = InStr(1, "~" & sWordsList & "~~", "~" & sText & "~", CompareMethod.Text)
            IsReservedWord = (iExists > 0)

        End If

    End Function

    ''' <summary>
    ''' Reports whether a word is callable and, through sFunctionType_out, which category matched
    ''' first. The order is ProgramCommand, UdfProcedure, VbaFunction, then ReservedWord. A name in
    ''' several lists reports only the earliest category.
    ''' </summary>
    Public Function IsKnownFunction(sText As String _
                              , Optional ByRef sFunctionType_out As String = ""
                              ) As Boolean
        On Error Resume Next

        ' Reset first, so the caller gets "" whenever nothing matches, even with a reused
        ' variable.
        sFunctionType_out = ""

        ' sText is passed by value, so trimming affects only this call, not the caller's string.
        sText = Trim(sText)

        Dim sFunc As String
        sFunc = sText
        Dim sProgramCommand As String = ""
        If ProgramCommandExists(sFunc, sProgramCommand) Then

            IsKnownFunction = True
            sFunctionType_out = "ProgramCommand"

        ElseIf ProcedureExists(sText) Then

            IsKnownFunction = True
            sFunctionType_out = "UdfProcedure"

        ElseIf IsVbaFunction(sText) Then

            IsKnownFunction = True
            sFunctionType_out = "VbaFunction"

        ElseIf IsReservedWord(sText, False) Then

            IsKnownFunction = True
            sFunctionType_out = "ReservedWord"

        End If

    End Function

    ''' <summary>
    ''' True only when VbaFunction is the first category IsKnownFunction matches. A VBA name that is
    ''' also a program command or a session procedure therefore returns False.
    ''' </summary>
    Public Function IsStandardVbaFunction(sText As String) As Boolean
        On Error Resume Next

        Dim sFunctionType As String = ""
        If IsKnownFunction(sText, sFunctionType) Then

            If sFunctionType = "VbaFunction" Then

                IsStandardVbaFunction = True

            End If

        End If

    End Function

    ''' <summary>
    ''' Looks the text up in GetProgramCommands' list and echoes the text back through sCommand_out
    ''' on success.
    ''' </summary>
    Public Function ProgramCommandExists(sText As String _
                                        , Optional ByRef sCommand_out As String = ""
                                        ) As Boolean

        sCommand_out = ""
        Dim bProgramCommandExists As Boolean
        Dim sProgramCommands As String
        sProgramCommands = GetProgramCommands()
        Dim iExists As Integer
        ' Matches the name when a "~" precedes it and a ";" follows it. The prepended "~" lets the
        ' first entry match, and the appended ";" lets the last entry match.
        iExists = InStr(1, "~" & sProgramCommands & ";", "~" & sText & ";", CompareMethod.Text)
        If iExists = 0 Then

            ' Second attempt accepts "~" as the terminator, covering entries delimited only by
            ' tildes.
            iExists = InStr(1, "~" & sProgramCommands & "~", "~" & sText & "~", CompareMethod.Text)

        End If

        If iExists > 0 Then

            ' The output is the caller's text, with its casing, not the casing stored in the
            ' command list.
            sCommand_out = sText
            bProgramCommandExists = True

        End If

        Return bProgramCommandExists

    End Function

    Public Function IsProgramCommand(sText As String) As Boolean
        Return ProgramCommandExists(sText)
    End Function

    ''' <summary>
    ''' Strips angle brackets, then searches for the name as a whole word. The boundary class treats
    ''' anything other than Latin or Cyrillic letters, digits and underscore as a separator.
    ''' </summary>
    Public Function IsVbaFunction(sText As String) As Boolean
        Dim sVbaFunctions As String
        sVbaFunctions = GetVbaFunctions()
        Return ContainsWholeWord(sVbaFunctions, RemoveAngles(sText, "<", ">"), False, "[!A-zА-я0-9_]", 0, "", "")
    End Function

    ''' <summary>
    ''' Reads procedure names from the current web session's "ProceduresLine" entry and searches
    ''' them the same way as IsVbaFunction. It depends on an active HttpContext; an error there is
    ''' swallowed and the result stays False.
    ''' </summary>
    Public Function ProcedureExists(sText As String) As Boolean
        On Error Resume Next
        Dim sAllProcedures As String = CStr(System.Web.HttpContext.Current.Session("ProceduresLine"))
        Dim bExists As Boolean = ContainsWholeWord(sAllProcedures, RemoveAngles(sText, "<", ">"), False, "[!A-zА-я0-9_]", 0, "", "")
        Return bExists

    End Function

    Public Function IsProgramProcedure(sText As String) As Boolean
        Return ProcedureExists(sText)
    End Function
#End Region

#Region "Parsing..."

    ''' <summary>
    ''' Converts argument text such as "('a', 5, x)" into an Object array. Variables are resolved
    ''' through dicVarsTable. There are three paths: no top-level comma, two fixed quoted-list
    ''' shapes, or a general comma split with per-piece evaluation.
    ''' </summary>
    Public Function ParseParamsIntoArray(ByVal sParameters As String _
                                       , Optional ByVal dicVarsTable As Object = Nothing _
                                       ) As Object()
        On Error Resume Next

        Dim sParam() As String
        Dim myArray() As Object
        Dim iArr As Integer
        Dim iParams As Integer
        Dim iFirstQuotePos As Integer
        Dim iSecondQuotePos As Integer
        Dim i As Integer
        Dim iParamContentLen As Integer
        Dim sParamContent As String = ""
        Dim sReturnMessage As String = ""
        Dim sVarType As String
        Dim sFunctionType As String = ""
        Dim sLeftTrim As String = ""
        Dim sRightTrim As String = ""
        Dim sBeforeDot As String
        Dim sParams As String
        sParams = sParameters
        sParams = RemoveParentheses(sParams, "(", ")")
        ' Double-quoted content is masked with X so commas inside strings are not counted or
        ' split. Positions and lengths taken from this masked copy are applied to the unmasked
        ' sParams, so masking must keep the length unchanged.
        Dim sSingleParamsLine As String = ReplaceContentInQuotesWithChars(sParams, True, """", "X", False)
        iParams = SubstringCount(sSingleParamsLine, ",", False, Nothing)
        ' No comma outside double quotes means the result has exactly one element.
        If iParams = 0 Then
            ReDim Preserve myArray(0)
            If IsExpression(sParams, False, "", "", "") Then

                ' A lone call such as "Len(x)" to a known function is handled here. Its argument
                ' is parsed recursively and the function is applied to that argument's first
                ' value.
                If EndsWith(sParams, ")", False) And IsKnownFunction(BeforeParenthesis(sParams, "(", ""), sFunctionType) Then

                    ' An empty call like "Foo()" returns the one-element array with its element
                    ' left as Nothing.
                    If EndsWith(sParams, "()", False) Then

                        Return myArray

                    Else

                        ' Only a single-argument call reaches here, since a comma would have sent
                        ' the text down the split path.
                        sBeforeDot = GetContentInParenthesis(sParams, "(", ")", False)
                        Debug.Assert(Not Contains(sBeforeDot, ",", False, 0))

                        myArray = ParseParamsIntoArray(sBeforeDot, dicVarsTable)
                        myArray(0) = MyCallByNameStandardVbaFunction(BeforeParenthesis(sParams, "(", ""), myArray(0), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                    End If

                Else

                    myArray(0) = sParams

                End If

            Else

                ' Non-expression text is looked up in the variable table by exact text; when
                ' absent, the raw text itself becomes the value.
                If DicItemExists(dicVarsTable, sParams) Then

                    myArray(0) = dicVarsTable(sParams)

                Else

                    myArray(0) = sParams

                End If

            End If

        ElseIf sSingleParamsLine Like "'*', '*'" And iParams = 1 Then

            iFirstQuotePos = InStr(sSingleParamsLine, "', '")
            ReDim Preserve myArray(1)
            myArray(0) = RemoveQuotes(Trim(Left(sParams, iFirstQuotePos)), False, False)
            myArray(1) = RemoveQuotes(Trim(Mid(sParams, iFirstQuotePos + 2)), False, False)

        ElseIf sSingleParamsLine Like "'*', '*', '*'" And iParams = 2 Then

            iFirstQuotePos = InStr(sSingleParamsLine, "', '")
            iSecondQuotePos = InStr(iFirstQuotePos + 1, sSingleParamsLine, "', '")
            ReDim Preserve myArray(2)
            myArray(0) = RemoveQuotes(Trim(Left(sParams, iFirstQuotePos)), False, False)
            myArray(1) = RemoveQuotes(Trim(MyMid(sParams, iFirstQuotePos + 2, iSecondQuotePos, False)), False, False)
            myArray(2) = RemoveQuotes(Trim(Mid(sParams, iSecondQuotePos + 2)), False, False)

        Else

            ' Starting at -1 makes the first increment address index 0.
            iArr = -1

            sParam = Split(sSingleParamsLine, ",")

            ' Each piece's trimmed length comes from the masked split, and that many characters
            ' are cut from the front of the remaining original text. This assumes each comma
            ' directly follows its piece. With "'x', 5", the first pass takes "'x'" (length 3) and
            ' the remainder becomes "5".
            For i = 0 To UBound(sParam)

                sParam(i) = Trim(sParam(i))
                iParamContentLen = Len(sParam(i))
                sParamContent = Left(sParams, iParamContentLen)
                ' Pieces that start or end with an apostrophe are first folded through
                ' ConsiderConcatenations. For example, "'a' & 'b'" becomes ab before the literal
                ' checks below.
                If StartsWith(sParamContent, "'", False) Or EndsWith(sParamContent, "'", False) Then

                    sParamContent = ConsiderConcatenations(sParamContent, "&", dicVarsTable)

                End If
                iArr = iArr + 1
                ReDim Preserve myArray(iArr)

                ' Pieces matching CDB.CON get no assignment, so their slot stays Nothing.
                If LikesAny(sParamContent, False, New String() {"CDB.CON", "'CDB.CON'"}) Then

                ElseIf IsInQuotes(sParamContent, True, True) Then

                    myArray(iArr) = RemoveQuotes(sParamContent, False, False)

                ElseIf IsInSharps(sParamContent) Then

                    myArray(iArr) = RemoveSurround(sParamContent, """", "'", "#")

                ElseIf sParamContent Like "vb[A-Z][A-Za-z]*" And Not ContainsSpaces(sParamContent) Then

                    sParamContent = EvalVbConstant(sParamContent)
                    myArray(iArr) = sParamContent

                ElseIf IsNumeric(sParamContent) Then

                    ' Numeric text is converted to a number, so "5" is stored as a number rather
                    ' than a string.
                    myArray(iArr) = MyCNumeric(sParamContent, 0)

                Else

                    ' A known variable name is replaced by its stored value.
                    If DicItemExists(dicVarsTable, sParamContent) Then

                        sParamContent = dicVarsTable(sParamContent)

                    Else

                        ' Text with both parentheses, when not a known variable, is stored as
                        ' written.
                        If ContainsAll(sParamContent, New String() {"(", ")"}) Then

                            If DicItemExists(dicVarsTable, BeforeSubstr(sParamContent, "(", False, 1, True, True, False, 0)) Then

                                sVarType = TypeName(dicVarsTable(BeforeSubstr(sParamContent, "(", False, 1, True, True, False, 0)))

                                If sVarType = "Recordset" Then

                                End If

                            End If

                        Else

                            ' Now and Now() pass through unchanged as text.
                            If LikesAny(sParamContent, False, New String() {"Now", "Now()"}) Then

                                Debug.Assert(True)

                            Else

                                If IsExpression(sParamContent, False, "", "", "") Then

                                    ' For a simple comparison such as "a = b", the call returns
                                    ' the two operands and the operator through its ByRef
                                    ' arguments. CompareTwoValues then evaluates them, and that
                                    ' result replaces the piece.
                                    If IsSimpleBooleanExpression(sParamContent _
                                          , False _
                                          , sRightTrim _
                                          , sLeftTrim _
                                          , sReturnMessage _
                                          ) Then

                                        sParamContent = CompareTwoValues(sLeftTrim _
                                          , sReturnMessage _
                                          , sRightTrim _
                                          , "" _
                                          , False _
                                          , Nothing _
                                          )

                                    ElseIf sParamContent Like "vb[A-Z][A-Za-z]*" Then

                                        sParamContent = EvalVbConstant(sParamContent)

                                    Else

                                        Debug.Assert(Day(Now) = 8)

                                    End If

                                End If

                            End If

                        End If

                    End If

                    ' Stores whatever the branches above produced; text matching none of them is
                    ' kept as trimmed source.
                    myArray(iArr) = sParamContent

                End If

                ' Skips the consumed piece plus its comma (+2 moves past the last character and
                ' the comma) and trims, so the next piece starts at the front.
                sParams = Trim(Mid(sParams, iParamContentLen + 2))

            Next
        End If


        Return myArray
    End Function

    ''' <summary>
    ''' Evaluates an expression joined by the concatenation character into a single string. Each
    ''' part is resolved: a constant is evaluated, a variable is looked up, quotes are removed,
    ''' Trim(...) is unwrapped, and a call to a listed function is executed. The parts are then
    ''' joined with no separator. Text without the character is returned unchanged.
    ''' </summary>
    Public Function ConsiderConcatenations(ByVal sCodeLine As String _
                                         , Optional ByVal sConcatenationChar As String = "&" _
                                         , Optional ByVal dicVarsTable As Object = Nothing
                                         ) As String
        On Error Resume Next

        Dim i As Integer
        Dim sConcat() As String
        Dim sBeforeParenthesis As String
        Dim sParamContent As String
        Dim sReturnMessage As String
        Dim sConcatenatedParts As String = ""
        ' The test uses raw text, so an & inside quotes also leads into the split path. There the
        ' masking below keeps that & from splitting.
        If InStr(1, sCodeLine, sConcatenationChar) > 0 Then

            ' The split positions come from a copy whose apostrophe- and double-quoted contents
            ' are masked. "'a&b' & x" therefore splits into "'a&b'" and "x" only.
            sConcat = MySplitEx(MyTrim(sCodeLine, ""), sConcatenationChar, , , , ReplaceContentInQuotesWithChars(ReplaceContentInQuotesWithChars(MyTrim(sCodeLine, ""), True, "'", "X"), True, """", "X"))

            For i = 0 To UBound(sConcat)

                sReturnMessage = Trim(sConcat(i))

                ' Constants are resolved before variables. A value fetched from the table is then
                ' checked for quotes like a literal.
                If IsVbConstant(sReturnMessage) Then

                    sReturnMessage = EvalVbConstant(sReturnMessage)

                ElseIf DicItemExists(dicVarsTable, sReturnMessage) Then

                    sReturnMessage = dicVarsTable(sReturnMessage)

                End If

                If IsInApostrophe(sReturnMessage, True) Then

                    sReturnMessage = RemoveQuotes(sReturnMessage, False, False)

                ElseIf IsInDblQuotes(sReturnMessage, True) Then

                    sReturnMessage = RemoveQuotes(sReturnMessage, False, False)

                ElseIf ContainsParenthesis(sReturnMessage, "(", ")") Then

                    ' A Trim(...) call is not executed; its parenthesised content is taken and any
                    ' quotes around it are removed.
                    If StartsWith(sReturnMessage, "Trim(", False) Then

                        sReturnMessage = GetContentInParenthesis(sReturnMessage, "(", ")", False)
                        sReturnMessage = RemoveQuotes(sReturnMessage, False, False)

                    ElseIf IsReservedWord(BeforeSubstr(sReturnMessage, "(", False, 1, True, True, False, 0), False) Then

                        sBeforeParenthesis = BeforeSubstr(sReturnMessage, "(", False, 1, True, True, False, 0)
                        sParamContent = GetContentInParenthesis(sReturnMessage, "(", ")", False)
                        sParamContent = RemoveQuotes(sParamContent, False, False)
                        sReturnMessage = MyCallByNameStandardVbaFunction(sBeforeParenthesis _
                                                                       , sParamContent _
                                                                       , Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing _
                                                                       , Nothing, Nothing, Nothing, Nothing, Nothing, Nothing _
                                                                       )

                    Else

                        Debug.Assert(True)

                    End If

                End If

                ' Parts are appended directly. "'a' & 'b'" yields ab, and unrecognised parts are
                ' appended as their trimmed text.
                sConcatenatedParts = sConcatenatedParts & sReturnMessage

            Next

        Else

            sConcatenatedParts = sCodeLine

        End If

        ConsiderConcatenations = sConcatenatedParts

    End Function


#End Region



End Module
