' Stand-in for the host program's library: the WHPro database's SQL runner. It hands the SQL, unchanged, to SQLite,
' and gives a database file that does not exist yet the schema in schema.sql.

Public Class DbApp
    Private ReadOnly connectionString As String

    Sub New(databaseFile As String)
        Dim isNew = Not File.Exists(databaseFile)
        connectionString = New SqliteConnectionStringBuilder With {.DataSource = databaseFile}.ToString
        If isNew Then
            Using schema As New StreamReader(GetType(DbApp).Assembly.GetManifestResourceStream("schema.sql"))
                ExecuteNonQuery(schema.ReadToEnd())
            End Using
        End If
    End Sub

    Public Function ExecuteDataset(sql As String) As DataSet
        Return Run(sql, Function(command)
                            Dim result As New DataSet
                            Using reader = command.ExecuteReader()
                                result.Tables.Add().Load(reader)
                            End Using
                            Return result
                        End Function)
    End Function

    Public Function ExecuteScalar(sql As String) As Object
        Return Run(sql, Function(command) command.ExecuteScalar())
    End Function

    Public Function ExecuteNonQuery(sql As String) As Integer
        Return Run(sql, Function(command) command.ExecuteNonQuery())
    End Function

    Private Function Run(Of T)(sql As String, execute As Func(Of SqliteCommand, T)) As T
        Using connection As New SqliteConnection(connectionString)
            connection.Open()
            Using command = connection.CreateCommand()
                command.CommandText = sql
                Return execute(command)
            End Using
        End Using
    End Function
End Class
