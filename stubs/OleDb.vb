' Stand-in for the Jet OLE DB provider (Microsoft.Jet.OLEDB.4.0): Mono's System.Data.OleDb throws
' NotImplementedException. These types, declared in source, stand before Mono's of the same name,
' and run the SQL they are given, as it is, on the SQLite file at the connection string's Data
' Source, the one that the ADOX stand-in (ADOX.vb) made. Only the members that Module1 calls are here.
Namespace Global.System.Data.OleDb

    Friend Class OleDbConnection
        Public ConnectionString As String
        Friend Sqlite As Global.Mono.Data.Sqlite.SqliteConnection

        Public Sub Open()
            Sqlite = New Global.Mono.Data.Sqlite.SqliteConnection(ToSqlite(ConnectionString))
            Sqlite.Open()
        End Sub

        Public Sub Close()
            If Sqlite IsNot Nothing Then Sqlite.Close()
        End Sub

        ' The SQLite connection string for a Jet one: its Data Source, which must exist, as in Jet.
        Friend Shared Function ToSqlite(ByVal connectionString As String) As String
            Dim jet As New Global.System.Data.Common.DbConnectionStringBuilder
            jet.ConnectionString = connectionString
            Dim sqlite As New Global.Mono.Data.Sqlite.SqliteConnectionStringBuilder
            sqlite.DataSource = CStr(jet("Data Source"))
            sqlite.FailIfMissing = True
            Return sqlite.ConnectionString
        End Function
    End Class

    Friend Class OleDbCommand
        Public Connection As OleDbConnection
        Public CommandText As String

        Public Function ExecuteNonQuery() As Integer
            Using cmd As New Global.Mono.Data.Sqlite.SqliteCommand(CommandText, Connection.Sqlite)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function
    End Class

    Friend Class OleDbDataAdapter
        Implements IDisposable
        Private ReadOnly adapter As Global.Mono.Data.Sqlite.SqliteDataAdapter

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnectionString As String)
            adapter = New Global.Mono.Data.Sqlite.SqliteDataAdapter(selectCommandText, OleDbConnection.ToSqlite(selectConnectionString))
        End Sub

        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Return adapter.Fill(dataTable)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            adapter.Dispose()
        End Sub
    End Class

End Namespace
