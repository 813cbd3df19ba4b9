Imports RemObjects.DataAbstract
Imports RemObjects.DataAbstract.Server
Imports RemObjects.SDK

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The client-socket connection and the generated proxies, against the SmartIMS replacement server.
Public Class ConnectionTests

    <Fact>
    Public Sub DoUploadSalesLogsInAndReachesUploadDataToServer()
        CreateDatabase("TouchPOS", "SMART", "<password>")
        ' The first reset aims the shared instance at port 9, where nothing should answer. The
        ' second reset must replace it, so the upload below reaching the server shows that
        ' ResetInstance rebuilds the connection with the new URL.
        SmartClientSocketConLib.ResetInstance("http://127.0.0.1:9/bin", "SmartIMSClientSocketService")
        Dim connection = SmartClientSocketConLib.ResetInstance(Url, "SmartIMSClientSocketService")
        connection.DoUploadSales()
        ' One AcUploadLog row for SMART shows that the first DoUploadSales logged in with the
        ' stored credentials and reached UploadDataToServer.
        Assert.Equal(1L, Query("TouchPOS", "SELECT COUNT(*) FROM AcUploadLog WHERE UserID = @user", "SMART"))

        ' Only @password is bound here. @user stays Nothing, which this statement does not use.
        Query("TouchPOS", "UPDATE AcUser SET Password = @password", password:="changed")
        connection.DoUploadSales()
        ' The whole table still holds one row: once the server password no longer matches, the
        ' second call adds no upload.
        Assert.Equal(1L, Query("TouchPOS", "SELECT COUNT(*) FROM AcUploadLog"))
    End Sub

    <Fact>
    Public Sub GeneratedProxiesCarryCallsSyncAndAsync()
        CreateDatabase("Proxies", "clerk", "pw", "CREATE TABLE T (N INTEGER)")
        Dim message As New BinMessage With {.UseCompression = True}
        Dim channel As New IpHttpClientChannel With {.TargetUrl = Url}
        ' SmartIMSLibrary's factory builds this proxy, but it is held through the
        ' SmartIMSClientSocketLibrary interface, so the created object must satisfy that interface
        ' too.
        Dim login As SmartIMSClientSocketLibrary.ISmartMultiDBLoginService = SmartIMSLibrary.CoSmartMultiDBLoginService.Create(message, channel)
        Dim info As UserInfo = Nothing
        Assert.True(login.Login("clerk", "pw", "Proxies", info))
        Assert.Equal("clerk", info.UserID)

        Dim service = SmartIMSClientSocketLibrary.CoSmartIMSClientSocketService.Create(message, channel)
        Assert.Equal(2, service.CustomSQLExecuteCommand("INSERT INTO T VALUES (1), (2)"))
        Dim table As New DataTable
        ' CustomSQLGetData returns the result as a stream, which is read into a table named
        ' SQLResult. SUM over 1 and 2 comes back as the Long 3.
        Call New Bin2DataStreamer().ReadDataTable(service.CustomSQLGetData("SELECT SUM(N) AS Total FROM T", True, -1), "SQLResult", table, True, True)
        Assert.Equal(3L, table.Rows(0)("Total"))

        Dim async As New SmartIMSClientSocketLibrary.SmartIMSClientSocketService_AsyncProxy(message, channel)
        Assert.Equal("Upload 1 received from clerk.", async.EndUploadDataToServer(async.BeginUploadDataToServer(Nothing, Nothing)))
        Assert.Throws(Of ServerException)(Function() async.EndGetConnectionNames(async.BeginGetConnectionNames(Nothing, Nothing)))
        Assert.Contains("not served", Assert.Throws(Of ServerException)(Function() service.GetConnectionNames()).Message)
        Assert.Contains("licence", Assert.Throws(Of ServerException)(Function() SmartIMSLibrary.CoSmartIMSService.Create(message, channel).CheckProductIsActivate()).Message)
        Assert.Throws(Of ServerException)(Function() SmartIMSLibrary.CoSmartIMSChatService.Create(message, channel).Login("clerk"))

        login.Logout()
        ' Logout reaches the service proxy because both proxies share the same message and
        ' channel, and the upload is then refused.
        Assert.Contains("Not logged in", Assert.Throws(Of ServerException)(Function() service.UploadDataToServer()).Message)
    End Sub
End Class
