Imports System.Data.SqlClient
Imports System.IO
Imports Xunit

''' <summary>
''' Starts the SQL Server stand-in once for the run and points the library at it, before any data
''' helper reads the connection string; creates the Options table from the schema that ships with
''' the library.
''' </summary>
Public Class StandInDatabase

    Public ReadOnly Server As New SqlServerStandIn.TdsServer(0, ":memory:")

    Public Sub New()
        Repository.CreateConnectionString("127.0.0.1," & Server.Port, "Records", "records", "secret")
        Execute(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "Options.sql")))
    End Sub

    Public Shared Function Execute(sql As String, ParamArray values As Object()) As Object
        Using connection As New SqlConnection(Repository.ConnectionInfo), command As New SqlCommand(sql, connection)
            For i = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            connection.Open()
            Return command.ExecuteScalar()
        End Using
    End Function

    Public Shared Sub AddOption(key As String, value As String, Optional userId As Integer? = Nothing)
        Execute("INSERT INTO Options (OptionKey, OptionValue, UserID) VALUES (@p0, @p1, @p2)", key, value, userId)
    End Sub

End Class

<CollectionDefinition("Database")>
Public Class DatabaseCollection
    Implements ICollectionFixture(Of StandInDatabase)
End Class
