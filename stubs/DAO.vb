' Stand-in for DAO 3.6 (Data Access Objects, CreateObject("DAO.DBEngine.36")), a COM component
' that can't be had here: Workspaces(0).OpenDatabase over the SQLite file named, TableDefs/Fields
' (OrdinalPosition, Required, DefaultValue set by making the table anew, AllowZeroLength kept: SQLite
' text always allows ""), QueryDefs (SQL set by making the view anew), Execute (Jet text through the
' OLE DB stand-in's translation). The ";pwd=" part is not checked: SQLite files have no password.
' Only the members that the code calls.
Namespace DAO

    <System.Runtime.InteropServices.ProgId("DAO.DBEngine.36")>
    Public Class DBEngine
        Public ReadOnly Property Workspaces As New List(Of Workspace) From {New Workspace}
    End Class

    Public Class Workspace
        Private ReadOnly m_oDatabases As New List(Of Database)

        Public Function OpenDatabase(ByVal sName As String, Optional ByVal bExclusive As Boolean = False, Optional ByVal bReadOnly As Boolean = False, Optional ByVal sConnect As String = "") As Database
            Dim oDb As New Database(OleDbConnection.DbFile("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sName))
            m_oDatabases.Add(oDb)
            Return oDb
        End Function

        Public Sub Close()
            For Each oDb As Database In m_oDatabases
                oDb.Close()
            Next
            m_oDatabases.Clear()
        End Sub
    End Class

    Public Class Database
        Friend ReadOnly Con As Mono.Data.Sqlite.SqliteConnection

        Friend Sub New(ByVal sFile As String)
            Con = New Mono.Data.Sqlite.SqliteConnection("Data Source=" & sFile & ";FailIfMissing=True")
            Con.Open()
        End Sub

        Public Function TableDefs(ByVal sName As String) As TableDef
            Return New TableDef(Me, sName)
        End Function

        Public ReadOnly Property QueryDefs As New QueryDefs(Me)

        Public Sub Execute(ByVal sSql As String)
            Using oCmd As New Mono.Data.Sqlite.SqliteCommand(JetSql.Translate(sSql, 0), Con)
                oCmd.ExecuteNonQuery()
            End Using
        End Sub

        Public Sub Close()
            Con.Close()
        End Sub
    End Class

    Public Class TableDef
        Friend ReadOnly Db As Database
        Friend ReadOnly Name As String

        Friend Sub New(ByVal oDb As Database, ByVal sName As String)
            If SqliteSchema.Columns(oDb.Con, sName).Rows.Count = 0 Then Throw New ArgumentException("Item not found in this collection.")
            Db = oDb
            Name = sName
        End Sub

        Public Function Fields(ByVal sName As String) As Field
            Return New Field(Me, sName)
        End Function
    End Class

    Public Class Field
        Private ReadOnly m_oTableDef As TableDef
        Private ReadOnly m_sName As String

        Friend Sub New(ByVal oTableDef As TableDef, ByVal sName As String)
            m_oTableDef = oTableDef
            m_sName = sName
            Row(SqliteSchema.Columns(oTableDef.Db.Con, oTableDef.Name))
        End Sub

        Private Function Row(ByVal dtCols As DataTable) As DataRow
            For Each r As DataRow In dtCols.Rows
                If String.Equals(r("name"), m_sName, StringComparison.OrdinalIgnoreCase) Then Return r
            Next
            Throw New ArgumentException("Item not found in this collection.")
        End Function

        ' The column's place, counted from 0 as DAO shows it for a table made in order.
        Public Property OrdinalPosition As Integer
            Get
                Return CInt(Row(SqliteSchema.Columns(m_oTableDef.Db.Con, m_oTableDef.Name))("cid"))
            End Get
            Set(ByVal value As Integer)
                Dim dtCols As DataTable = SqliteSchema.Columns(m_oTableDef.Db.Con, m_oTableDef.Name)
                Dim r As DataRow = Row(dtCols), rNew As DataRow = dtCols.NewRow
                rNew.ItemArray = r.ItemArray
                dtCols.Rows.Remove(r)
                dtCols.Rows.InsertAt(rNew, Math.Max(0, Math.Min(value, dtCols.Rows.Count)))
                SqliteSchema.RebuildTable(m_oTableDef.Db.Con, m_oTableDef.Name, dtCols)
            End Set
        End Property

        Public WriteOnly Property Required As Boolean
            Set(ByVal value As Boolean)
                Change("notnull", IIf(value, 1, 0))
            End Set
        End Property

        ' A Jet expression ("" for none, """""" for an empty string).
        Public WriteOnly Property DefaultValue As String
            Set(ByVal value As String)
                Change("dflt_value", IIf(value = "", DBNull.Value, JetSql.Translate(value, 0)))
            End Set
        End Property

        Public Property AllowZeroLength As Boolean = True

        Private Sub Change(ByVal sColumn As String, ByVal vValue As Object)
            Dim dtCols As DataTable = SqliteSchema.Columns(m_oTableDef.Db.Con, m_oTableDef.Name)
            Row(dtCols)(sColumn) = vValue
            SqliteSchema.RebuildTable(m_oTableDef.Db.Con, m_oTableDef.Name, dtCols)
        End Sub
    End Class

    Public Class QueryDefs
        Private ReadOnly m_oDb As Database

        Friend Sub New(ByVal oDb As Database)
            m_oDb = oDb
        End Sub

        Default Public ReadOnly Property Item(ByVal sName As String) As QueryDef
            Get
                If SqliteSchema.Query(m_oDb.Con, "SELECT name FROM sqlite_master WHERE type = 'view' AND name = '" & Replace(sName, "'", "''") & "'").Rows.Count = 0 Then
                    Throw New ArgumentException("Item not found in this collection.")
                End If
                Return New QueryDef(m_oDb, sName)
            End Get
        End Property

        ' Each QueryDef is read from the file when it is asked for, so there is nothing to read again.
        Public Sub Refresh()
        End Sub
    End Class

    Public Class QueryDef
        Private ReadOnly m_oDb As Database
        Private ReadOnly m_sName As String

        Friend Sub New(ByVal oDb As Database, ByVal sName As String)
            m_oDb = oDb
            m_sName = sName
        End Sub

        ' Setting the SQL makes the view anew (SQLite alters no view).
        Public WriteOnly Property SQL As String
            Set(ByVal value As String)
                m_oDb.Execute("BEGIN; DROP VIEW [" & m_sName & "]; CREATE VIEW [" & m_sName & "] AS " & value & "; COMMIT")
            End Set
        End Property
    End Class

End Namespace
