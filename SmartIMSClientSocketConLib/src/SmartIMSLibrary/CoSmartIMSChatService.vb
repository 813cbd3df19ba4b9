' Client-side proxy for a remote chat service: each call packs its arguments into a request
' message, sends it over the client channel and, where the call returns something, reads back a
' named result. Every method uses the message from the base proxy in the same order: initialize,
' write, finalize, dispatch, read, clear. A result must therefore be read before Clear.
' CoSmartIMSChatService supplies factory methods that hand the proxy out as ISmartIMSChatService.
Imports RemObjects.SDK

Namespace SmartIMSLibrary
Public Class SmartIMSChatService_Proxy
	Inherits RemObjects.SDK.Proxy
	Implements ISmartIMSChatService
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
	''' Default service name sent in requests; the constructors taking aOverrideInterfaceName let a
	''' caller target a different name instead.
	''' </summary>
	Protected Overrides Function __GetInterfaceName() As String
		Return "SmartIMSChatService"
	End Function

	#Region " Methods "
	Public Overridable Function Login(ByVal aUserID As String) As String Implements ISmartIMSChatService.Login
		Dim __Message As IMessage = __GetMessage()

		' The namespace, active service name and method name together must match the server's so
		' that the request reaches the intended method.
		__Message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "Login")
		' Parameters are written by name, so these name strings must match the server's parameter
		' names.
		__Message.WriteWideString("aUserID", aUserID)
		__Message.FinalizeMessage()

		__ClientChannel.Dispatch(__Message)

		' Dispatch is synchronous, so the reply is already in the message and the result can be
		' read straight after it.
		Dim Result As String = __Message.ReadWideString("Result")

		__Message.Clear()

		Return Result
	End Function

	Public Overridable Sub Logout() Implements ISmartIMSChatService.Logout
		Dim __Message As IMessage = __GetMessage()

		__Message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "Logout")
		__Message.FinalizeMessage()

		__ClientChannel.Dispatch(__Message)

		__Message.Clear()

	End Sub

	Public Overridable Sub SendMessage(ByVal aMessageText As String, ByVal aDestination As String) Implements ISmartIMSChatService.SendMessage
		Dim __Message As IMessage = __GetMessage()

		__Message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "SendMessage")
		__Message.WriteWideString("aMessageText", aMessageText)
		__Message.WriteWideString("aDestination", aDestination)
		__Message.FinalizeMessage()

		__ClientChannel.Dispatch(__Message)

		__Message.Clear()

	End Sub

	Public Overridable Function GetLoggedUsers() As TUserInfo() Implements ISmartIMSChatService.GetLoggedUsers
		Dim __Message As IMessage = __GetMessage()

		__Message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "GetLoggedUsers")
		__Message.FinalizeMessage()

		__ClientChannel.Dispatch(__Message)

		' The array of user records comes back as one value named Result and is deserialised with
		' the default streaming format.
		Dim Result As TUserInfo() = CType(__Message.Read("Result", GetType(TUserInfo()), StreamingFormat.Default), TUserInfo())

		__Message.Clear()

		Return Result
	End Function
	#End Region
End Class

Public Class CoSmartIMSChatService
	Public Shared Function Create(ByVal aMessage As IMessage, ByVal aClientChannel As IClientChannel) As ISmartIMSChatService
		Return New SmartIMSChatService_Proxy(aMessage, aClientChannel)
	End Function

	Public Shared Function Create(ByVal aRemoteService As IRemoteService) As ISmartIMSChatService
		Return New SmartIMSChatService_Proxy(aRemoteService)
	End Function
End Class
End Namespace
