' Declares a login contract that extends the Data Abstract multi-database login service with one
' extra call, GetConnectionString, and supplies an asynchronous client for it. The async proxy
' builds each request by hand. Begin writes the connection name into a message and dispatches it
' on the channel. End reads the string answer back out of the message carried by the IAsyncResult
' and then releases it. The Task form chains the two. Each Begin should be paired with exactly one
' End, because End is where the message is cleared once dispatch succeeded.
Option Strict Off
Option Explicit On
Imports System.Runtime.CompilerServices
Imports RemObjects.SDK
Imports RemObjects.SDK.Types
Imports RemObjects.SDK.AspNet
Imports RemObjects.DataAbstract
Imports RemObjects.DataAbstract.Server

Namespace SmartIMSLibrary

    ''' <summary>
    ''' Synchronous contract: all login operations come from IMultiDbLoginServiceV5, and only the
    ''' connection-string lookup is new.
    ''' </summary>
    Public Interface ISmartLicenseMultiDBLoginService
        Inherits RemObjects.DataAbstract.Server.IMultiDbLoginServiceV5
        Function GetConnectionString(ByVal aConnectionName As String) As String
    End Interface

    ''' <summary>
    ''' The same extra call in the async shapes: a Begin/End pair taking a callback and user state,
    ''' plus a Task wrapper.
    ''' </summary>
    Public Interface ISmartLicenseMultiDBLoginService_Async
        Inherits RemObjects.DataAbstract.Server.IMultiDbLoginServiceV5_Async
        Function BeginGetConnectionString(ByVal aConnectionName As String, ByVal ___Callback As AsyncCallback, ByVal ___UserData As Object) As IAsyncResult
        Function EndGetConnectionString(ByVal ___AsyncResult As IAsyncResult) As String
        Function GetConnectionStringAsync(ByVal aConnectionName As String) As Task(Of String)
    End Interface

    ''' <summary>
    ''' Inherits the async login calls and adds the request and response handling for
    ''' GetConnectionString.
    ''' </summary>
    Public Class SmartLicenseMultiDBLoginService_AsyncProxy

        Inherits RemObjects.DataAbstract.Server.MultiDbLoginServiceV5_AsyncProxy

        Implements GalleFen.SmartIMSLibrary.ISmartLicenseMultiDBLoginService_Async

        ''' <summary>
        ''' Name of the remote service this proxy represents; the request below is addressed through
        ''' ActiveInterfaceName from the base class.
        ''' </summary>
        Public Overloads Overrides ReadOnly Property InterfaceName As String
            Get
                Return "SmartLicenseMultiDBLoginService"
            End Get
        End Property

        Public Sub New(ByVal message As RemObjects.SDK.IMessage, ByVal clientChannel As RemObjects.SDK.IClientChannel)
            MyBase.New(message, clientChannel)
        End Sub

        Public Sub New(ByVal message As RemObjects.SDK.IMessage, ByVal clientChannel As RemObjects.SDK.IClientChannel, ByVal interfaceName As String)
            MyBase.New(message, clientChannel, interfaceName)
        End Sub

        Public Sub New(ByVal remoteService As RemObjects.SDK.IRemoteService)
            MyBase.New(remoteService)
        End Sub

        Public Sub New(ByVal remoteService As RemObjects.SDK.IRemoteService, ByVal interfaceName As String)
            MyBase.New(remoteService, interfaceName)
        End Sub

        Public Sub New(ByVal uri As System.Uri)
            MyBase.New(uri)
        End Sub

        Public Sub New(ByVal url As String)
            MyBase.New(url)
        End Sub

        Public Overridable Function BeginGetConnectionString(ByVal aConnectionName As String, ByVal ___Callback As AsyncCallback, ByVal ___UserData As Object) As IAsyncResult Implements GalleFen.SmartIMSLibrary.ISmartLicenseMultiDBLoginService_Async.BeginGetConnectionString
            ' The message obtained here is later reached in EndGetConnectionString through the
            ' returned IAsyncResult.
            Dim ___message As IMessage = ___GetMessage()
            Try
                ' Header fields the request carries: namespace "SmartIMSLibrary", the active
                ' interface name and the operation name "GetConnectionString".
                ___message.InitializeRequestMessage(ClientChannel, "SmartIMSLibrary", ActiveInterfaceName, "GetConnectionString")
                ' The field name must equal the server's parameter name; the value is written as
                ' UTF-8.
                ___message.WriteUtf8String("aConnectionName", aConnectionName)
                ___message.FinalizeMessage()
                ' Returns once the message is handed to the channel; the callback, if one was
                ' given, is invoked when the call completes.
                Return ClientChannel.AsyncDispatch(___message, ___Callback, ___UserData)
            Catch ___ex As Exception
                ' If building or dispatching fails, the message is released here, because no
                ' IAsyncResult exists to carry it to End.
                ___ClearMessage(___message)
                Throw ___ex
            End Try
        End Function

        Public Overridable Function EndGetConnectionString(ByVal ___AsyncResult As IAsyncResult) As String Implements GalleFen.SmartIMSLibrary.ISmartLicenseMultiDBLoginService_Async.EndGetConnectionString
            ' The cast requires the IAsyncResult returned by Begin, since that object carries the
            ' reply message.
            Dim ___message As IMessage = CType(___AsyncResult, RemObjects.SDK.IClientAsyncResult).Message
            Try
                ' Reads the field "Result", decoded as an ANSI string rather than the UTF-8 used
                ' for the request field.
                Dim ___loc1 As String = ___message.ReadAnsiString("Result")
                Return ___loc1
            Finally
                ' Releases the message whether or not reading succeeds, so End can be called only
                ' once per Begin.
                ___ClearMessage(___message)
            End Try
        End Function

        Public Overridable Function GetConnectionStringAsync(ByVal aConnectionName As String) As Task(Of String) Implements GalleFen.SmartIMSLibrary.ISmartLicenseMultiDBLoginService_Async.GetConnectionStringAsync
            ' Begin runs immediately on the calling thread, so errors while building or
            ' dispatching the request are thrown here instead of being stored in the Task; End
            ' runs when the dispatch completes.
            Return Task(Of String).Factory.FromAsync(BeginGetConnectionString(aConnectionName, Nothing, Nothing), AddressOf EndGetConnectionString)
        End Function

    End Class

    Public Class CoSmartLicenseMultiDBLoginServiceAsync
        ''' <summary>
        ''' The factory overloads cover four of the six proxy constructors; the interfaceName forms
        ''' have no factory.
        ''' </summary>
        Public Shared Function Create(ByVal message As RemObjects.SDK.IMessage, ByVal clientChannel As RemObjects.SDK.IClientChannel) As GalleFen.SmartIMSLibrary.ISmartLicenseMultiDBLoginService_Async
            Return New GalleFen.SmartIMSLibrary.SmartLicenseMultiDBLoginService_AsyncProxy(message, clientChannel)
        End Function

        Public Shared Function Create(ByVal remoteService As RemObjects.SDK.IRemoteService) As GalleFen.SmartIMSLibrary.ISmartLicenseMultiDBLoginService_Async
            Return New GalleFen.SmartIMSLibrary.SmartLicenseMultiDBLoginService_AsyncProxy(remoteService)
        End Function

        Public Shared Function Create(ByVal uri As System.Uri) As GalleFen.SmartIMSLibrary.ISmartLicenseMultiDBLoginService_Async
            Return New GalleFen.SmartIMSLibrary.SmartLicenseMultiDBLoginService_AsyncProxy(uri)
        End Function

        Public Shared Function Create(ByVal url As String) As GalleFen.SmartIMSLibrary.ISmartLicenseMultiDBLoginService_Async
            Return New GalleFen.SmartIMSLibrary.SmartLicenseMultiDBLoginService_AsyncProxy(url)
        End Function
    End Class

End Namespace
