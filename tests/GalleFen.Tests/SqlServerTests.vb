Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports GalleFen.EldeNix.Security

' The jobs that send T-SQL: SmartSQLClient, SmartSQLClientStock and SmartSQLClientCommand to the
' SQL Server stand-in that tests/servers/smartims.sh starts beside the SmartIMS server, and
' SmartUpdaterInfo's through SmartCommand to the SmartIMS server.
Public Class SqlServerTests
    ''' <summary>
    ''' If returns the variable when it is set, and otherwise "21433".
    ''' </summary>
    Shared ReadOnly SqlPort As String = If(Environment.GetEnvironmentVariable("TEST_SQLSERVER_PORT"), "21433")

    Public Sub New()
        ' SysSetting and AcLocation supply the counters checked later: DownCounter 7, UpCounter
        ' L1, and L1's company C9, which is distinct from L0's C0.
        CreateDatabase("POS", "demo", New EldeNixSecurity(EldeNixSecureKey.SmartTripleDesKey, EldeNixSecureKey.SmartTripleDesIV).Encrypt("secret"),
            "CREATE TABLE SysSetting (DownCounter TEXT, UpCounter TEXT)", "INSERT INTO SysSetting VALUES ('7', 'L1')",
            "CREATE TABLE AcLocation (AcLocationID TEXT, AcCompanyID TEXT)", "INSERT INTO AcLocation VALUES ('L0', 'C0'), ('L1', 'C9')",
            "CREATE TABLE Item (Code TEXT, Price REAL, Qty INTEGER, Day TEXT)")
        SmartIMSSocket.Instance.InitSocketInstance(Url)
        ' The login is needed because SmartCommand and SmartUpdaterInfo go through the SmartIMS
        ' server, not the SQL client.
        Assert.True(SmartIMSSocket.Instance.Login("demo", "secret", "POS"))
    End Sub

    Private Shared Function ConnectionString(database As String) As String
        Return $"Data Source=127.0.0.1,{SqlPort};Initial Catalog={database};User ID=pos;Password=pos"
    End Function

    ' Closes each message box that shows while the action runs, and returns their captions.
    Private Shared Function ClosingMessages(action As Action) As List(Of String)
        Dim captions As New List(Of String)
        ' A Forms Timer ticks only while messages are pumped, and a modal message box pumps them,
        ' so its tick can close the box that is blocking action.
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       ' Boxes are matched by the type name MessageBoxForm, and
                                       ' ToList copies them first because closing a form changes
                                       ' OpenForms during the loop.
                                       For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible AndAlso f.GetType().Name = "MessageBoxForm").ToList()
                                           captions.Add(box.Text)
                                           box.Close()
                                       Next
                                   End Sub
            timer.Start()
            ' The Using block disposes the timer once action returns, so no tick runs after the
            ' captions are returned.
            action()
        End Using
        Return captions
    End Function

    <Fact>
    Public Sub SqlClientsRunOnThePOSDatabaseOfTheSettingsFile()
        Dim settings = Path.GetTempFileName()
        File.Copy(Path.Combine(Path.GetDirectoryName(GetType(SqlServerTests).Assembly.Location), "SmartIMSClientSocket.dat"), settings, True)
        Dim store = SmartIMSClientSocketConLib.SmartClientEmbeddedDB.Instance
        store.DatasetFile = settings
        ' The POS connection is written into the copied settings file, so the default
        ' ReInitInstance below reads it from there.
        store.UpdatePOSConnectionInfo("127.0.0.1", "POS", "pos", "pos", "N", ConnectionString("POS"))

        ' No message box means the client connected.
        Assert.Empty(ClosingMessages(Sub() SmartSQLClient.ReInitInstance()))
        Dim client = SmartSQLClient.Instance
        Assert.True(client.TestConnection())
        ' ExecuteNonQuery returns an error list, which is empty on success.
        Assert.Empty(client.ExecuteNonQuery("INSERT INTO Item (Code, Price, Qty) VALUES ('A1', 1.2, 3)"))
        Assert.Empty(client.ExecuteNonQuery("UPDATE Item SET Qty = Qty + 1 WHERE Code = 'A1'"))
        Dim insert As New SqlCommand("INSERT INTO Item VALUES (@Code, @Price, @Qty, @Day)")
        insert.Parameters.AddWithValue("@Code", "B'2")
        insert.Parameters.AddWithValue("@Price", 2.5)
        insert.Parameters.AddWithValue("@Qty", 10)
        insert.Parameters.AddWithValue("@Day", New Date(2024, 3, 5))
        Assert.Empty(client.ExecuteNonQuery(insert))
        ' A1's Qty goes from 3 to 4, and the parameterised insert keeps the quote in B'2.
        Assert.Equal("A1 1.2 4;B'2 2.5 10", Query("POS", "SELECT group_concat(Code || ' ' || Price || ' ' || Qty, ';') FROM Item"))

        Dim table = client.ExecuteDataTable("SELECT Code, Price, Qty, Day FROM Item ORDER BY Code")
        Assert.Equal({GetType(String), GetType(Double), GetType(Long), GetType(String)}, table.Columns.Cast(Of DataColumn).Select(Function(c) c.DataType))
        ' A1 was inserted without Day, so its Day is DBNull.
        Assert.Equal({"A1", 1.2, 4L, DBNull.Value}, table.Rows(0).ItemArray)
        Assert.StartsWith("2024-03-05", CStr(table.Rows(1)("Day")))
        Assert.Equal("7", client.GetPOSCounterDownload())
        Assert.Equal("L1", client.GetPOSCounterUpload())
        ' C9 belongs to L1, the UpCounter value, not to L0.
        Assert.Equal("C9", client.GetPOSCounterCompanyUpload())

        Dim update As New SmartSQLClientCommand("UPDATE Item SET Price = @Price#n, Day = @Day#d WHERE Code = @Code#s")
        update.SetParameter("Price", 3.75)
        update.SetParameter("Day", New Date(2025, 1, 2))
        update.SetParameter("Code", "A1")
        ' This command class uses the same @Name#type markers as SmartCommand but takes no error
        ' list.
        update.ExecuteNonQueryCommand()
        Dim lookup As New SmartSQLClientCommand("SELECT Price, Day FROM Item WHERE Code = @Code#s")
        lookup.SetParameter("Code", "A1")
        Assert.Equal({3.75, "2025-01-02"}, lookup.ExecuteDataTable().Rows(0).ItemArray)

        Assert.Empty(ClosingMessages(Sub() SmartSQLClientStock.ReInitInstance()))
        Dim stock = SmartSQLClientStock.Instance
        Assert.Empty(stock.ExecuteNonQuery("DELETE FROM Item WHERE Code = 'A1'"))
        Dim rename As New SqlCommand("UPDATE Item SET Code = @Code")
        rename.Parameters.AddWithValue("@Code", "C3")
        Assert.Empty(stock.ExecuteNonQuery(rename))
        ' The delete left only B'2, and the unfiltered UPDATE renames it to C3.
        Assert.Equal("C3", Query("POS", "SELECT group_concat(Code) FROM Item"))
        Assert.Equal("7", stock.GetPOSCounterDownload())
        Assert.Equal("L1", stock.GetPOSCounterUpload())
        File.Delete(settings)
    End Sub

    <Fact>
    Public Sub AMissingDatabaseOrBadSqlEndsInTheirMessages()
        ' Without ConnectRetryCount=0 the client tries the refused login again after 10 seconds.
        Dim captions = ClosingMessages(Sub() SmartSQLClient.ReInitInstance(ConnectionString("NoSuchPOS") & ";ConnectRetryCount=0"))
        ' An explicit connection string overrides the settings file, and a failed connection shows
        ' exactly one box with this caption.
        Assert.Equal({"Failed to connect to Database. Please ensure the input information is correct."}, captions)
        Dim connected As Boolean = True
        Assert.Single(ClosingMessages(Sub() connected = SmartSQLClient.Instance.TestConnection()))
        ' TestConnection on the failed instance shows one more box and returns False.
        Assert.False(connected)

        Assert.Empty(ClosingMessages(Sub() SmartSQLClient.ReInitInstance(ConnectionString("POS"))))
        Dim errors = SmartSQLClient.Instance.ExecuteNonQuery("DELETE FROM NoSuchTable")
        ' SQL errors come back in the list's Text with the exception type and the database
        ' message.
        Assert.Contains("SqlException", errors.Text)
        Assert.Contains("no such table: NoSuchTable", errors.Text)
    End Sub

    <Fact>
    Public Sub UpdaterTableIsMadeOnceAndItsScriptsRunAndAreRecorded()
        SmartUpdaterInfo.CreateSmartUpdaterTableToDB()
        ' A second call must not fail, so the table is created only once.
        SmartUpdaterInfo.CreateSmartUpdaterTableToDB()
        Dim errors As New EldeNixErrMsgList
        ' Version 2012.1 and build 0001 are the values that getProgramCommand reports for this
        ' program.
        Dim add As New SmartCommand("INSERT INTO AcSmartUpdater (ProductName, ProductVersion, ProductBuild, ScriptSeq, ScriptFileName) VALUES ('SmartIMS Socket', '2012.1', '0001', @Seq#n, @File#s)")
        For Each script In {"1 ok.sql", "2 bad.sql"}
            add.SetParameter("Seq", script.Split(" "c)(0))
            add.SetParameter("File", script.Split(" "c)(1))
            Assert.Equal(1, add.ExecuteNonQueryCommand(errors))
        Next
        ' Running again with the last parameters, Seq 2 and bad.sql, breaks the unique constraint:
        ' 0 rows are added and the error is recorded.
        Assert.Equal(0, add.ExecuteNonQueryCommand(errors))
        Assert.Contains("UNIQUE constraint failed", errors.Text)
        ' Seq 1 under version 2013.1 does not conflict with 2012.1, and it must stay unrun because
        ' it does not match the program's version.
        Query("POS", "INSERT INTO AcSmartUpdater (ProductName, ProductVersion, ProductBuild, ScriptSeq, ScriptFileName) VALUES ('SmartIMS Socket', '2013.1', '0001', 1, 'later.sql')")

        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        ' GO lines split ok.sql into two batches, a two-line CREATE and then an INSERT, so Step
        ' ends with one row.
        File.WriteAllText(Path.Combine(folder, "ok.sql"), "CREATE TABLE Step (N INTEGER," & vbCrLf & "Goods TEXT)" & vbCrLf & "GO" & vbCrLf & "INSERT INTO Step (N) VALUES (1)" & vbCrLf & "GO" & vbCrLf)
        File.WriteAllText(Path.Combine(folder, "bad.sql"), "INSERT INTO NoSuchTable VALUES (1)")
        ' RunUpdateScript looks for each ScriptFileName in the folder of this ProgramPath.
        SmartUpdaterInfo.Instance.ProgramPath = Path.Combine(folder, "SmartIMSSocket.exe")
        SmartUpdaterInfo.RunUpdateScript()

        Assert.Equal(1L, Query("POS", "SELECT COUNT(*) FROM Step"))
        ' Script 1 is marked run once, without error, with a run date.
        Assert.Equal("Y 1 N 1", Query("POS", "SELECT IsScriptRun || ' ' || ScriptRunCount || ' ' || IsScriptRunHasError || ' ' || (ScriptRunDate IS NOT NULL) FROM AcSmartUpdater WHERE ScriptSeq = 1"))
        ' A failing script still counts a run and gets a date, but it stays marked not run and
        ' flagged with an error.
        Assert.Equal("N 1 Y 1", Query("POS", "SELECT IsScriptRun || ' ' || ScriptRunCount || ' ' || IsScriptRunHasError || ' ' || (ScriptRunDate IS NOT NULL) FROM AcSmartUpdater WHERE ScriptSeq = 2"))
        Assert.Contains("no such table: NoSuchTable", CStr(Query("POS", "SELECT ErrorLog FROM AcSmartUpdater WHERE ScriptSeq = 2")))
        Assert.Equal("N 0", Query("POS", "SELECT IsScriptRun || ' ' || ScriptRunCount FROM AcSmartUpdater WHERE ProductVersion = '2013.1'"))
        Directory.Delete(folder, True)
    End Sub
End Class
