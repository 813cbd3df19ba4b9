Imports Mono.Data.Sqlite

' The SmartIMS replacement server that tests/servers/smartims.sh starts, and the databases in its
' data folder that the tests log in to (one per connection name).
Public Module SmartIMSTestServer
    Public ReadOnly Port As Integer = CInt(If(Environment.GetEnvironmentVariable("TEST_SMARTIMS_PORT"), "28099"))
    Public ReadOnly Url As String = $"http://127.0.0.1:{Port}/bin"

    Private Function DatabaseFile(connectionName As String) As String
        Return Path.Combine(Environment.GetEnvironmentVariable("TEST_SMARTIMS_DATA"), connectionName & ".s3db")
    End Function

    ' Makes the connection's database afresh with an AcUser table holding the user, and runs the
    ' statements on it.
    Public Sub CreateDatabase(connectionName As String, user As String, password As String, ParamArray statements As String())
        File.Delete(DatabaseFile(connectionName))
        Query(connectionName, "CREATE TABLE AcUser (UserID TEXT PRIMARY KEY, Password TEXT)")
        Query(connectionName, "INSERT INTO AcUser VALUES (@user, @password)", user, password)
        For Each statement In statements
            Query(connectionName, statement)
        Next
    End Sub

    ' Runs one statement on the connection's database, with its values as the parameters @user
    ' and @password, and returns the first value it gives.
    Public Function Query(connectionName As String, sql As String, Optional user As String = Nothing, Optional password As String = Nothing) As Object
        Using connection As New SqliteConnection($"Data Source={DatabaseFile(connectionName)};Version=3;")
            connection.Open()
            Using command As New SqliteCommand(sql, connection)
                command.Parameters.AddWithValue("@user", user)
                command.Parameters.AddWithValue("@password", password)
                Return command.ExecuteScalar()
            End Using
        End Using
    End Function
End Module
