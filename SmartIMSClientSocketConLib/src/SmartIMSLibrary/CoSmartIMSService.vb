Imports RemObjects.SDK

Namespace SmartIMSLibrary
  ''' <summary>
  ''' Both overloads return a new SmartIMSService_Proxy, typed as ISmartIMSService.
  ''' </summary>
  Public Class CoSmartIMSService
    Public Shared Function Create(ByVal aMessage As IMessage, ByVal aClientChannel As IClientChannel) As ISmartIMSService
      Return CType(New SmartIMSService_Proxy(aMessage, aClientChannel), ISmartIMSService)
    End Function
    Public Shared Function Create(ByVal aRemoteService As IRemoteService) As ISmartIMSService
      Return CType(New SmartIMSService_Proxy(aRemoteService), ISmartIMSService)
    End Function
  End Class
End Namespace
