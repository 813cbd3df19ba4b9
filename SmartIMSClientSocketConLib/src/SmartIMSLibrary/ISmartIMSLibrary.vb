' Declares a chat service contract in synchronous and Begin/End forms, an asynchronous proxy that
' carries those calls over a RemObjects SDK client channel, four event-sink interfaces for
' approval and chat notifications, and an asynchronous proxy for the multi-database login
' contract. Every proxy Begin method takes a message from __GetMessage, initialises it with the
' library name, the active interface name and the method name, writes each argument under its
' parameter name, finalises it and hands it to AsyncDispatch. The matching End method casts the
' IAsyncResult back to IClientAsyncResult, reads the value stored under "Result" and clears the
' message. Method names, parameter names and string encodings written here must match what the
' server reads, or the call fails to bind.
Imports RemObjects.DataAbstract.Server
Imports RemObjects.SDK
Imports RemObjects.SDK.Types

Namespace SmartIMSLibrary

    Public Interface ISmartIMSChatService
        Inherits RemObjects.SDK.IROService

        Function Login(ByVal aUserID As String) As String

        Sub Logout()

        Sub SendMessage(ByVal aMessageText As String, ByVal aDestination As String)

        Function GetLoggedUsers() As TUserInfo()
    End Interface

    Public Interface ISmartIMSChatService_Async
        Inherits RemObjects.SDK.IROService_Async

        Function BeginLogin(ByVal aUserID As String, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult

        Function EndLogin(ByVal __AsyncResult As System.IAsyncResult) As String

        Function BeginLogout(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult

        Sub EndLogout(ByVal __AsyncResult As System.IAsyncResult)

        Function BeginSendMessage(ByVal aMessageText As String, ByVal aDestination As String, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult

        Sub EndSendMessage(ByVal __AsyncResult As System.IAsyncResult)

        Function BeginGetLoggedUsers(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult

        Function EndGetLoggedUsers(ByVal __AsyncResult As System.IAsyncResult) As TUserInfo()
    End Interface

    ''' <summary>
    ''' Only the asynchronous chat interface gets a proxy here; all four constructors just forward
    ''' to AsyncProxy, which supplies __GetMessage, __ClientChannel and __GetActiveInterfaceName
    ''' used below.
    ''' </summary>
    Public Class SmartIMSChatService_AsyncProxy
        Inherits RemObjects.SDK.AsyncProxy
        Implements SmartIMSLibrary.ISmartIMSChatService_Async

        Public Sub New(ByVal aMessage As RemObjects.SDK.IMessage, ByVal aClientChannel As RemObjects.SDK.IClientChannel)
            MyBase.New(aMessage, aClientChannel)
        End Sub

        ''' <summary>
        ''' The aOverrideInterfaceName overloads let the base class address the service under a
        ''' different name from the one __GetInterfaceName returns.
        ''' </summary>
        Public Sub New(ByVal aMessage As RemObjects.SDK.IMessage, ByVal aClientChannel As RemObjects.SDK.IClientChannel, ByVal aOverrideInterfaceName As String)
            MyBase.New(aMessage, aClientChannel, aOverrideInterfaceName)
        End Sub

        Public Sub New(ByVal aRemoteService As RemObjects.SDK.IRemoteService)
            MyBase.New(aRemoteService)
        End Sub

        Public Sub New(ByVal aRemoteService As RemObjects.SDK.IRemoteService, ByVal aOverrideInterfaceName As String)
            MyBase.New(aRemoteService, aOverrideInterfaceName)
        End Sub

        ''' <summary>
        ''' This string is the service name on the wire and must equal the name the server registers
        ''' for the chat service.
        ''' </summary>
        Protected Overrides Function __GetInterfaceName() As String
            Return "SmartIMSChatService"
        End Function

        Public Overridable Function BeginLogin( _
                    ByVal aUserID As String, _
                    ByVal __Callback As System.AsyncCallback, _
                    ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSLibrary.ISmartIMSChatService_Async.BeginLogin
            Dim r As RemObjects.SDK.IMessage = Me.__GetMessage()
            ' "SmartIMSLibrary" and "Login" are matched by name on the server, so renaming the VB
            ' method alone does not change what is called.
            r.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "Login")
            ' The argument is written as a wide string under the key "aUserID"; the server reads
            ' it by that key and type.
            r.WriteWideString("aUserID", aUserID)
            r.FinalizeMessage()
            ' AsyncDispatch returns at once; __Callback runs when the reply arrives, and the
            ' returned IAsyncResult is what EndLogin needs.
            Return Me.__ClientChannel.AsyncDispatch(r, __Callback, __UserData)
        End Function

        Public Overridable Function EndLogin(ByVal __AsyncResult As System.IAsyncResult) As String Implements SmartIMSLibrary.ISmartIMSChatService_Async.EndLogin
            ' CType throws InvalidCastException if the IAsyncResult does not implement
            ' IClientAsyncResult, so only a value returned by BeginLogin should be passed.
            Dim r As RemObjects.SDK.IMessage = CType(__AsyncResult, RemObjects.SDK.IClientAsyncResult).Message
            Dim __Result As String = r.ReadWideString("Result")
            ' The result string is taken into a local before Clear empties the message, so the
            ' value survives the clear.
            r.Clear()
            Return __Result
        End Function

        Public Overridable Function BeginLogout( _
                    ByVal __Callback As System.AsyncCallback, _
                    ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSLibrary.ISmartIMSChatService_Async.BeginLogout
            Dim r As RemObjects.SDK.IMessage = Me.__GetMessage()
            r.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "Logout")
            r.FinalizeMessage()
            Return Me.__ClientChannel.AsyncDispatch(r, __Callback, __UserData)
        End Function

        ''' <summary>
        ''' Logout has no result, yet the End method still takes the message back and clears it,
        ''' which is how the call is completed.
        ''' </summary>
        Public Overridable Sub EndLogout(ByVal __AsyncResult As System.IAsyncResult) Implements SmartIMSLibrary.ISmartIMSChatService_Async.EndLogout
            Dim r As RemObjects.SDK.IMessage = CType(__AsyncResult, RemObjects.SDK.IClientAsyncResult).Message
            r.Clear()
        End Sub

        Public Overridable Function BeginSendMessage( _
                    ByVal aMessageText As String, _
                    ByVal aDestination As String, _
                    ByVal __Callback As System.AsyncCallback, _
                    ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSLibrary.ISmartIMSChatService_Async.BeginSendMessage
            Dim r As RemObjects.SDK.IMessage = Me.__GetMessage()
            r.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "SendMessage")
            ' Two wide strings are written under their own keys, text first and destination
            ' second.
            r.WriteWideString("aMessageText", aMessageText)
            r.WriteWideString("aDestination", aDestination)
            r.FinalizeMessage()
            Return Me.__ClientChannel.AsyncDispatch(r, __Callback, __UserData)
        End Function

        Public Overridable Sub EndSendMessage(ByVal __AsyncResult As System.IAsyncResult) Implements SmartIMSLibrary.ISmartIMSChatService_Async.EndSendMessage
            Dim r As RemObjects.SDK.IMessage = CType(__AsyncResult, RemObjects.SDK.IClientAsyncResult).Message
            r.Clear()
        End Sub

        Public Overridable Function BeginGetLoggedUsers( _
                    ByVal __Callback As System.AsyncCallback, _
                    ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSLibrary.ISmartIMSChatService_Async.BeginGetLoggedUsers
            Dim r As RemObjects.SDK.IMessage = Me.__GetMessage()
            r.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "GetLoggedUsers")
            r.FinalizeMessage()
            Return Me.__ClientChannel.AsyncDispatch(r, __Callback, __UserData)
        End Function

        Public Overridable Function EndGetLoggedUsers(ByVal __AsyncResult As System.IAsyncResult) As TUserInfo() Implements SmartIMSLibrary.ISmartIMSChatService_Async.EndGetLoggedUsers
            Dim r As RemObjects.SDK.IMessage = CType(__AsyncResult, RemObjects.SDK.IClientAsyncResult).Message
            ' The array is read with the library's generic Read using the TUserInfo() array type
            ' and the default streaming format, then cast back, because no typed reader exists for
            ' a struct array.
            Dim __Result As TUserInfo() = CType(r.Read("Result", GetType(TUserInfo()), RemObjects.SDK.StreamingFormat.Default),TUserInfo())
            r.Clear()
            Return __Result
        End Function

    End Class

    ''' <summary>
    ''' The attribute's Name is the sink name used on the wire, and InvokerClass names the type the
    ''' library uses to call these handlers when an event arrives.
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True), _
     RemObjects.SDK.EventSinkAttribute(Name:="SmartIMSApprovalEvents", InvokerClass:=GetType(SmartIMSApprovalEvents_EventSinkInvoker))>  _
    Public Interface ISmartIMSApprovalEvents
        Inherits RemObjects.SDK.IROEventSink

        ''' <summary>
        ''' Approval requests carry only two strings, the transaction ID and the approver's user ID.
        ''' </summary>
        Sub OnRequestApproval(ByVal aTransactionID As String, ByVal aApproverUserID As String)
    End Interface

    <System.Reflection.Obfuscation(Exclude:=True), _
     RemObjects.SDK.EventSinkAttribute(Name:="SmartIMSApprovalRespondEvents", InvokerClass:=GetType(SmartIMSApprovalRespondEvents_EventSinkInvoker))>  _
    Public Interface ISmartIMSApprovalRespondEvents
        Inherits RemObjects.SDK.IROEventSink

        ''' <summary>
        ''' The respond event mirrors the request event but carries the requestor's ID instead of
        ''' the approver's.
        ''' </summary>
        Sub OnRespondApproval(ByVal aTransactionID As String, ByVal aRequestorID As String)
    End Interface

    <System.Reflection.Obfuscation(Exclude:=True), _
     RemObjects.SDK.EventSinkAttribute(Name:="HTTPChatEvents", InvokerClass:=GetType(HTTPChatEvents_EventSinkInvoker))>  _
    Public Interface IHTTPChatEvents
        Inherits RemObjects.SDK.IROEventSink

        ''' <summary>
        ''' OnLogin delivers a full TUserInfo, while OnLogout delivers only the user ID.
        ''' </summary>
        Sub OnLogin(ByVal aUserInfo As TUserInfo)

        Sub OnLogout(ByVal aUserID As String)

        ''' <summary>
        ''' aIsPrivateMessage tells a handler whether the message was addressed to one user rather
        ''' than broadcast.
        ''' </summary>
        Sub OnSendMessage(ByVal aSenderUserID As String, ByVal aMessage As String, ByVal aIsPrivateMessage As Boolean)
    End Interface

    <System.Reflection.Obfuscation(Exclude:=True), _
     RemObjects.SDK.EventSinkAttribute(Name:="HTTPChatServerEvents", InvokerClass:=GetType(HTTPChatServerEvents_EventSinkInvoker))>  _
    Public Interface IHTTPChatServerEvents
        Inherits RemObjects.SDK.IROEventSink

        Sub OnMandatoryClose(ByVal aClientID As String, ByVal aReason As String)

        ''' <summary>
        ''' aShutdownDelay is an integer; its unit is not fixed by this declaration.
        ''' </summary>
        Sub OnSystemShutdown(ByVal aShutdownDelay As Integer, ByVal aReason As String)
    End Interface

    ''' <summary>
    ''' Inheriting MultiDbLoginServiceV5_AsyncProxy supplies the standard login calls, so this class
    ''' adds only GetConnectionString for the interface declared in SmartIMSClientSocketLibrary.
    ''' </summary>
    Public Class SmartMultiDBLoginService_AsyncProxy
        Inherits RemObjects.DataAbstract.Server.MultiDbLoginServiceV5_AsyncProxy
        Implements SmartIMSClientSocketLibrary.ISmartMultiDBLoginService_Async

        Public Sub New(ByVal aMessage As RemObjects.SDK.IMessage, ByVal aClientChannel As RemObjects.SDK.IClientChannel)
            MyBase.New(aMessage, aClientChannel)
        End Sub

        Public Sub New(ByVal aMessage As RemObjects.SDK.IMessage, ByVal aClientChannel As RemObjects.SDK.IClientChannel, ByVal aOverrideInterfaceName As String)
            MyBase.New(aMessage, aClientChannel, aOverrideInterfaceName)
        End Sub

        Public Sub New(ByVal aRemoteService As RemObjects.SDK.IRemoteService)
            MyBase.New(aRemoteService)
        End Sub

        Public Sub New(ByVal aRemoteService As RemObjects.SDK.IRemoteService, ByVal aOverrideInterfaceName As String)
            MyBase.New(aRemoteService, aOverrideInterfaceName)
        End Sub

        Protected Overrides Function __GetInterfaceName() As String
            ' Calls go out under this service name unless a constructor overload supplied an
            ' override.
            Return "SmartMultiDBLoginService"
        End Function

        Public Overridable Function BeginGetConnectionString(ByVal aConnectionName As String, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketLibrary.ISmartMultiDBLoginService_Async.BeginGetConnectionString
            Dim r As RemObjects.SDK.IMessage = Me.__GetMessage()
            ' The library name sent is "SmartIMSLibrary" and the method name is
            ' "GetConnectionString"; both must match the server's registration.
            r.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "GetConnectionString")
            ' The request string is written as UTF-8 while the reply is read as ANSI, so the
            ' server side must use those same two encodings; changing either side alone breaks the
            ' exchange.
            r.WriteUtf8String("aConnectionName", aConnectionName)
            r.FinalizeMessage()
            Return Me.__ClientChannel.AsyncDispatch(r, __Callback, __UserData)
        End Function

        Public Overridable Function EndGetConnectionString(ByVal __AsyncResult As System.IAsyncResult) As String Implements SmartIMSClientSocketLibrary.ISmartMultiDBLoginService_Async.EndGetConnectionString
            Dim r As RemObjects.SDK.IMessage = CType(__AsyncResult, RemObjects.SDK.IClientAsyncResult).Message
            Dim __Result As String = r.ReadAnsiString("Result")
            r.Clear()
            Return __Result
        End Function

    End Class

End Namespace
