' Stand-in for System.Data.OleDb (OLE DB: the Jet 4.0 provider for Access files and SQLOLEDB /
' SQLNCLI for SQL Server), whose Mono build throws "OleDb is not implemented" for every connection
' and command. Only the members that the code calls, handed on to Mono.Data.Sqlite:
' - "Provider=Microsoft.Jet.OLEDB.4.0;data source=FILE" opens FILE as an SQLite database;
' - a SQL Server string (Provider=SQLOLEDB/SQLNCLI; Server or Data Source; Initial Catalog or
'   Database; login) opens <catalog>.db in the folder that the environment variable
'   MSSQL_DB_FOLDER names (the current folder when it is not set); a catalog that isn't there
'   fails as a refused connection would. The server name and login are not checked.
' Jet and T-SQL text is translated by JetSql.Translate as far as the code needs.

Public Class OleDbConnection
    Implements IDisposable

    Friend Inner As Mono.Data.Sqlite.SqliteConnection
    Private m_sConnectionString As String = ""
    Private m_sDataSource As String = ""

    Shared Sub New()
        For Each oType As Type In {GetType(JetLike), GetType(JetNow), GetType(JetIIf), GetType(JetVal), GetType(JetMid), GetType(JetRight), GetType(JetInStr), GetType(JetLen)}
            Mono.Data.Sqlite.SqliteFunction.RegisterFunction(oType)
        Next
    End Sub

    Public Property ConnectionString As String
        Get
            Return m_sConnectionString
        End Get
        Set(ByVal value As String)
            m_sConnectionString = value
        End Set
    End Property

    Public ReadOnly Property DataSource As String
        Get
            Return m_sDataSource
        End Get
    End Property

    Public ReadOnly Property State As ConnectionState
        Get
            If Inner IsNot Nothing AndAlso Inner.State = ConnectionState.Open Then Return ConnectionState.Open
            Return ConnectionState.Closed
        End Get
    End Property

    ' Returns the SQLite file that the connection string names.
    Friend Shared Function DbFile(ByVal sConnectionString As String, Optional ByRef sDataSource_out As String = "") As String
        Dim oBuilder As New System.Data.Common.DbConnectionStringBuilder
        oBuilder.ConnectionString = sConnectionString
        Dim sProvider As String = Val2(oBuilder, "Provider"), sFile As String
        sDataSource_out = Val2(oBuilder, "Data Source")
        If sProvider Like "*Jet*" Or sProvider Like "*ACE*" Then
            sFile = sDataSource_out
            If Not System.IO.File.Exists(sFile) Then Throw New System.IO.FileNotFoundException("Could not find file '" & sFile & "'.", sFile)
        Else
            If sDataSource_out = "" Then sDataSource_out = Val2(oBuilder, "Server")
            Dim sCatalog As String = Val2(oBuilder, "Initial Catalog")
            If sCatalog = "" Then sCatalog = Val2(oBuilder, "Database")
            Dim sFolder As String = Environment.GetEnvironmentVariable("MSSQL_DB_FOLDER")
            If sFolder = "" Then sFolder = System.IO.Directory.GetCurrentDirectory()
            sFile = System.IO.Path.Combine(sFolder, sCatalog & ".db")
            If sCatalog = "" Or Not System.IO.File.Exists(sFile) Then
                Throw New InvalidOperationException("[DBNETLIB][ConnectionOpen (Connect()).]SQL Server does not exist or access denied. Cannot open database """ & sCatalog & """ requested by the login.")
            End If
        End If
        Return sFile.Replace("\"c, System.IO.Path.DirectorySeparatorChar)
    End Function

    Private Shared Function Val2(ByVal oBuilder As System.Data.Common.DbConnectionStringBuilder, ByVal sKey As String) As String
        Dim v As Object = Nothing
        If oBuilder.TryGetValue(sKey, v) Then Return Trim(CStr(v))
        Return ""
    End Function

    Public Sub Open()
        If State = ConnectionState.Open Then Throw New InvalidOperationException("The connection is already Open (state=Open).")
        Dim sFile As String = DbFile(m_sConnectionString, m_sDataSource)
        Inner = New Mono.Data.Sqlite.SqliteConnection("Data Source=" & sFile & ";FailIfMissing=True")
        Inner.Open()
    End Sub

    Public Sub Close()
        If Inner IsNot Nothing Then Inner.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub

    ' The schema rowsets TABLES, COLUMNS and INDEXES with the columns the code reads.
    Public Function GetSchema(ByVal sCollection As String) As DataTable
        Dim dt As New DataTable(sCollection), dtMaster As DataTable = SqliteSchema.Objects(Inner)
        Select Case UCase(sCollection)
            Case "TABLES"
                dt.Columns.Add("TABLE_NAME") : dt.Columns.Add("TABLE_TYPE")
                For Each r As DataRow In dtMaster.Rows
                    dt.Rows.Add(r("name"), UCase(r("type")))
                Next
            Case "COLUMNS"
                dt.Columns.Add("TABLE_NAME") : dt.Columns.Add("COLUMN_NAME") : dt.Columns.Add("ORDINAL_POSITION", GetType(Long)) : dt.Columns.Add("DATA_TYPE", GetType(Integer))
                For Each r As DataRow In dtMaster.Rows
                    For Each c As DataRow In SqliteSchema.Columns(Inner, r("name")).Rows
                        Dim iType As Integer = SqliteSchema.AdoType(c("type"))
                        ' OLE DB's schema names text and memo alike as WChar, binaries as Binary.
                        If iType = ADODB.DataTypeEnum.adVarWChar Or iType = ADODB.DataTypeEnum.adLongVarWChar Then iType = ADODB.DataTypeEnum.adWChar
                        If iType = ADODB.DataTypeEnum.adLongVarBinary Then iType = ADODB.DataTypeEnum.adBinary
                        dt.Rows.Add(r("name"), c("name"), c("cid") + 1, iType)
                    Next
                Next
            Case "INDEXES"
                dt.Columns.Add("TABLE_NAME") : dt.Columns.Add("INDEX_NAME") : dt.Columns.Add("COLUMN_NAME")
                For Each r As DataRow In dtMaster.Rows
                    For Each i As DataRow In SqliteSchema.Pragma(Inner, "index_list", r("name")).Rows
                        For Each c As DataRow In SqliteSchema.Pragma(Inner, "index_info", i("name")).Rows
                            dt.Rows.Add(r("name"), i("name"), c("name"))
                        Next
                    Next
                Next
            Case Else
                Throw New ArgumentException("The requested collection (" & sCollection & ") is not defined.")
        End Select
        Return dt
    End Function

End Class

' Only the type: nothing in the code begins a transaction; a command hands on the one it is given.
Public Class OleDbTransaction
    Friend Inner As Mono.Data.Sqlite.SqliteTransaction
End Class

Public Class OleDbParameter
    Public Property ParameterName As String = ""
    Public Property OleDbType As System.Data.OleDb.OleDbType
    Public Property Size As Integer
    Public Property Direction As ParameterDirection = ParameterDirection.Input
    Public Property IsNullable As Boolean
    Public Property Precision As Byte
    Public Property Scale As Byte
    Public Property SourceColumn As String = ""
    Public Property SourceVersion As DataRowVersion = DataRowVersion.Current
    Public Property Value As Object
End Class

Public Class OleDbParameterCollection
    Inherits System.Collections.ObjectModel.Collection(Of OleDbParameter)

    Public Function AddWithValue(ByVal sParameterName As String, ByVal vValue As Object) As OleDbParameter
        Dim oParameter As New OleDbParameter With {.ParameterName = sParameterName, .Value = vValue}
        Add(oParameter)
        Return oParameter
    End Function
End Class

Public Class OleDbCommand
    Implements IDisposable

    Public Property CommandText As String = ""
    Public Property Connection As OleDbConnection
    Public Property Transaction As OleDbTransaction
    Public ReadOnly Property Parameters As New OleDbParameterCollection

    Public Sub New()
    End Sub

    Public Sub New(ByVal sCommandText As String, ByVal oConnection As OleDbConnection)
        CommandText = sCommandText
        Connection = oConnection
    End Sub

    ' The SQLite command for the translated text; parameters bind by position, as OLE DB binds them.
    Friend Function MakeInner() As Mono.Data.Sqlite.SqliteCommand
        If Connection Is Nothing OrElse Connection.State <> ConnectionState.Open Then
            Throw New InvalidOperationException("ExecuteReader requires an open and available Connection. The connection's current state is closed.")
        End If
        Dim iCount As Integer
        Dim oCmd As New Mono.Data.Sqlite.SqliteCommand(JetMakeTable.Translate(JetSql.Translate(CommandText, iCount), Connection.Inner), Connection.Inner)
        If Transaction IsNot Nothing Then oCmd.Transaction = Transaction.Inner
        For i As Integer = 1 To Math.Min(iCount, Parameters.Count)
            oCmd.Parameters.AddWithValue("@p" & i, Parameters(i - 1).Value)
        Next
        Return oCmd
    End Function

    Public Function ExecuteNonQuery() As Integer
        Using oCmd As Mono.Data.Sqlite.SqliteCommand = MakeInner()
            Return oCmd.ExecuteNonQuery()
        End Using
    End Function

    Public Function ExecuteScalar() As Object
        Using oCmd As Mono.Data.Sqlite.SqliteCommand = MakeInner()
            Return oCmd.ExecuteScalar()
        End Using
    End Function

    Public Function ExecuteReader() As OleDbDataReader
        Return New OleDbDataReader(MakeInner().ExecuteReader())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class


Public Class OleDbDataReader
    Private ReadOnly m_oInner As Mono.Data.Sqlite.SqliteDataReader

    Friend Sub New(ByVal oInner As Mono.Data.Sqlite.SqliteDataReader)
        m_oInner = oInner
    End Sub

    Public Function Read() As Boolean
        Return m_oInner.Read()
    End Function

    Public ReadOnly Property HasRows As Boolean
        Get
            Return m_oInner.HasRows
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal i As Integer) As Object
        Get
            Return m_oInner.GetValue(i)
        End Get
    End Property

    Public ReadOnly Property RecordsAffected As Integer
        Get
            Return m_oInner.RecordsAffected
        End Get
    End Property

    ' The .NET name of the column's type (Int32, String, DateTime, ...).
    Public Function GetDataTypeName(ByVal i As Integer) As String
        Return m_oInner.GetFieldType(i).Name
    End Function

    Public ReadOnly Property IsClosed As Boolean
        Get
            Return m_oInner.IsClosed
        End Get
    End Property

    Public Sub Close()
        m_oInner.Close()
    End Sub

End Class

Public Class OleDbDataAdapter
    Public Property SelectCommand As OleDbCommand

    Public Function Fill(ByVal ds As DataSet) As Integer
        Dim dt As DataTable = IIf(ds.Tables.Contains("Table"), ds.Tables("Table"), New DataTable("Table"))
        Fill = Fill(dt)
        If dt.DataSet Is Nothing And dt.Columns.Count > 0 Then ds.Tables.Add(dt)
    End Function

    ' SQLite types a column without a declared type (a calculated one) by its first row: when that
    ' value is whole the column is made Double, so that later values keep their decimals.
    Public Function Fill(ByVal dt As DataTable) As Integer
        Using oReader As Mono.Data.Sqlite.SqliteDataReader = SelectCommand.MakeInner().ExecuteReader()
            Dim oRetype As ComponentModel.CollectionChangeEventHandler =
                Sub(oSender, e)
                    Dim oCol As DataColumn = e.Element
                    If e.Action = ComponentModel.CollectionChangeAction.Add AndAlso oCol.DataType Is GetType(Long) AndAlso oCol.Ordinal < oReader.FieldCount AndAlso oReader.GetName(oCol.Ordinal) = oCol.ColumnName AndAlso oReader.GetDataTypeName(oCol.Ordinal) = "" Then oCol.DataType = GetType(Double)
                End Sub
            AddHandler dt.Columns.CollectionChanged, oRetype
            Fill = New ReaderAdapter().FillFrom(dt, oReader)
            RemoveHandler dt.Columns.CollectionChanged, oRetype
        End Using
    End Function

    ' A data adapter that fills from a reader already open.
    Private Class ReaderAdapter
        Inherits System.Data.Common.DbDataAdapter

        Function FillFrom(ByVal dt As DataTable, ByVal oReader As IDataReader) As Integer
            Return Fill({dt}, oReader, 0, 0)
        End Function
    End Class

End Class

' Jet's and T-SQL's text in SQLite's words.
Friend Module JetSql

    ' Double-quoted strings become single-quoted, #date# a date string, & becomes ||, TOP n a
    ' LIMIT n at the end, @@IDENTITY last_insert_rowid(), Jet's WITH IGNORE NULL goes (SQLite's
    ' unique indexes let NULLs repeat); ? and @name parameters are numbered
    ' @p1, @p2, ... in order (iParams_out counts them). [Names] and LIKE (through the registered
    ' like()) are SQLite's own, Now() and IIf() are registered functions.
    Function Translate(ByVal sSql As String, ByRef iParams_out As Integer) As String
        Dim sb As New System.Text.StringBuilder, i As Integer = 0, n As Integer = Len(sSql), sLimit As String = ""
        iParams_out = 0
        Do While i < n
            Dim c As Char = sSql(i), j As Integer
            If c = "'"c Or c = """"c Then
                Dim sLit As New System.Text.StringBuilder
                j = i + 1
                Do While j < n
                    If sSql(j) = c Then
                        If j + 1 < n AndAlso sSql(j + 1) = c Then
                            j += 1
                        Else
                            Exit Do
                        End If
                    End If
                    sLit.Append(sSql(j))
                    j += 1
                Loop
                sb.Append("'").Append(sLit.ToString.Replace("'", "''")).Append("'")
                i = j + 1
            ElseIf c = "["c Then
                j = sSql.IndexOf("]"c, i)
                If j < 0 Then j = n - 1
                sb.Append(sSql, i, j - i + 1)
                i = j + 1
            ElseIf c = "#"c Then
                j = sSql.IndexOf("#"c, i + 1)
                Dim d As Date
                If j > 0 AndAlso Date.TryParse(sSql.Substring(i + 1, j - i - 1), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then
                    sb.Append("'").Append(d.ToString("yyyy-MM-dd HH:mm:ss")).Append("'")
                    i = j + 1
                Else
                    sb.Append(c)
                    i += 1
                End If
            ElseIf c = "&"c Then
                sb.Append("||")
                i += 1
            ElseIf c = "?"c Or c = "@"c Or Char.IsLetter(c) Or c = "_"c Then
                j = i + 1
                Do While j < n AndAlso (Char.IsLetterOrDigit(sSql(j)) Or sSql(j) = "_"c Or sSql(j) = "@"c)
                    j += 1
                Loop
                Dim sWord As String = sSql.Substring(i, j - i)
                If UCase(sWord) = "@@IDENTITY" Then
                    sb.Append("last_insert_rowid()")
                ElseIf c = "?"c Or c = "@"c Then
                    iParams_out += 1
                    sb.Append("@p" & iParams_out)
                    j = i + IIf(c = "?"c, 1, Len(sWord))
                ElseIf UCase(sWord) = "TOP" AndAlso System.Text.RegularExpressions.Regex.IsMatch(sSql.Substring(j), "^\s+\d+\s") Then
                    Dim m = System.Text.RegularExpressions.Regex.Match(sSql.Substring(j), "^\s+(\d+)")
                    sLimit = m.Groups(1).Value
                    j += m.Length
                ElseIf UCase(sWord) = "RIGHT" AndAlso j < n AndAlso sSql(j) = "("c Then
                    sb.Append("RightText")
                Else
                    sb.Append(sWord)
                End If
                i = j
            Else
                sb.Append(c)
                i += 1
            End If
        Loop
        Dim sResult As String = sb.ToString
        sResult = System.Text.RegularExpressions.Regex.Replace(sResult, "\s+WITH\s+IGNORE\s+NULL\b", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        ' Jet's DDL: an AutoIncrement key column is SQLite's INTEGER PRIMARY KEY AUTOINCREMENT; WITH COMP (Unicode compression) goes.
        sResult = System.Text.RegularExpressions.Regex.Replace(sResult, "([\]\w]\s+)(AutoIncrement|COUNTER)(\s+CONSTRAINT\s+\w+)?\s+PRIMARY\s+KEY\b", "$1INTEGER PRIMARY KEY AUTOINCREMENT", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        sResult = System.Text.RegularExpressions.Regex.Replace(sResult, "\s+WITH\s+COMP(RESSION)?\b", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        ' MEMO would give the column SQLite's numeric affinity ("0.00" kept as 0): LONGTEXT keeps text.
        If sResult Like "[Cc][Rr][Ee][Aa][Tt][Ee] *" Or sResult Like "[Aa][Ll][Tt][Ee][Rr] *" Then sResult = System.Text.RegularExpressions.Regex.Replace(sResult, "\bMEMO\b(?![^\[]*\])", "LONGTEXT", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        If sLimit > "" Then sResult = sResult.TrimEnd(" "c, ";"c, vbCr, vbLf) & " LIMIT " & sLimit
        Return sResult
    End Function

    ' A Jet or T-SQL LIKE pattern as a regular expression: * and % any run, ? and _ one character,
    ' # a digit, [...] and [!...] character lists.
    Function LikeRegex(ByVal sPattern As String) As String
        Dim sb As New System.Text.StringBuilder("^")
        Dim i As Integer = 0
        Do While i < Len(sPattern)
            Dim c As Char = sPattern(i)
            Select Case c
                Case "*"c, "%"c : sb.Append(".*")
                Case "?"c, "_"c : sb.Append(".")
                Case "#"c : sb.Append("\d")
                Case "["c
                    Dim j As Integer = sPattern.IndexOf("]"c, i + 1)
                    If j < 0 Then
                        sb.Append("\[")
                    Else
                        Dim sList As String = sPattern.Substring(i + 1, j - i - 1)
                        If sList.StartsWith("!") Then sList = "^" & sList.Substring(1)
                        sb.Append("[").Append(sList.Replace("\", "\\")).Append("]")
                        i = j
                    End If
                Case Else : sb.Append(System.Text.RegularExpressions.Regex.Escape(c))
            End Select
            i += 1
        Loop
        Return sb.Append("$").ToString
    End Function

End Module

<Mono.Data.Sqlite.SqliteFunction(Name:="like", Arguments:=2, FuncType:=Mono.Data.Sqlite.FunctionType.Scalar)>
Friend Class JetLike
    Inherits Mono.Data.Sqlite.SqliteFunction

    ' like(pattern, value), as SQLite calls it for "value LIKE pattern".
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If IsDBNull(args(0)) Or IsDBNull(args(1)) Then Return DBNull.Value
        Return IIf(System.Text.RegularExpressions.Regex.IsMatch(CStr(args(1)), JetSql.LikeRegex(CStr(args(0))), System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline), 1, 0)
    End Function
End Class

<Mono.Data.Sqlite.SqliteFunction(Name:="Now", Arguments:=0, FuncType:=Mono.Data.Sqlite.FunctionType.Scalar)>
Friend Class JetNow
    Inherits Mono.Data.Sqlite.SqliteFunction

    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
    End Function
End Class

<Mono.Data.Sqlite.SqliteFunction(Name:="IIf", Arguments:=3, FuncType:=Mono.Data.Sqlite.FunctionType.Scalar)>
Friend Class JetIIf
    Inherits Mono.Data.Sqlite.SqliteFunction

    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If Not IsDBNull(args(0)) AndAlso Val(CStr(args(0))) <> 0 Then Return args(1)
        Return args(2)
    End Function
End Class

' Val(text), Mid(text, start[, length]) and Right(text, length) as VBA's (RIGHT is SQLite's join
' keyword, so Right( becomes RightText(.
<Mono.Data.Sqlite.SqliteFunction(Name:="Val", Arguments:=1, FuncType:=Mono.Data.Sqlite.FunctionType.Scalar)>
Friend Class JetVal
    Inherits Mono.Data.Sqlite.SqliteFunction

    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Return Val(CStr(args(0) & ""))
    End Function
End Class

<Mono.Data.Sqlite.SqliteFunction(Name:="Mid", Arguments:=-1, FuncType:=Mono.Data.Sqlite.FunctionType.Scalar)>
Friend Class JetMid
    Inherits Mono.Data.Sqlite.SqliteFunction

    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If IsDBNull(args(0)) Then Return DBNull.Value
        If args.Length > 2 Then Return Mid(CStr(args(0)), CInt(args(1)), CInt(args(2)))
        Return Mid(CStr(args(0)), CInt(args(1)))
    End Function
End Class

<Mono.Data.Sqlite.SqliteFunction(Name:="RightText", Arguments:=2, FuncType:=Mono.Data.Sqlite.FunctionType.Scalar)>
Friend Class JetRight
    Inherits Mono.Data.Sqlite.SqliteFunction

    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If IsDBNull(args(0)) Then Return DBNull.Value
        Return Right(CStr(args(0)), CInt(args(1)))
    End Function
End Class

' Jet's Len(text), Null for Null.
<Mono.Data.Sqlite.SqliteFunction(Name:="Len", Arguments:=1, FuncType:=Mono.Data.Sqlite.FunctionType.Scalar)>
Friend Class JetLen
    Inherits Mono.Data.Sqlite.SqliteFunction

    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If IsDBNull(args(0)) Then Return DBNull.Value
        Return Len(CStr(args(0)))
    End Function
End Class

' Jet's InStr(start, text, sought); SQLite's own instr(text, sought) stays for two arguments.
<Mono.Data.Sqlite.SqliteFunction(Name:="InStr", Arguments:=3, FuncType:=Mono.Data.Sqlite.FunctionType.Scalar)>
Friend Class JetInStr
    Inherits Mono.Data.Sqlite.SqliteFunction

    Public Overrides Function Invoke(ByVal args() As Object) As Object
        If IsDBNull(args(1)) Or IsDBNull(args(2)) Then Return DBNull.Value
        Return InStr(CInt(args(0)), CStr(args(1)), CStr(args(2)))
    End Function
End Class

' The schema of an SQLite file, from sqlite_master and pragmas; shared by the OLE DB, ADOX and DAO
' stand-ins.
Friend Module SqliteSchema

    ' Tables and views (name, type, sql), the SQLite's own left out.
    Function Objects(ByVal oCon As Mono.Data.Sqlite.SqliteConnection) As DataTable
        Return Query(oCon, "SELECT name, type, sql FROM sqlite_master WHERE type IN ('table', 'view') AND substr(name, 1, 7) <> 'sqlite_' ORDER BY name")
    End Function

    ' Columns of a table or view: cid, name, type, notnull, dflt_value, pk.
    Function Columns(ByVal oCon As Mono.Data.Sqlite.SqliteConnection, ByVal sTable As String) As DataTable
        Return Pragma(oCon, "table_info", sTable)
    End Function

    Function Pragma(ByVal oCon As Mono.Data.Sqlite.SqliteConnection, ByVal sPragma As String, ByVal sName As String) As DataTable
        Return Query(oCon, "PRAGMA " & sPragma & "('" & Replace(sName, "'", "''") & "')")
    End Function

    Function Query(ByVal oCon As Mono.Data.Sqlite.SqliteConnection, ByVal sSql As String) As DataTable
        Dim dt As New DataTable
        Using oAdapter As New Mono.Data.Sqlite.SqliteDataAdapter(sSql, oCon)
            oAdapter.Fill(dt)
        End Using
        Return dt
    End Function

    ' The ADO type number (ADODB.DataTypeEnum) of an SQLite declared type, as Jet reports it.
    Function AdoType(ByVal sDeclared As String) As Integer
        Dim s As String = UCase(BeforeParen(sDeclared))
        Select Case s
            Case "COUNTER", "AUTOINCREMENT", "IDENTITY", "INTEGER", "INT", "LONG" : Return ADODB.DataTypeEnum.adInteger
            Case "SMALLINT", "SHORT" : Return ADODB.DataTypeEnum.adSmallInt
            Case "BYTE", "TINYINT" : Return 17 ' adUnsignedTinyInt
            Case "REAL", "SINGLE" : Return ADODB.DataTypeEnum.adSingle
            Case "DOUBLE", "FLOAT" : Return ADODB.DataTypeEnum.adDouble
            Case "CURRENCY", "MONEY" : Return ADODB.DataTypeEnum.adCurrency
            Case "DECIMAL", "NUMERIC" : Return ADODB.DataTypeEnum.adNumeric
            Case "DATETIME", "DATE", "TIME", "TIMESTAMP" : Return ADODB.DataTypeEnum.adDate
            Case "BIT", "YESNO", "BOOLEAN", "LOGICAL" : Return ADODB.DataTypeEnum.adBoolean
            Case "BLOB", "IMAGE", "LONGBINARY", "OLEOBJECT", "BINARY", "VARBINARY" : Return ADODB.DataTypeEnum.adLongVarBinary
            Case "MEMO", "LONGTEXT", "NTEXT" : Return ADODB.DataTypeEnum.adLongVarWChar
            Case Else : Return ADODB.DataTypeEnum.adVarWChar
        End Select
    End Function

    ' Makes the table anew with the columns given (rows of PRAGMA table_info, in the order wanted,
    ' with notnull, dflt_value changed as wanted), keeping its rows and indexes: SQLite alters no
    ' column in place. Rows that break a new NOT NULL make it fail, and nothing changes.
    Sub RebuildTable(ByVal oCon As Mono.Data.Sqlite.SqliteConnection, ByVal sTable As String, ByVal dtCols As DataTable)
        Dim sQuoted As String = "'" & Replace(sTable, "'", "''") & "'"
        Dim sOldSql As String = Query(oCon, "SELECT sql FROM sqlite_master WHERE type = 'table' AND name = " & sQuoted).Rows(0)(0)
        Dim dtIndexes As DataTable = Query(oCon, "SELECT sql FROM sqlite_master WHERE type = 'index' AND sql IS NOT NULL AND tbl_name = " & sQuoted)
        Dim aPk() As DataRow = dtCols.Select("pk > 0", "pk"), sDefs As String = "", sCols As String = ""
        For Each r As DataRow In dtCols.Rows
            sDefs &= IIf(sDefs > "", ", ", "") & "[" & r("name") & "] " & r("type") & IIf(CInt(r("notnull")) = 1, " NOT NULL", "") & IIf(IsDBNull(r("dflt_value")), "", " DEFAULT " & r("dflt_value").ToString)
            If aPk.Length = 1 AndAlso aPk(0) Is r Then sDefs &= " PRIMARY KEY" & IIf(UCase(sOldSql) Like "*AUTOINCREMENT*", " AUTOINCREMENT", "")
            sCols &= IIf(sCols > "", ", ", "") & "[" & r("name") & "]"
        Next
        If aPk.Length > 1 Then sDefs &= ", PRIMARY KEY (" & String.Join(", ", aPk.Select(Function(r) "[" & r("name") & "]")) & ")"
        Dim sSql As String = "PRAGMA legacy_alter_table = ON; BEGIN; CREATE TABLE [" & sTable & "__new] (" & sDefs & "); " &
            "INSERT INTO [" & sTable & "__new] (" & sCols & ") SELECT " & sCols & " FROM [" & sTable & "]; DROP TABLE [" & sTable & "]; " &
            "ALTER TABLE [" & sTable & "__new] RENAME TO [" & sTable & "]; "
        For Each r As DataRow In dtIndexes.Rows
            sSql &= r("sql") & "; "
        Next
        Using oCmd As New Mono.Data.Sqlite.SqliteCommand(sSql & "COMMIT; PRAGMA legacy_alter_table = OFF;", oCon)
            Try
                oCmd.ExecuteNonQuery()
            Catch
                Using oRollback As New Mono.Data.Sqlite.SqliteCommand("ROLLBACK; PRAGMA legacy_alter_table = OFF;", oCon)
                    oRollback.ExecuteNonQuery()
                End Using
                Throw
            End Try
        End Using
    End Sub

    Function BeforeParen(ByVal s As String) As String
        If InStr(s, "(") > 0 Then s = Left(s, InStr(s, "(") - 1)
        Return Trim(s)
    End Function

End Module

' Jet's make-table into another database file, SELECT * INTO [t] IN 'file' FROM [s]: the file is
' attached and t made there as Jet makes it, with the columns of s and their types (an AutoNumber
' stays one; SQLite has it only as the INTEGER PRIMARY KEY) and no other key, index, default or NOT
' NULL, then filled with the rows of s. Any other text is left as it is.
Friend Module JetMakeTable

    Function Translate(ByVal sSql As String, ByVal oCon As Mono.Data.Sqlite.SqliteConnection) As String
        Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(sSql, "^\s*SELECT\s+\*\s+INTO\s+(\[[^\]]+\]|\S+)\s+IN\s+'([^']*)'\s+FROM\s+(\[[^\]]+\]|[^\s;]+)\s*;?\s*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        If Not m.Success Then Return sSql
        Dim sTable As String = m.Groups(1).Value.Trim("["c, "]"c), sSource As String = m.Groups(3).Value.Trim("["c, "]"c), sDefs As String = ""
        Dim bAutoNumber As Boolean = UCase(SqliteSchema.Query(oCon, "SELECT sql FROM sqlite_master WHERE name = '" & Replace(sSource, "'", "''") & "'").Rows(0)(0)) Like "*AUTOINCREMENT*"
        For Each r As DataRow In SqliteSchema.Columns(oCon, sSource).Rows
            sDefs &= IIf(sDefs > "", ", ", "") & "[" & r("name") & "] " & r("type") & IIf(bAutoNumber And CInt(r("pk")) = 1, " PRIMARY KEY AUTOINCREMENT", "")
        Next
        Return "ATTACH DATABASE '" & Replace(m.Groups(2).Value.Replace("\"c, System.IO.Path.DirectorySeparatorChar), "'", "''") & "' AS jet_into; " &
            "CREATE TABLE jet_into.[" & sTable & "] (" & sDefs & "); INSERT INTO jet_into.[" & sTable & "] SELECT * FROM [" & sSource & "]; DETACH DATABASE jet_into"
    End Function

End Module
