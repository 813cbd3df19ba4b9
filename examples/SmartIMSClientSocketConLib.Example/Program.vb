' Uploads the sales to the server that the settings file beside the program names (or to the URL
' given), then counts the uploads that the server has recorded:
'   SmartIMSClientSocketConLib.Example.exe [<server url>]
Module Program
    Sub Main(args As String())
        Dim settings = SmartClientEmbeddedDB.Instance()
        Dim server = settings.LastConnectServerConnectionName()
        Dim url = If(args.Length > 0, args(0), $"{settings.retrieveProtocol(server)}://{settings.retrieveIPHost(server)}:{settings.retrievePort(server)}/bin")
        Console.WriteLine($"Uploading sales to {url}")
        Dim connection = SmartClientSocketConLib.ResetInstance(url, "SmartIMSClientSocketService")
        connection.DoUploadSales()

        Dim user As RemObjects.DataAbstract.Server.UserInfo = Nothing
        If connection.SmartLoginService.Login("SMART", "<password>", "TouchPOS", user) Then
            Dim table As New DataTable
            connection.SmartBinDataStreamer.ReadDataTable(connection.SmartDynamicSQL.CustomSQLGetData("SELECT COUNT(*) FROM AcUploadLog", True, -1), "SQLResult", table, True, True)
            Console.WriteLine($"Uploads recorded by the server: {table.Rows(0)(0)}")
            connection.SmartLoginService.Logout()
        End If
    End Sub
End Module
