' STAND-IN for the maker's ALDATA data library, which can't be had here. It keeps only the
' members that the library calls. A Jet OLE DB string opens its Data Source file with SQLite
' (Mono.Data.Sqlite); any other connection string goes to PostgreSQL through Npgsql.
Namespace ALDATA

    Public Class CData

        ''' <summary>Not opened here: the caller opens it, or the members below do.</summary>
        Public ReadOnly Property Connection As DbConnection

        Public Sub New(ConnectionString As String)
            If ConnectionString.IndexOf("Microsoft.Jet.OLEDB", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Dim jet As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
                Dim file As String = CStr(jet("Data Source")).Replace("\"c, IO.Path.DirectorySeparatorChar)
                Connection = New Mono.Data.Sqlite.SqliteConnection("FailIfMissing=True;Data Source=" & file)
            Else
                Connection = New Npgsql.NpgsqlConnection(ConnectionString)
            End If
        End Sub

        ''' <summary>Runs the SQL with Values as @p0, @p1, …; gives Nothing for no row or NULL.</summary>
        Public Function ExecuteScalar(SQL As String, ParamArray Values() As Object) As Object
            Using command As DbCommand = OpenCommand(SQL)
                For i As Integer = 0 To Values.Length - 1
                    Dim parameter As DbParameter = command.CreateParameter()
                    parameter.ParameterName = "@p" & i
                    parameter.Value = Values(i)
                    command.Parameters.Add(parameter)
                Next
                Dim result As Object = command.ExecuteScalar()
                Return If(IsDBNull(result), Nothing, result)
            End Using
        End Function

        Public Function TableExists(TableName As String) As Boolean
            Dim catalog As String = If(TypeOf Connection Is Npgsql.NpgsqlConnection,
                "SELECT COUNT(*) FROM information_schema.tables WHERE lower(table_name) = lower(@p0)",
                "SELECT COUNT(*) FROM sqlite_master WHERE type = 'table' AND lower(name) = lower(@p0)")
            Return ExecuteScalar(catalog, TableName) > 0
        End Function

        ''' <summary>Runs the whole script in one transaction, rolled back when any part fails.</summary>
        Public Sub ExecTransaction(Script As String)
            Using command As DbCommand = OpenCommand(Script)
                command.Transaction = Connection.BeginTransaction()
                Try
                    command.ExecuteNonQuery()
                    command.Transaction.Commit()
                Catch
                    command.Transaction.Rollback()
                    Throw
                End Try
            End Using
        End Sub

        Public Sub DisConnect()
            Connection.Close()
        End Sub

        Private Function OpenCommand(SQL As String) As DbCommand
            If Connection.State <> ConnectionState.Open Then Connection.Open()
            Dim command As DbCommand = Connection.CreateCommand()
            command.CommandText = SQL
            Return command
        End Function

    End Class

End Namespace
