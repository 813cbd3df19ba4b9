' Client proxy for a login service that extends the multi-database login proxy with one call,
' which fetches a connection string by name. Factory methods return the proxy as
' ISmartMultiDBLoginService. A single proxy instance serves both ISmartMultiDBLoginService
' interfaces, because GetConnectionString implements each of them.
Imports RemObjects.DataAbstract.Server
Imports RemObjects.SDK


Namespace SmartIMSLibrary
Public Class SmartMultiDBLoginService_Proxy
	Inherits MultiDbLoginServiceV5_Proxy
	Implements ISmartMultiDBLoginService, SmartIMSClientSocketLibrary.ISmartMultiDBLoginService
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
	''' Default service name placed in requests unless an override name was passed to a constructor.
	''' </summary>
	Protected Overrides Function __GetInterfaceName() As String
		Return "SmartMultiDBLoginService"
	End Function

	#Region " Methods "
	Public Overridable Function GetConnectionString(ByVal aConnectionName As String) As String Implements ISmartMultiDBLoginService.GetConnectionString, SmartIMSClientSocketLibrary.ISmartMultiDBLoginService.GetConnectionString
		Dim __Message As IMessage = Me.__GetMessage

		__Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName, "GetConnectionString")
		' The name goes out as UTF-8 but the result is read as an ANSI string; each encoding must
		' agree with what the server streams for this method.
		__Message.WriteUtf8String("aConnectionName", aConnectionName)
		__Message.FinalizeMessage()

		Me.__ClientChannel.Dispatch(__Message)

		Dim Result As String = __Message.ReadAnsiString("Result")

		' Clear runs only after the result has been copied into a local, since it resets the
		' message for reuse.
		__Message.Clear()

		Return Result
	End Function
	#End Region
End Class
''' <summary>
''' CoSmartMultiDBLoginService is a class that is able to create new instances of the type ISmartMultiDBLoginService
''' </summary>
Public Class CoSmartMultiDBLoginService
	''' <summary>
	''' Creates a new instance of ISmartMultiDBLoginService
	''' </summary>
	Public Shared Function Create(ByVal aMessage As IMessage, ByVal aClientChannel As IClientChannel) As ISmartMultiDBLoginService
		Return New SmartMultiDBLoginService_Proxy(aMessage, aClientChannel)
	End Function

	''' <summary>
	''' Creates a new instance of ISmartMultiDBLoginService
	''' </summary>
	Public Shared Function Create(ByVal aRemoteService As IRemoteService) As ISmartMultiDBLoginService
		Return New SmartMultiDBLoginService_Proxy(aRemoteService)
	End Function
End Class
End Namespace
