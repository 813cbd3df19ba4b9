' Client-side plumbing for calling the remote "SmartBELDEMEXService": a blocking proxy, an
' asynchronous proxy, and a static factory for each. Both proxies take every call method from the
' SmartLicenseService proxies they inherit. The only thing they change is the service name
' reported through InterfaceName, so they add no operations of their own. Callers normally go
' through the Co... factories. Each factory picks the proxy constructor that matches how the
' connection is described: a message plus channel, an existing remote service, a URI or a URL
' string.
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
    ''' Blocking proxy: inherits every operation from SmartLicenseService_Proxy and only points them
    ''' at the BELDEMEX service through the InterfaceName override.
    ''' </summary>
    Public Class SmartBELDEMEXService_Proxy

        Inherits SmartLicenseService_Proxy

        Implements GalleFen.SmartIMSLibrary.ISmartBELDEMEXService

        ''' <summary>
        ''' Overrides the name the base proxy reports for the remote service, so inherited
        ''' operations are addressed to SmartBELDEMEXService rather than to the name the base class
        ''' reports.
        ''' </summary>
        Public Overloads Overrides ReadOnly Property InterfaceName As String
            Get
                Return "SmartBELDEMEXService"
            End Get
        End Property

        ''' <summary>
        ''' Uses a caller-supplied message format and transport channel, passed unchanged to the
        ''' base proxy.
        ''' </summary>
        Public Sub New(ByVal message As RemObjects.SDK.IMessage, ByVal clientChannel As RemObjects.SDK.IClientChannel)
            MyBase.New(message, clientChannel)
        End Sub

        ''' <summary>
        ''' Also forwards an interface name to the base proxy, alongside the InterfaceName override;
        ''' how the two interact is decided in the base class.
        ''' </summary>
        Public Sub New(ByVal message As RemObjects.SDK.IMessage, ByVal clientChannel As RemObjects.SDK.IClientChannel, ByVal interfaceName As String)
            MyBase.New(message, clientChannel, interfaceName)
        End Sub

        ''' <summary>
        ''' Reuses an existing IRemoteService connection object instead of a separate message and
        ''' channel.
        ''' </summary>
        Public Sub New(ByVal remoteService As RemObjects.SDK.IRemoteService)
            MyBase.New(remoteService)
        End Sub

        Public Sub New(ByVal remoteService As RemObjects.SDK.IRemoteService, ByVal interfaceName As String)
            MyBase.New(remoteService, interfaceName)
        End Sub

        ''' <summary>
        ''' The URI and URL forms hand only an address to the base proxy and leave the message and
        ''' channel setup to it.
        ''' </summary>
        Public Sub New(ByVal uri As System.Uri)
            MyBase.New(uri)
        End Sub

        Public Sub New(ByVal url As String)
            MyBase.New(url)
        End Sub

    End Class

    ''' <summary>
    ''' Factories return ISmartBELDEMEXService, so callers are not tied to the concrete proxy type and it
    ''' can be swapped without changing them.
    ''' </summary>
    Public Class CoSmartBELDEMEXService
        ''' <summary>
        ''' Each overload forwards its arguments to the matching proxy constructor; the two
        ''' interfaceName constructors have no factory and must be called directly.
        ''' </summary>
        Public Shared Function Create(ByVal message As RemObjects.SDK.IMessage, ByVal clientChannel As RemObjects.SDK.IClientChannel) As GalleFen.SmartIMSLibrary.ISmartBELDEMEXService
            Return New GalleFen.SmartIMSLibrary.SmartBELDEMEXService_Proxy(message, clientChannel)
        End Function

        Public Shared Function Create(ByVal remoteService As RemObjects.SDK.IRemoteService) As GalleFen.SmartIMSLibrary.ISmartBELDEMEXService
            Return New GalleFen.SmartIMSLibrary.SmartBELDEMEXService_Proxy(remoteService)
        End Function

        Public Shared Function Create(ByVal uri As System.Uri) As GalleFen.SmartIMSLibrary.ISmartBELDEMEXService
            Return New GalleFen.SmartIMSLibrary.SmartBELDEMEXService_Proxy(uri)
        End Function

        Public Shared Function Create(ByVal url As String) As GalleFen.SmartIMSLibrary.ISmartBELDEMEXService
            Return New GalleFen.SmartIMSLibrary.SmartBELDEMEXService_Proxy(url)
        End Function
    End Class

    ''' <summary>
    ''' Asynchronous counterpart: inherits the Begin/End and Task-based calls of
    ''' SmartLicenseService_AsyncProxy and, like the blocking proxy, changes only the service name.
    ''' </summary>
    Public Class SmartBELDEMEXService_AsyncProxy

        Inherits SmartLicenseService_AsyncProxy

        Implements GalleFen.SmartIMSLibrary.ISmartBELDEMEXService_Async

        ''' <summary>
        ''' Must stay identical to the blocking proxy's name so both proxies address the same
        ''' service.
        ''' </summary>
        Public Overloads Overrides ReadOnly Property InterfaceName As String
            Get
                Return "SmartBELDEMEXService"
            End Get
        End Property

        ''' <summary>
        ''' These constructors mirror the blocking proxy one for one and forward straight to the
        ''' base class.
        ''' </summary>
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

    End Class

    ''' <summary>
    ''' Asynchronous factories. Each overload mirrors a constructor of SmartBELDEMEXService_AsyncProxy
    ''' and returns it as ISmartBELDEMEXService_Async.
    ''' </summary>
    Public Class CoSmartBELDEMEXServiceAsync
        ''' <summary>
        ''' Unlike CoSmartBELDEMEXService, each overload here yields the async proxy, typed as
        ''' ISmartBELDEMEXService_Async.
        ''' </summary>
        Public Shared Function Create(ByVal message As RemObjects.SDK.IMessage, ByVal clientChannel As RemObjects.SDK.IClientChannel) As GalleFen.SmartIMSLibrary.ISmartBELDEMEXService_Async
            Return New GalleFen.SmartIMSLibrary.SmartBELDEMEXService_AsyncProxy(message, clientChannel)
        End Function

        Public Shared Function Create(ByVal remoteService As RemObjects.SDK.IRemoteService) As GalleFen.SmartIMSLibrary.ISmartBELDEMEXService_Async
            Return New GalleFen.SmartIMSLibrary.SmartBELDEMEXService_AsyncProxy(remoteService)
        End Function

        Public Shared Function Create(ByVal uri As System.Uri) As GalleFen.SmartIMSLibrary.ISmartBELDEMEXService_Async
            Return New GalleFen.SmartIMSLibrary.SmartBELDEMEXService_AsyncProxy(uri)
        End Function

        Public Shared Function Create(ByVal url As String) As GalleFen.SmartIMSLibrary.ISmartBELDEMEXService_Async
            Return New GalleFen.SmartIMSLibrary.SmartBELDEMEXService_AsyncProxy(url)
        End Function
    End Class

End Namespace
