' Stand-in for ADOX (Microsoft ADO Ext. for DDL and Security), a COM component that can't be had
' here: the Catalog (made by CreateObject("ADOX.Catalog")) over the SQLite file that its
' ActiveConnection string names, as the OLE DB stand-in opens it. Tables, views, columns and
' indexes are read from sqlite_master and pragmas. Jet lists union queries among the procedures;
' here the views whose SQL holds a UNION are the procedures, the others the views; Tables holds
' tables (Type "TABLE") and views (Type "VIEW"). Only the members that the code calls.
Namespace ADOX

    <System.Runtime.InteropServices.ProgId("ADOX.Catalog")>
    Public Class Catalog
        Friend Con As Mono.Data.Sqlite.SqliteConnection
        Private m_oTables As Tables, m_oViews As Views, m_oProcedures As Procedures

        ''' <summary>
        ''' This property can only be written here, unlike in ADOX, where ActiveConnection can also
        ''' be read back.
        ''' </summary>
        Public WriteOnly Property ActiveConnection As String
            Set(ByVal value As String)
                If Con IsNot Nothing Then Con.Close()
                Con = New Mono.Data.Sqlite.SqliteConnection("Data Source=" & OleDbConnection.DbFile(value) & ";FailIfMissing=True")
                Con.Open()
                m_oTables = Nothing : m_oViews = Nothing : m_oProcedures = Nothing
            End Set
        End Property

        ' Makes the empty database file that the connection string names (as Jet, not over an
        ' existing one) and connects to it.
        Public Sub Create(ByVal sConnection As String)
            Dim oBuilder As New System.Data.Common.DbConnectionStringBuilder With {.ConnectionString = sConnection}
            Dim sFile As String = CStr(oBuilder("Data Source")).Replace("\"c, System.IO.Path.DirectorySeparatorChar)
            If System.IO.File.Exists(sFile) Then Throw New System.IO.IOException("Database already exists.")
            System.IO.File.WriteAllBytes(sFile, New Byte() {})
            ActiveConnection = sConnection
        End Sub

        Public ReadOnly Property Tables As Tables
            Get
                If m_oTables Is Nothing Then m_oTables = New Tables(Me)
                Return m_oTables
            End Get
        End Property

        Public ReadOnly Property Views As Views
            Get
                If m_oViews Is Nothing Then m_oViews = New Views(Me)
                Return m_oViews
            End Get
        End Property

        Public ReadOnly Property Procedures As Procedures
            Get
                If m_oProcedures Is Nothing Then m_oProcedures = New Procedures(Me)
                Return m_oProcedures
            End Get
        End Property
    End Class

    ' A named collection as ADOX's: Count, Item by index or name, For Each, Refresh (reads again).
    Public MustInherit Class Items(Of T)
        Implements IEnumerable
        Protected m_oList As New List(Of T)

        Protected MustOverride Sub Load()
        Protected MustOverride Function ItemName(ByVal oItem As T) As String

        Public ReadOnly Property Count As Integer
            Get
                Return m_oList.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal vIndex As Object) As T
            Get
                If TypeOf vIndex Is String Then
                    For Each oItem As T In m_oList
                        If String.Equals(ItemName(oItem), vIndex, StringComparison.OrdinalIgnoreCase) Then Return oItem
                    Next
                    Throw New ArgumentException("Item cannot be found in the collection corresponding to the requested name or ordinal.")
                End If
                Return m_oList(CInt(vIndex))
            End Get
        End Property

        Public Sub Refresh()
            m_oList.Clear()
            Load()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_oList.GetEnumerator()
        End Function
    End Class

    Public Class Tables
        Inherits Items(Of Table)
        Private ReadOnly m_oCat As Catalog

        Friend Sub New(ByVal oCat As Catalog)
            m_oCat = oCat
            Load()
        End Sub

        Protected Overrides Sub Load()
            For Each r As DataRow In SqliteSchema.Objects(m_oCat.Con).Rows
                m_oList.Add(New Table(m_oCat.Con, r("name"), UCase(r("type"))))
            Next
        End Sub

        Protected Overrides Function ItemName(ByVal oItem As Table) As String
            Return oItem.Name
        End Function
    End Class

    Public Class Table
        Friend ReadOnly Con As Mono.Data.Sqlite.SqliteConnection
        Public ReadOnly Property Name As String
        Public ReadOnly Property Type As String
        Public ReadOnly Property Columns As Columns
        Public ReadOnly Property Indexes As Indexes

        Friend Sub New(ByVal oCon As Mono.Data.Sqlite.SqliteConnection, ByVal sName As String, ByVal sType As String)
            Con = oCon
            Name = sName
            Type = sType
            Columns = New Columns(Me)
            Indexes = New Indexes(Me)
        End Sub
    End Class

    Public Class Columns
        Inherits Items(Of Column)
        Private ReadOnly m_oTable As Table

        Friend Sub New(ByVal oTable As Table)
            m_oTable = oTable
            Load()
        End Sub

        Protected Overrides Sub Load()
            For Each r As DataRow In SqliteSchema.Columns(m_oTable.Con, m_oTable.Name).Rows
                m_oList.Add(New Column(m_oTable, r))
            Next
        End Sub

        Protected Overrides Function ItemName(ByVal oItem As Column) As String
            Return oItem.Name
        End Function
    End Class

    Public Class Column
        Friend ReadOnly Table As Table
        Friend ReadOnly Info As DataRow
        Public ReadOnly Property Name As String
        Public ReadOnly Property Properties As Properties

        Friend Sub New(ByVal oTable As Table, ByVal rInfo As DataRow)
            Table = oTable
            Info = rInfo
            Name = rInfo("name")
            Properties = New Properties(Me)
        End Sub

        Public ReadOnly Property Type As Integer
            Get
                Return SqliteSchema.AdoType(Info("type"))
            End Get
        End Property
    End Class

    ' The column properties that the code reads or sets: Nullable, Default, and Jet's
    ' "Allow Zero Length" and "Compressed UNICODE Strings", which SQLite has no counterpart for (its
    ' text always allows "" and is stored as UTF-8): those two keep what is set and change nothing.
    Public Class Properties
        Private ReadOnly m_oColumn As Column
        Private ReadOnly m_dicKept As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal oColumn As Column)
            m_oColumn = oColumn
            m_dicKept("Jet OLEDB:Allow Zero Length") = True
            m_dicKept("Jet OLEDB:Compressed UNICODE Strings") = False
        End Sub

        Default Public Property Item(ByVal sName As String) As Object
            Get
                Return New [Property](Me, sName)
            End Get
            Set(ByVal value As Object)
                SetValue(sName, value)
            End Set
        End Property

        Friend Function GetValue(ByVal sName As String) As Object
            Select Case LCase(sName)
                Case "nullable" : Return CInt(m_oColumn.Info("notnull")) = 0
                Case "default" : Return m_oColumn.Info("dflt_value")
            End Select
            If m_dicKept.ContainsKey(sName) Then Return m_dicKept(sName)
            Throw New ArgumentException("Item cannot be found in the collection corresponding to the requested name or ordinal.")
        End Function

        Friend Sub SetValue(ByVal sName As String, ByVal vValue As Object)
            Select Case LCase(sName)
                Case "nullable", "default"
                    Dim dtCols As DataTable = SqliteSchema.Columns(m_oColumn.Table.Con, m_oColumn.Table.Name)
                    Dim r As DataRow = dtCols.Select("name = '" & Replace(m_oColumn.Name, "'", "''") & "'")(0)
                    If LCase(sName) = "nullable" Then
                        r("notnull") = IIf(CBool(vValue), 0, 1)
                    Else
                        r("dflt_value") = IIf(TypeOf vValue Is String, "'" & Replace(CStr(vValue), "'", "''") & "'", Convert.ToString(vValue, Globalization.CultureInfo.InvariantCulture))
                    End If
                    SqliteSchema.RebuildTable(m_oColumn.Table.Con, m_oColumn.Table.Name, dtCols)
                    m_oColumn.Table.Columns.Refresh()
                Case Else
                    GetValue(sName)
                    m_dicKept(sName) = vValue
            End Select
        End Sub
    End Class

    Public Class [Property]
        Private ReadOnly m_oProperties As Properties
        Private ReadOnly m_sName As String

        Friend Sub New(ByVal oProperties As Properties, ByVal sName As String)
            m_oProperties = oProperties
            m_sName = sName
            m_oProperties.GetValue(sName)
        End Sub

        Public Property Value As Object
            Get
                Return m_oProperties.GetValue(m_sName)
            End Get
            Set(ByVal value As Object)
                m_oProperties.SetValue(m_sName, value)
            End Set
        End Property
    End Class

    Public Class Indexes
        Inherits Items(Of Index)
        Private ReadOnly m_oTable As Table

        Friend Sub New(ByVal oTable As Table)
            m_oTable = oTable
            Load()
        End Sub

        ' The indexes from PRAGMA index_list; a rowid primary key (INTEGER PRIMARY KEY), which has
        ' none there, is listed as Jet names it: PrimaryKey.
        Protected Overrides Sub Load()
            If m_oTable.Type <> "TABLE" Then Exit Sub
            For Each r As DataRow In SqliteSchema.Pragma(m_oTable.Con, "index_list", m_oTable.Name).Rows
                Dim oIndex As New Index(r("name"), CInt(r("unique")) = 1)
                For Each c As DataRow In SqliteSchema.Pragma(m_oTable.Con, "index_info", r("name")).Rows
                    oIndex.Columns.Add(New Column(m_oTable, c))
                Next
                m_oList.Add(oIndex)
            Next
            Dim aPk() As DataRow = SqliteSchema.Columns(m_oTable.Con, m_oTable.Name).Select("pk > 0")
            If aPk.Length = 1 AndAlso UCase(aPk(0)("type")) = "INTEGER" Then
                Dim oIndex As New Index("PrimaryKey", True)
                oIndex.Columns.Add(New Column(m_oTable, aPk(0)))
                m_oList.Insert(0, oIndex)
            End If
        End Sub

        Protected Overrides Function ItemName(ByVal oItem As Index) As String
            Return oItem.Name
        End Function

        ' Drops the index (by position or name); a primary key can't be dropped in SQLite.
        Public Sub Delete(ByVal vIndex As Object)
            Dim oIndex As Index = Item(vIndex)
            Using oCmd As New Mono.Data.Sqlite.SqliteCommand("DROP INDEX [" & oIndex.Name & "]", m_oTable.Con)
                oCmd.ExecuteNonQuery()
            End Using
            m_oList.Remove(oIndex)
        End Sub
    End Class

    Public Class Index
        Public ReadOnly Property Name As String
        Public ReadOnly Property Unique As Boolean
        ''' <summary>
        ''' This is a plain list indexed from 0, unlike the Columns collection of an ADOX index,
        ''' which can also find a column by name.
        ''' </summary>
        Public ReadOnly Property Columns As New List(Of Column)

        Friend Sub New(ByVal sName As String, ByVal bUnique As Boolean)
            Name = sName
            Unique = bUnique
        End Sub
    End Class

    Public Class Views
        Inherits Items(Of View)
        Private ReadOnly m_oCat As Catalog
        Private ReadOnly m_bUnions As Boolean

        Friend Sub New(ByVal oCat As Catalog, Optional ByVal bUnions As Boolean = False)
            m_oCat = oCat
            m_bUnions = bUnions
            Load()
        End Sub

        ' The view's SELECT is the text after AS in its CREATE VIEW.
        Protected Overrides Sub Load()
            For Each r As DataRow In SqliteSchema.Objects(m_oCat.Con).Select("type = 'view'")
                Dim sSql As String = System.Text.RegularExpressions.Regex.Replace(r("sql"), "^\s*CREATE\s+VIEW\s+.+?\s+AS\s+", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
                If (UCase(sSql) Like "* UNION *") = m_bUnions Then m_oList.Add(IIf(m_bUnions, New Procedure(r("name"), sSql), New View(r("name"), sSql)))
            Next
        End Sub

        Protected Overrides Function ItemName(ByVal oItem As View) As String
            Return oItem.Name
        End Function

        ' Makes the view in the catalog's database from the command's Jet text.
        Public Sub Append(ByVal sName As String, ByVal oCommand As ADODB.Command)
            Using oCmd As New Mono.Data.Sqlite.SqliteCommand("CREATE VIEW [" & sName & "] AS " & JetSql.Translate(oCommand.CommandText, 0), m_oCat.Con)
                oCmd.ExecuteNonQuery()
            End Using
            Refresh()
        End Sub
    End Class

    Public Class Procedures
        Inherits Views

        Friend Sub New(ByVal oCat As Catalog)
            MyBase.New(oCat, True)
        End Sub
    End Class

    Public Class View
        Public ReadOnly Property Name As String
        Public ReadOnly Property Command As New ADODB.Command

        Friend Sub New(ByVal sName As String, ByVal sSql As String)
            Name = sName
            Command.CommandText = sSql
        End Sub
    End Class

    Public Class Procedure
        Inherits View

        Friend Sub New(ByVal sName As String, ByVal sSql As String)
            MyBase.New(sName, sSql)
        End Sub
    End Class

End Namespace

Namespace ADODB

    ' Stand-in for ADODB.Command as ADOX hands it out: the text of a view or procedure.
    Public Class Command
        Public Property CommandText As String = ""
    End Class

End Namespace
