Imports RemObjects.SDK
Imports SmartIMSClientSocketConLib.SmartIMSLibrary

' What runs without the server: the settings file, the event sink invokers and this part's own
' validation list and helpers.
Public Class LocalTests

    <Fact>
    Public Sub SettingsFileIsUpdatedAndReadBackValueByValue()
        ' Works on a temporary copy of the settings file shipped beside the test assembly, so the
        ' updates below never touch the shipped file.
        Dim settings = Path.GetTempFileName()
        File.Copy(Path.Combine(Path.GetDirectoryName(GetType(LocalTests).Assembly.Location), "SmartIMSClientSocket.dat"), settings, True)
        ' Instance() returns the shared store, and pointing its DatasetFile at the copy makes the
        ' reads and updates below use that file.
        Dim store = SmartClientEmbeddedDB.Instance()
        store.DatasetFile = settings
        ' These first checks pin the shipped defaults, so a later read that shows a new value
        ' proves the update took effect.
        Assert.False(store.IsRememberLastLogin())
        Assert.Equal(30.0, store.retrievePOSDatabaseAutoSyncInMinute())
        Assert.Equal({"http", "127.0.0.1", "18099"}, {store.retrieveProtocol("Local"), store.retrieveIPHost("Local"), store.retrievePort("Local")})

        store.UpdateLastServerConnectionName("Head office")
        store.UpdateLastDatabaseName("TouchPOS")
        store.UpdateRememberLastLogin("Y", "cashier", "pw1")
        store.UpdateClientSocketID("CS01")
        store.UpdateClientSocketDescription("Front counter")
        store.UpdateTerminal("T09")
        ' The integrated-security flag is passed as the text N, and the checks below expect the
        ' Y/N strings back exactly as given.
        store.UpdatePOSConnectionInfo("srv\pos", "POSDB", "sa", "pw2", "N", "Server=srv;Database=POSDB")
        ' 12.5 checks that a fractional interval survives the round trip, where the default read
        ' above was 30.
        store.UpdatePOSSynchronizeInfo("Y", "N", 12.5)

        Assert.True(store.IsRememberLastLogin())
        Assert.Equal({"Head office", "TouchPOS", "cashier", "pw1", "CS01", "Front counter", "T09"},
                     {store.LastConnectServerConnectionName(), store.LastDatabaseName(), store.LastUserName(), store.LastPassword(),
                      store.retrieveAcClientSocketID(), store.RetrieveAcClientSocketDescription(), store.RetrieveTerminalID()})
        Assert.Equal({"srv\pos", "POSDB", "sa", "pw2", "N", "Server=srv;Database=POSDB", "Y", "N"},
                     {store.retrievePOSConnectionDatabaseInstanceName(), store.retrievePOSConnectionDatabaseName(), store.retrievePOSConnectionUserName(),
                      store.retrievePOSConnectionPassword(), store.retrievePOSConnectionIsIntegratedSecurity(), store.retrievePOSConnectionString(),
                      store.retrievePOSDatabaseDownloadAll(), store.retrievePOSDatabaseAutoSync()})
        Assert.Equal(12.5, store.retrievePOSDatabaseAutoSyncInMinute())
        ' Reached only when every assertion passes, so a failing run leaves the temporary copy
        ' behind.
        File.Delete(settings)
    End Sub

    ''' <summary>
    ''' A minimal handler list over a plain List, exposing just the Count and indexer that
    ''' IROEventSinkHandlers requires. The list is public so the test can add and insert entries.
    ''' </summary>
    Private Class Handlers
        Implements IROEventSinkHandlers
        Public ReadOnly List As New List(Of Object)
        Public ReadOnly Property Count As Integer Implements IROEventSinkHandlers.Count
            Get
                Return List.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As Object Implements IROEventSinkHandlers.Item
            Get
                Return List(index)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Records each event it hears as one line of text. It implements all four event interfaces so
    ''' that one object can be handed to every invoker below.
    ''' </summary>
    Private Class Listener
        Implements IHTTPChatEvents, IHTTPChatServerEvents, ISmartIMSApprovalEvents, ISmartIMSApprovalRespondEvents
        Public ReadOnly Heard As New List(Of String)
        Public Sub OnLogin(aUserInfo As TUserInfo) Implements IHTTPChatEvents.OnLogin
            Heard.Add($"login {aUserInfo.UserID} {aUserInfo.SessionID}")
        End Sub
        Public Sub OnLogout(aUserID As String) Implements IHTTPChatEvents.OnLogout
            Heard.Add($"logout {aUserID}")
        End Sub
        Public Sub OnSendMessage(aSenderUserID As String, aMessage As String, aIsPrivateMessage As Boolean) Implements IHTTPChatEvents.OnSendMessage
            Heard.Add($"message {aSenderUserID} {aMessage} {aIsPrivateMessage}")
        End Sub
        Public Sub OnMandatoryClose(aClientID As String, aReason As String) Implements IHTTPChatServerEvents.OnMandatoryClose
            Heard.Add($"close {aClientID} {aReason}")
        End Sub
        Public Sub OnSystemShutdown(aShutdownDelay As Integer, aReason As String) Implements IHTTPChatServerEvents.OnSystemShutdown
            Heard.Add($"shutdown {aShutdownDelay} {aReason}")
        End Sub
        Public Sub OnRequestApproval(aTransactionID As String, aApproverUserID As String) Implements ISmartIMSApprovalEvents.OnRequestApproval
            Heard.Add($"request {aTransactionID} {aApproverUserID}")
        End Sub
        Public Sub OnRespondApproval(aTransactionID As String, aRequestorID As String) Implements ISmartIMSApprovalRespondEvents.OnRespondApproval
            Heard.Add($"respond {aTransactionID} {aRequestorID}")
        End Sub
    End Class

    ' An event as it comes off the wire: written by the sender, then read back.
    Private Shared Function Incoming(write As Action(Of BinMessage)) As IMessage
        Dim sent As New BinMessage
        ' Every event here is framed with the same HTTPChatEvents header, even events of other
        ' interfaces. Only the parameters written by the caller differ.
        sent.InitializeRequestMessage(Nothing, "SmartIMSLibrary", "HTTPChatEvents", "Event")
        write(sent)
        Dim wire As New MemoryStream
        ' Serialising to a stream and reading a fresh message back makes the invokers parse real
        ' wire data rather than the sender's in-memory values.
        sent.WriteToStream(wire)
        ' Rewinding is needed, because without it ReadFromStream would start at the end of what
        ' was just written.
        wire.Position = 0
        Dim received As New BinMessage
        received.ReadFromStream(wire)
        Return received
    End Function

    <Fact>
    Public Sub EventSinkInvokersDispatchEachEventToEveryHandler()
        Dim first As New Listener, second As New Listener
        Dim handlers As New Handlers
        handlers.List.AddRange({first, second})
        ' TUserInfo is written as a structured parameter, so this checks that both its UserID and
        ' its SessionID survive the trip.
        HTTPChatEvents_EventSinkInvoker.Invoke_OnLogin(handlers, Incoming(Sub(m) m.Write("aUserInfo", New TUserInfo With {.UserID = "ann", .SessionID = "s1"}, GetType(TUserInfo), StreamingFormat.Default)))
        HTTPChatEvents_EventSinkInvoker.Invoke_OnSendMessage(handlers, Incoming(Sub(m)
                                                                                   m.WriteWideString("aSenderUserID", "ann")
                                                                                   ' The accented character checks that wide strings
                                                                                   ' keep non-ASCII text.
                                                                                   m.WriteWideString("aMessage", "héllo")
                                                                                   m.WriteBoolean("aIsPrivateMessage", True)
                                                                               End Sub))
        HTTPChatServerEvents_EventSinkInvoker.Invoke_OnSystemShutdown(handlers, Incoming(Sub(m)
                                                                                            m.WriteInt32("aShutdownDelay", 30)
                                                                                            m.WriteWideString("aReason", "update")
                                                                                        End Sub))
        SmartIMSApprovalEvents_EventSinkInvoker.Invoke_OnRequestApproval(handlers, Incoming(Sub(m)
                                                                                               m.WriteWideString("aTransactionID", "PO1")
                                                                                               m.WriteWideString("aApproverUserID", "boss")
                                                                                           End Sub))
        ' Both listeners must hear all four events, in the order they were invoked.
        Dim expected = {"login ann s1", "message ann héllo True", "shutdown 30 update", "request PO1 boss"}
        Assert.Equal(expected, first.Heard)
        Assert.Equal(expected, second.Heard)

        ' A plain object inserted between the two listeners implements none of the event
        ' interfaces.
        handlers.List.Insert(1, New Object)
        ' The cast to the event interface fails on that object, and the exception propagates out
        ' of the invoker.
        Assert.Throws(Of InvalidCastException)(Sub() HTTPChatEvents_EventSinkInvoker.Invoke_OnLogout(handlers, Incoming(Sub(m) m.WriteWideString("aUserID", "ann"))))
        ' The first listener, ahead of the bad entry, still got the logout, while the second,
        ' after it, did not. Dispatch runs in list order and stops at the failure.
        Assert.Equal("logout ann", first.Heard.Last())
        Assert.Equal("request PO1 boss", second.Heard.Last())
    End Sub

    <Fact>
    Public Sub OwnErrorListAndHelpersKeepTheirRules()
        Dim errors As New EldeNixErrMsgList
        ' True means an error was added, since text made only of spaces counts as empty.
        Assert.True(errors.AddNotEmpty("  ", "Terminal"))
        ' 0 lies outside 1 to 5, so a range error is added.
        Assert.True(errors.AddNotInRange(0D, 1D, 5D, "Minutes"))
        ' A DBNull date adds no error and returns False.
        Assert.False(errors.AddDateIsLessThanOrEqualTo(DBNull.Value, #2024-01-01#))
        ' The messages are joined by a line feed, with none after the last one, and the range
        ' message's wording is matched as it stands.
        Assert.Equal("Terminal required for entry." & vbLf & "Minutes must within the range of >= 1 and <= 5", errors.Text)
        ' The Process kind maps to the single letter P, and True maps to Y.
        Assert.Equal("P", SmartLib.GetSystemObjectType(SmartLib.SystemObjectType.Process))
        Assert.Equal("Y", SmartLib.ConvertBooleanToYN(True))
    End Sub
End Class
