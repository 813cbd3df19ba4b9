' Turns incoming server event messages into calls on client-side listeners, with one shared method
' per event spread over three invoker classes. Each method first reads the event's parameters from
' the IMessage by name, then walks the registered handlers by index and calls the matching
' interface method on each with the same values. The handlers and the message come from the
' caller, and the methods keep no state of their own.
Imports RemObjects.SDK

Namespace SmartIMSLibrary
  <System.Reflection.Obfuscation(Exclude:=True)> _
  Public Class HTTPChatServerEvents_EventSinkInvoker
    Inherits EventSinkInvoker

    <System.Reflection.Obfuscation(Exclude:=True)> _
    Public Shared Sub Invoke_OnMandatoryClose(ByVal __Handlers As IROEventSinkHandlers, ByVal __Message As IMessage)
      Dim I As Integer
      ' Parameters are read once, before the loop, so every handler gets the same strings; with
      ' zero handlers the message is still read but nothing is called.
      Dim aClientID As String = __Message.ReadWideString("aClientID")
      Dim aReason As String = __Message.ReadWideString("aReason")
      I = 0
      While I < __Handlers.Count
        ' CType throws if a registered handler does not implement IHTTPChatServerEvents, which
        ' ends the loop before later handlers are called.
        CType(__Handlers.Item(I), IHTTPChatServerEvents).OnMandatoryClose(aClientID, aReason)
        I += 1
      End While
    End Sub
    <System.Reflection.Obfuscation(Exclude:=True)> _
    Public Shared Sub Invoke_OnSystemShutdown(ByVal __Handlers As IROEventSinkHandlers, ByVal __Message As IMessage)
      Dim I As Integer
      Dim aReason As String
      Dim aShutdownDelay As Integer = __Message.ReadInt32("aShutdownDelay")
      aReason = __Message.ReadWideString("aReason")
      I = 0
      While I < __Handlers.Count
        CType(__Handlers.Item(I), IHTTPChatServerEvents).OnSystemShutdown(aShutdownDelay, aReason)
        I += 1
      End While
    End Sub
  End Class

  <System.Reflection.Obfuscation(Exclude:=True)> _
  Public Class SmartIMSApprovalEvents_EventSinkInvoker
    Inherits EventSinkInvoker

    <System.Reflection.Obfuscation(Exclude:=True)> _
    Public Shared Sub Invoke_OnRequestApproval(ByVal __Handlers As IROEventSinkHandlers, ByVal __Message As IMessage)
      Dim I As Integer
      Dim aApproverUserID As String
      Dim aTransactionID As String = __Message.ReadWideString("aTransactionID")
      aApproverUserID = __Message.ReadWideString("aApproverUserID")
      I = 0
      While I < __Handlers.Count
        CType(__Handlers.Item(I), ISmartIMSApprovalEvents).OnRequestApproval(aTransactionID, aApproverUserID)
        I += 1
      End While
    End Sub
  End Class

  <System.Reflection.Obfuscation(Exclude:=True)> _
  Public Class SmartIMSApprovalRespondEvents_EventSinkInvoker
    Inherits EventSinkInvoker

    <System.Reflection.Obfuscation(Exclude:=True)> _
    Public Shared Sub Invoke_OnRespondApproval(ByVal __Handlers As IROEventSinkHandlers, ByVal __Message As IMessage)
      Dim I As Integer
      Dim aRequestorID As String
      Dim aTransactionID As String = __Message.ReadWideString("aTransactionID")
      aRequestorID = __Message.ReadWideString("aRequestorID")
      I = 0
      ' Handlers are called in index order, one at a time; an exception from one stops the rest
      ' from being notified.
      While I < __Handlers.Count
        CType(__Handlers.Item(I), ISmartIMSApprovalRespondEvents).OnRespondApproval(aTransactionID, aRequestorID)
        I += 1
      End While
    End Sub
  End Class

End Namespace
