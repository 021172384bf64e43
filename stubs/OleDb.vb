' Stand-in for the Jet OLE DB engine, which Mono lacks: OleDb.X in MSET2 binds here on a
' non-Windows build. A .dd2/.ddf "database file" is an SQLite file, through Mono.Data.Sqlite.
' Only the members MSET2 calls; readers hold their rows, so no statement stays open.
Imports Mono.Data.Sqlite

Namespace OleDb
    Public Enum OleDbSchemaGuid
        Tables
    End Enum

    Public Class OleDbConnection
        Implements IDisposable
        Friend Inner As SqliteConnection

        Sub New(ByVal ConnectionString As String)
            Inner = New SqliteConnection("Data Source=" & DataSource(ConnectionString) & ";FailIfMissing=True")
        End Sub

        ''' <summary>The Data Source= part of a Jet connection string.</summary>
        Public Shared Function DataSource(ByVal ConnectionString As String) As String
            Return Text.RegularExpressions.Regex.Match(ConnectionString, "Data Source=([^;]*)").Groups(1).Value
        End Function

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub

        ''' <summary>
        ''' Schema and Restrictions are ignored and only TABLE_NAME is returned, whereas OleDb
        ''' returns the full schema rowset filtered by restrictions.
        ''' </summary>
        Public Function GetOleDbSchemaTable(ByVal Schema As OleDbSchemaGuid, ByVal Restrictions As Object()) As DataTable
            Dim Table As New DataTable
            Call New OleDbDataAdapter("SELECT name AS TABLE_NAME FROM sqlite_master WHERE type='table'", Me).Fill(Table)
            Return Table
        End Function
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        Private Inner As SqliteCommand

        Sub New(ByVal Sql As String, ByVal Connection As OleDbConnection)
            ' Jet-only SQL: SQLite columns take any length, and its index names need no table.
            If Sql Like "ALTER TABLE * ALTER COLUMN *" Then Sql = "SELECT 0"
            Sql = Text.RegularExpressions.Regex.Replace(Sql, "^(DROP INDEX \S+) ON \S+$", "$1")
            Inner = New SqliteCommand(Sql, Connection.Inner)
        End Sub

        Public ReadOnly Property Parameters As SqliteParameterCollection
            Get
                Return Inner.Parameters
            End Get
        End Property

        Public Function ExecuteNonQuery() As Integer
            Return Inner.ExecuteNonQuery()
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Dim Table As New DataTable
            ' All rows are loaded at once, unlike OleDb's reader, which streams from the open
            ' command.
            Call New SqliteDataAdapter(Inner).Fill(Table)
            Return New OleDbDataReader(Table)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class OleDbDataReader
        Private Rows As DataRowCollection
        Private Index As Integer = -1

        Sub New(ByVal Table As DataTable)
            Rows = Table.Rows
        End Sub

        Public Function Read() As Boolean
            Index += 1
            Return Index < Rows.Count
        End Function

        Public ReadOnly Property HasRows As Boolean
            Get
                Return Rows.Count > 0
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Name As String) As Object
            Get
                Return Rows(Index)(Name)
            End Get
        End Property

        ''' <summary>
        ''' Empty here; in OleDb, Close releases the reader.
        ''' </summary>
        Public Sub Close()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Private Inner As SqliteDataAdapter

        Sub New(ByVal Sql As String, ByVal Connection As OleDbConnection)
            Inner = New SqliteDataAdapter(Sql, Connection.Inner)
        End Sub

        Public Function Fill(ByVal Table As DataTable) As Integer
            Return Inner.Fill(Table)
        End Function
    End Class
End Namespace
