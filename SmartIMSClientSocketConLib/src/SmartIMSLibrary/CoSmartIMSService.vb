' Factory methods that wrap a message and client channel, or a remote service, in a
' SmartIMSService_Proxy returned as ISmartIMSService.
Imports RemObjects.SDK

Namespace SmartIMSLibrary
  Public Class CoSmartIMSService
    Public Shared Function Create(ByVal aMessage As IMessage, ByVal aClientChannel As IClientChannel) As ISmartIMSService
      Return New SmartIMSService_Proxy(aMessage, aClientChannel)
    End Function
    Public Shared Function Create(ByVal aRemoteService As IRemoteService) As ISmartIMSService
      Return New SmartIMSService_Proxy(aRemoteService)
    End Function
  End Class
End Namespace
