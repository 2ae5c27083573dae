' Stand-in for ADOX, the COM library "Microsoft ADO Ext. for DDL and Security", which has no
' counterpart here. It keeps each database in one SQLite file through Mono.Data.Sqlite, the same
' file that the Jet OLE DB stand-in (OleDb.vb) opens. Only the members that Module1 calls are here.
Namespace ADOX

    Friend Enum DataTypeEnum
        adSmallInt = 2
        adInteger = 3
        adWChar = 130
        adVarWChar = 202
    End Enum

    Friend Class Catalog
        Public ReadOnly Tables As New Tables
        ' The connection that Create opens on the new file, through which the tables are appended; it
        ' holds the file until it is closed.
        Public ActiveConnection As Global.System.Data.OleDb.OleDbConnection

        'データベースの作成: an empty SQLite file at the connection string's Data Source
        Public Sub Create(ByVal connectionString As String)
            Dim source As New Global.Mono.Data.Sqlite.SqliteConnectionStringBuilder(
                Global.System.Data.OleDb.OleDbConnection.ToSqlite(connectionString))
            If System.IO.File.Exists(source.DataSource) Then
                Throw New System.IO.IOException("Database already exists: " & source.DataSource)
            End If
            Global.Mono.Data.Sqlite.SqliteConnection.CreateFile(source.DataSource)
            ActiveConnection = New Global.System.Data.OleDb.OleDbConnection With {.ConnectionString = connectionString}
            ActiveConnection.Open()
            Tables.Connection = ActiveConnection
        End Sub
    End Class

    Friend Class Tables
        Friend Connection As Global.System.Data.OleDb.OleDbConnection

        'テーブルを作成し、その後インデックスを作成する
        Public Sub Append(ByVal table As Table)
            Dim sql As New List(Of String)
            sql.Add("CREATE TABLE [" & table.Name & "] (" & String.Join(", ", table.Columns.Definitions) & ")")
            For Each index In table.Indexes.Definitions
                sql.Add("CREATE INDEX [" & index.Key & "] ON [" & table.Name & "] ([" & index.Value & "])")
            Next
            For Each statement In sql
                Using cmd As New Global.Mono.Data.Sqlite.SqliteCommand(statement, Connection.Sqlite)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Sub
    End Class

    Friend Class Table
        Public Name As String
        Public ReadOnly Columns As New Columns
        Public ReadOnly Indexes As New Indexes
    End Class

    Friend Class Columns
        Friend ReadOnly Definitions As New List(Of String)

        ' Jet's types as SQLite declares them: INT reads back as Integer, as a Jet Long does, and
        ' a text column without a size is 255 characters long, as in Jet.
        Public Sub Append(ByVal name As String, ByVal type As DataTypeEnum, Optional ByVal definedSize As Integer = 255)
            Dim sqlType As String
            Select Case type
                Case DataTypeEnum.adSmallInt
                    sqlType = "SMALLINT"
                Case DataTypeEnum.adInteger
                    sqlType = "INT"
                Case DataTypeEnum.adWChar
                    sqlType = "NCHAR(" & definedSize & ")"
                Case Else
                    sqlType = "NVARCHAR(" & definedSize & ")"
            End Select
            Definitions.Add("[" & name & "] " & sqlType)
        End Sub
    End Class

    Friend Class Indexes
        Friend ReadOnly Definitions As New List(Of KeyValuePair(Of String, String))

        Public Sub Append(ByVal name As String, ByVal column As String)
            Definitions.Add(New KeyValuePair(Of String, String)(name, column))
        End Sub
    End Class

End Namespace
