Imports GalleFen.EldeNix.Security
Imports RemObjects.DataAbstract
Imports RemObjects.SDK

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The jobs that go through the SmartIMS replacement server: login, remote SQL, SmartCommand and the
' generated proxies. SmartConnectionLib is one shared instance, so its session is the one that
' the last Login opened.
Public Class RemoteSqlTests
    ''' <summary>
    ''' This same name is used for the created database and as the Login database argument.
    ''' </summary>
    Const Database As String = "GalleFen"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test starts from this setup: user demo,
    ''' whose stored password is the encrypted token, and Item rows A1 and B2.
    ''' </summary>
    Public Sub New()
        CreateDatabase(Database, "demo", Token("secret"),
            "CREATE TABLE Item (Code TEXT, Price REAL, Day TEXT, At TEXT, Note TEXT)",
            "INSERT INTO Item VALUES ('A1', 1.2, '2024-01-31', NULL, 'first'), ('B2', 10, '2024-02-01', NULL, 'second')")
        ' This points the shared socket at the local server through the overload that takes
        ' protocol, host and port separately.
        SmartIMSSocket.Instance.InitSocketInstance("http", "127.0.0.1", CStr(Port))
    End Sub

    ' What SmartIMSSocket.Login sends for a password, and so what AcUser holds.
    Private Shared Function Token(password As String) As String
        ' The token is made with the same key and IV as the stored password, so the value written
        ' into the database matches what a login sends.
        Return New EldeNixSecurity(EldeNixSecureKey.SmartTripleDesKey, EldeNixSecureKey.SmartTripleDesIV).Encrypt(password)
    End Function

    Private Shared Sub LogIn()
        Assert.True(SmartIMSSocket.Instance.Login("demo", "secret", Database))
    End Sub

    <Fact>
    Public Sub LoginChecksUserPasswordAndDatabase_AndLogoutEndsTheSession()
        Dim socket = SmartIMSSocket.Instance
        ' A wrong password and an unknown database are both refused.
        Assert.False(socket.Login("demo", "wrong", Database))
        Assert.False(socket.Login("demo", "secret", "NoSuchDatabase"))
        ' "DEMO" with "Secret" is accepted, and UserID keeps the case as typed.
        Assert.True(socket.Login("DEMO", "Secret", Database))
        Assert.Equal("DEMO", SmartConnectionLib.Instance.SmartUserInfo.UserID)

        socket.Logout()
        Dim errors As New EldeNixErrMsgList
        SmartConnectionLib.Instance.DBGetTableFromSQL("Item", "SELECT * FROM Item", errors)
        ' After Logout, a call does not throw; it puts "Not logged in" into the error list.
        Assert.Contains("Not logged in", errors.Text)

        socket.InitSocketInstance(Url)
        ' This overload takes the already encrypted token instead of the plain password.
        Assert.True(socket.LoginWithEncryptPassword("demo", Token("secret"), Database))
        ' COUNT comes back as a Long, so 2L is compared, not 2.
        Assert.Equal(2L, SmartConnectionLib.Instance.DBGetTableFromSQL("Item", "SELECT COUNT(*) AS N FROM Item", errors).Rows(0)("N"))
    End Sub

    <Fact>
    Public Sub SqlRunsOnTheServerAndTheRowsComeBack()
        ' ResetInstance replaces the shared connection, so LogIn must follow, because the session
        ' belongs to the last Login.
        Dim connection = SmartConnectionLib.ResetInstance(Url, "SmartBELDEMEXService")
        LogIn()
        Dim errors As New EldeNixErrMsgList
        ' DBExecuteSQL returns the affected row count, here one row, B2, whose Price goes from 10
        ' to 20.
        Assert.Equal(1, connection.DBExecuteSQL("UPDATE Item SET Price = Price * 2 WHERE Code = 'B2'", errors))

        Dim table = connection.DBGetTableFromSQL("Items", "SELECT Code, Price FROM Item ORDER BY Code", errors)
        ' The first argument becomes the returned table's name.
        Assert.Equal("Items", table.TableName)
        Assert.Equal({"A1", "B2"}, table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Code"))))
        Assert.Equal({1.2, 20.0}, table.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("Price"))))
        ' The trailing 1 limits the result to a single row.
        Assert.Single(connection.DBGetTableFromSQL("Items", "SELECT Code FROM Item", errors, 1).Rows)
        Assert.Equal(0, errors.Count)
    End Sub

    <Fact>
    Public Sub SqlErrorsLandInTheErrorList()
        LogIn()
        Dim errors As New EldeNixErrMsgList
        Dim table = SmartConnectionLib.Instance.DBGetTableFromSQL("Items", "SELECT * FROM NoSuchTable", errors)
        ' Failures return an empty table or 0 instead of throwing, and each message is prefixed
        ' with the failing method's name.
        Assert.Equal(0, table.Rows.Count)
        Assert.Equal(0, SmartConnectionLib.Instance.DBExecuteSQL("DELETE FROM NoSuchTable", errors))
        Assert.Equal(2, errors.Count)
        Assert.StartsWith("DBGetTableFromSQL Exception with message: ", errors(0))
        Assert.Contains("no such table", errors(0))
        Assert.StartsWith("DBExecuteSQL Exception with message: ", errors(1))
    End Sub

    <Fact>
    Public Sub SmartCommandFillsItsParametersAndRunsRemotely()
        LogIn()
        ' Each marker's suffix sets its formatting: #s quotes text and doubles inner quotes, #n
        ' writes the number as is, #d keeps only the date, and #t passes a date-time string in
        ' quotes.
        Dim command As New SmartCommand("INSERT INTO Item VALUES (@Code#s, @Price#n, @Day#d, @At#t, @Note#s)")
        command.SetParameter("Code", "O'Neil")
        command.SetParameter("Price", 12.5)
        command.SetParameter("Day", New Date(2024, 3, 5, 18, 0, 0))
        command.SetParameter("At", "2024-03-05 14:07:09")
        command.SetParameter("Note", 7)
        ' The 18:00 time is dropped by #d, and the integer 7 becomes the text '7' under #s.
        Assert.Equal("INSERT INTO Item VALUES ('O''Neil', 12.5, '2024-03-05', '2024-03-05 14:07:09', '7')", command.GenerateScript(command.SQL))
        command.SetParameter("Note", CStr(Nothing))
        ' A Nothing string is written as the bare word NULL, not as a quoted value.
        Assert.EndsWith("'2024-03-05 14:07:09', NULL)", command.GenerateScript(command.SQL))

        Dim errors As New EldeNixErrMsgList
        Assert.Equal(1, command.ExecuteNonQueryCommand(errors))
        Dim query As New SmartCommand("SELECT Price, Day, At FROM Item WHERE Code = @Code#s AND Price > @Min#n")
        query.SetParameter("Code", "O'Neil")
        query.SetParameter("Min", CStr(Nothing))
        ' With Min set to NULL, "Price > NULL" matches no row, so 0 rows come back; with "10", the
        ' 12.5 row matches.
        Assert.Equal(0, query.ExecuteDataTable(errors).Rows.Count)
        query.SetParameter("Min", "10")
        Dim row = query.ExecuteDataTable(errors).Rows.Cast(Of DataRow).Single()
        ' Invariant culture keeps the 12.5 comparison independent of the machine's decimal
        ' separator.
        Assert.Equal({"12.5", "2024-03-05", "2024-03-05 14:07:09"}, row.ItemArray.Select(Function(v) Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))
        Assert.Equal(0, errors.Count)
    End Sub

    <Fact>
    Public Sub GeneratedProxiesCarryCallsSyncAndAsync()
        Dim message As New BinMessage
        Dim channel As New IpHttpClientChannel With {.TargetUrl = Url}
        Dim info As RemObjects.DataAbstract.Server.UserInfo = Nothing
        ' The generated proxies talk to the server directly over one message and channel, and log
        ' in with the token.
        Assert.True(SmartIMSLibrary.CoSmartLicenseMultiDBLoginService.Create(message, channel).Login("demo", Token("secret"), Database, info))

        Dim service = SmartIMSLibrary.CoSmartBELDEMEXServiceAsync.Create(message, channel)
        Dim done As New Threading.ManualResetEventSlim
        ' The callback sets the event, and the test waits up to 10 seconds before End collects the
        ' affected count.
        Dim pending = service.BeginCustomSQLExecuteCommand("DELETE FROM Item WHERE Code = 'A1'", Sub(r) done.Set(), Nothing)
        Assert.True(done.Wait(10000))
        Assert.Equal(1, service.EndCustomSQLExecuteCommand(pending))

        Dim table As New DataTable
        ' The Task's Result is the binary stream, which Bin2DataStreamer reads as the "SQLResult"
        ' table.
        Call New Bin2DataStreamer().ReadDataTable(service.CustomSQLGetDataAsync("SELECT Code FROM Item", True, -1).Result, "SQLResult", table, True, True)
        Assert.Equal("B2", table.Rows.Cast(Of DataRow).Single()("Code"))

        Dim refused = Assert.Throws(Of ServerException)(Function() service.EndGetSystemVersion(service.BeginGetSystemVersion(Nothing, Nothing)))
        Assert.Contains("not served", refused.Message)
        Dim sync = SmartIMSLibrary.CoSmartBELDEMEXService.Create(message, channel)
        Assert.Contains("licence", Assert.Throws(Of ServerException)(Function() sync.CheckLicense()).Message)
        ' A1 was already deleted through the async proxy, so the same DELETE now affects 0 rows.
        Assert.Equal(0, sync.CustomSQLExecuteCommand("DELETE FROM Item WHERE Code = 'A1'"))
    End Sub

    <Fact>
    Public Sub GetServerConnectionListReadsTheSettingsFileInOrder()
        Dim settings = Path.GetTempFileName()
        Dim data As New DataSet
        data.ReadXml(Path.Combine(Path.GetDirectoryName(GetType(RemoteSqlTests).Assembly.Location), "SmartIMSClientSocket.dat"))
        ' The added Backup row's first field is "0", and the list is expected to put it ahead of
        ' the file's Local entry.
        data.Tables("AcServerConnection").Rows.Add("0", "Backup", "http", "127.0.0.2", "8100")
        data.WriteXml(settings)
        ' DatasetFile is set on the shared instance, so later readers of the settings use this
        ' temporary file.
        SmartIMSClientSocketConLib.SmartClientEmbeddedDB.Instance.DatasetFile = settings
        Dim list = SmartIMSSocket.Instance.GetServerConnectionList()
        Assert.Equal({"Backup", "Local"}, list.Select(Function(r) CStr(r("AcServerConnectionName"))))
        File.Delete(settings)
    End Sub
End Class
