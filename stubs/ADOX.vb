' Stand-in for ADOX: CreateObject("ADOX.Catalog").Create(...) makes a new, empty database file,
' here an SQLite file (see OleDb.vb).
Namespace ADOX
    <Runtime.InteropServices.ProgId("ADOX.Catalog")>
    Public Class Catalog
        Public Sub Create(ByVal ConnectionString As String)
            Mono.Data.Sqlite.SqliteConnection.CreateFile(OleDb.OleDbConnection.DataSource(ConnectionString))
        End Sub
    End Class
End Namespace
