Imports System
Imports RemObjects.SDK
Imports RemObjects.SDK.Server
Imports RemObjects.DataAbstract
Imports RemObjects.DataAbstract.Data
Imports System.Data.SqlTypes
Imports RemObjects.DataAbstract.Server


Namespace SmartIMSClientSocketLibrary
''' <summary>
''' Non-blocking client for the SmartMultiDBLoginService interface. It adds GetConnectionString to
''' the inherited MultiDbLoginServiceV5 operations.
''' </summary>
Public Class SmartMultiDBLoginService_AsyncProxy
    Inherits MultiDbLoginServiceV5_AsyncProxy
    Implements ISmartMultiDBLoginService_Async

	''' <summary>
	''' Each constructor only forwards its arguments to the base proxy, and the overloads with
	''' aOverrideInterfaceName hand that name to the base as well.
	''' </summary>
	Public Sub New(ByVal aMessage As IMessage, ByVal aClientChannel As IClientChannel)
		MyBase.New(aMessage, aClientChannel)
	
	End Sub
    Public Sub New(ByVal aMessage As IMessage, ByVal aClientChannel As IClientChannel, ByVal aOverrideInterfaceName As String)
        MyBase.New(aMessage, aClientChannel, aOverrideInterfaceName)

    End Sub

    Public Sub New(ByVal aRemoteService As IRemoteService)
        MyBase.New(aRemoteService)

    End Sub
    Public Sub New(ByVal aRemoteService As IRemoteService, ByVal aOverrideInterfaceName As String)
        MyBase.New(aRemoteService, aOverrideInterfaceName)

    End Sub

    ''' <summary>
    ''' Must equal the server's service name exactly.
    ''' </summary>
    Protected Overrides Function __GetInterfaceName() As String 
        Return "SmartMultiDBLoginService"
    End Function


    ''' <summary>
    ''' Begin and End must be paired: the IAsyncResult returned here is what EndGetConnectionString
    ''' later casts to reach the reply message.
    ''' </summary>
    Public Overridable Function BeginGetConnectionString(ByVal aConnectionName As String, ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements ISmartMultiDBLoginService_Async.BeginGetConnectionString
       Dim __Message As IMessage = __GetMessage()
       ' The namespace, the active interface name and the method name together address the remote
       ' operation, so all three must match what the server exposes.
       __Message.InitializeRequestMessage(__ClientChannel, "SmartIMSClientSocketLibrary", __GetActiveInterfaceName(), "GetConnectionString")
       ' The name goes as UTF-8, but the reply is read as ANSI. Both encodings must match the
       ' server's declaration.
       __Message.WriteUtf8String("aConnectionName", aConnectionName)

       ' The message is finalized only after every parameter is written and before dispatch.
       __Message.FinalizeMessage()
       ' This returns without waiting; __Callback receives the result, with __UserData, once the
       ' call completes.
       Return __ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function

    Public Overridable Function EndGetConnectionString(ByVal __AsyncResult As IAsyncResult) As String Implements ISmartMultiDBLoginService_Async.EndGetConnectionString
       ' The CType throws if the passed result does not implement IClientAsyncResult.
       Dim __Message As IMessage = CType(__AsyncResult, RemObjects.SDK.IClientAsyncResult).Message
       Dim __Result As String = __Message.ReadAnsiString("Result")
       ' The string is copied into a local first, so clearing the message afterwards does not lose
       ' it.
       __Message.Clear()
       Return __Result
    End Function

End Class
End Namespace
