Imports System.Configuration
Imports Mono.Data.Sqlite

Namespace Passwordstate

    ''' <summary>Runs the data layer's SQL on the database that web.config names.</summary>
    Friend Module Database
        ''' <summary>
        ''' Opens a fresh connection on each call from the "Database" connection string and loads
        ''' every row the statement yields into a new DataTable; an INSERT or UPDATE gives back a
        ''' table with no rows.
        ''' </summary>
        Friend Function Execute(sql As String, parameters As Dictionary(Of String, Object)) As DataTable
            Dim table As New DataTable
            Using connection As New SqliteConnection(ConfigurationManager.ConnectionStrings("Database").ConnectionString)
                connection.Open()
                Using command As New SqliteCommand(sql, connection)
                    ' Each key must appear in sql as a named placeholder such as @ID0, so the
                    ' values are bound to the command rather than spliced into its text.
                    For Each parameter As KeyValuePair(Of String, Object) In parameters
                        command.Parameters.AddWithValue(parameter.Key, parameter.Value)
                    Next
                    Using reader As SqliteDataReader = command.ExecuteReader()
                        table.Load(reader)
                    End Using
                End Using
            End Using
            Return table
        End Function
    End Module

End Namespace
