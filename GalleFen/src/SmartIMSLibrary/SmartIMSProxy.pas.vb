' Client-side proxies for two remote services in the SmartIMSLibrary namespace: a license service
' reached through Begin/End and Task-based calls, and a multi-database login service reached
' through one blocking call. Each remote call writes its arguments by name into an IMessage,
' finalizes it, and sends it through ClientChannel. The reply is read back out of that same
' message object, which is then passed to ___ClearMessage. In the async service, the message
' handed out by BeginX lives on inside the returned IAsyncResult until the matching EndX reads the
' reply and clears it, so every Begin call needs exactly one End call with its result. The Co
' classes are factory front ends that hide the proxy types behind their interfaces.
Option Strict On
Option Explicit On

Imports System.Threading.Tasks
Imports RemObjects.DataAbstract.Server
Imports RemObjects.DataAbstract
Imports RemObjects.SDK
Imports RemObjects.SDK.Types

Namespace SmartIMSLibrary
  
  ''' <summary>
  ''' Async proxy for the SmartLicenseService operations, layered on the DataAbstract service async
  ''' proxy it inherits. Each operation comes as BeginX (send), EndX (read the reply) and, for most,
  ''' XAsync (a Task wrapping the pair). The class keeps no state of its own beyond what the base
  ''' holds.
  ''' </summary>
  Public Class SmartLicenseService_AsyncProxy
    Inherits RemObjects.DataAbstract.Server.DataAbstractService_AsyncProxy
    Implements ISmartLicenseService_Async 

    Public Sub New(message As RemObjects.SDK.IMessage, clientChannel As RemObjects.SDK.IClientChannel)
      MyBase.New(message, clientChannel)
    End Sub
    
    ''' <summary>
    ''' The interfaceName overloads pass a service name to the base in place of the InterfaceName
    ''' default, so the same proxy can address a service published under another name.
    ''' </summary>
    Public Sub New(message As RemObjects.SDK.IMessage, clientChannel As RemObjects.SDK.IClientChannel, interfaceName as String)
      MyBase.New(message, clientChannel, interfaceName)
    End Sub
    
    Public Sub New(remoteService As RemObjects.SDK.IRemoteService)
      MyBase.New(remoteService)
    End Sub
    
    Public Sub New(remoteService As RemObjects.SDK.IRemoteService, interfaceName as String)
      MyBase.New(remoteService, interfaceName)
    End Sub
    
    ''' <summary>
    ''' The Uri and String overloads leave channel and message setup to the base constructor.
    ''' </summary>
    Public Sub New(uri As Uri)
      MyBase.New(uri)
    End Sub
    
    Public Sub New(url As String)
      MyBase.New(url)
    End Sub
    
    ''' <summary>
    ''' Name of the remote service as this proxy knows it. Requests themselves are addressed with
    ''' ActiveInterfaceName from the base class, not with this property directly.
    ''' </summary>
    Public Overrides ReadOnly Property InterfaceName As String
      Get
        Return "SmartLicenseService"
      End Get
    End Property
    
    ''' <summary>
    ''' Sends a CustomSQLGetData request without waiting. It returns the channel's IAsyncResult,
    ''' which must later be passed to EndCustomSQLGetData to collect the Binary reply and release
    ''' the message.
    ''' </summary>
    Public Overridable Function BeginCustomSQLGetData(aSQLText as String, aIncludeSchema as Boolean, aMaxRecords as Int32, ByVal ___Callback As AsyncCallback, ___UserData As Object) As IAsyncResult Implements ISmartLicenseService_Async.BeginCustomSQLGetData
      Dim ___Msg As IMessage = ___GetMessage()
      Try
        ' Stamps the message with the library name "SmartIMSLibrary", the active service name and
        ' the operation name. The server dispatches on these names, so the operation string must
        ' match the service definition exactly.
        ___Msg.InitializeRequestMessage(ClientChannel, "SmartIMSLibrary", ActiveInterfaceName, "CustomSQLGetData")
        ' Arguments are written by name and in declaration order, and each Write method fixes how
        ' the value is encoded. Names, order and write methods must stay in step with the service
        ' definition, or the server will misread the request.
        ___Msg.WriteUtf8String("aSQLText", aSQLText)
        ___Msg.WriteBoolean("aIncludeSchema", aIncludeSchema)
        ___Msg.WriteInt32("aMaxRecords", aMaxRecords)
              
        ' Finalizing comes after the last write and before dispatch, so the message is complete
        ' when the channel sends it.
        ___Msg.FinalizeMessage()
        
        ' On success the message is deliberately not cleared here, because the async result keeps
        ' it and the End method reads the reply from it.
        Return ClientChannel.AsyncDispatch(___Msg, ___Callback, ___UserData)
      Catch Ex As Exception
        ' Only a failure before or during dispatch clears the message here, since no End call will
        ' ever run for it. The exception is then rethrown to the caller.
        ___ClearMessage(___Msg)
        Throw Ex
      End Try
    End Function
        
    ''' <summary>
    ''' Completes CustomSQLGetData by reading the reply from the message carried in the async
    ''' result.
    ''' </summary>
    Public Overridable Function EndCustomSQLGetData(___AsyncResult As IAsyncResult) As Binary Implements ISmartLicenseService_Async.EndCustomSQLGetData
      ' The cast needs the IAsyncResult returned by BeginCustomSQLGetData. Any other object that
      ' does not implement IClientAsyncResult makes CType throw an InvalidCastException.
      Dim ___Msg As IMessage = CType(___AsyncResult, IClientAsyncResult).Message
      Try
        
        Dim ___result As RemObjects.SDK.Types.Binary 
        ' Complex types are read through the general Read call with the target type and the
        ' default streaming format, then cast back to Binary.
        ___result = CType(___Msg.Read("Result", GetType(RemObjects.SDK.Types.Binary), RemObjects.SDK.StreamingFormat.Default), RemObjects.SDK.Types.Binary)
        Return ___result
      
      Finally
        ' The message is cleared whether reading succeeds or throws, so each completed Begin/End
        ' pair releases its message once.
        ___ClearMessage(___Msg)
      End Try
    End Function
    
    Public Overridable Function CustomSQLGetDataAsync(aSQLText as String, aIncludeSchema as Boolean, aMaxRecords as Int32) As Task(Of Binary) Implements ISmartLicenseService_Async.CustomSQLGetDataAsync
      ' The Begin call runs immediately, with no callback or user state, and FromAsync completes
      ' the task by calling EndCustomSQLGetData. For example, CustomSQLGetDataAsync(sql, True,
      ' 100) sends aSQLText=sql, aIncludeSchema=True and aMaxRecords=100 at once, and the task's
      ' value is the Binary read under "Result". An exception thrown by Begin escapes this method
      ' directly rather than faulting the task.
      Return Task(Of Binary).Factory.FromAsync(BeginCustomSQLGetData(aSQLText, aIncludeSchema, aMaxRecords, Nothing, Nothing), AddressOf EndCustomSQLGetData)
      
    End Function
        
    ''' <summary>
    ''' Sends a CompressDataToFile request carrying the SQL text, a file name and a connection
    ''' string.
    ''' </summary>
    Public Overridable Function BeginCompressDataToFile(aSQLText as String, aFileName as String, aConnectionString as String, ByVal ___Callback As AsyncCallback, ___UserData As Object) As IAsyncResult Implements ISmartLicenseService_Async.BeginCompressDataToFile
      Dim ___Msg As IMessage = ___GetMessage()
      Try
        ___Msg.InitializeRequestMessage(ClientChannel, "SmartIMSLibrary", ActiveInterfaceName, "CompressDataToFile")
        ___Msg.WriteUtf8String("aSQLText", aSQLText)
        ' aFileName and aConnectionString use ANSI encoding while aSQLText uses UTF-8. The
        ' encodings differ per parameter and must not be unified on one side only.
        ___Msg.WriteAnsiString("aFileName", aFileName)
        ___Msg.WriteAnsiString("aConnectionString", aConnectionString)
              
        ___Msg.FinalizeMessage()
        
        Return ClientChannel.AsyncDispatch(___Msg, ___Callback, ___UserData)
      Catch Ex As Exception
        ___ClearMessage(___Msg)
        Throw Ex
      End Try
    End Function
        
    Public Overridable Function EndCompressDataToFile(___AsyncResult As IAsyncResult) As Boolean Implements ISmartLicenseService_Async.EndCompressDataToFile
      Dim ___Msg As IMessage = CType(___AsyncResult, IClientAsyncResult).Message
      Try
        
        Dim ___result As Boolean 
        ' The outcome is the Boolean the server returns under "Result".
        ___result = ___Msg.ReadBoolean("Result")
        Return ___result
      
      Finally
        ___ClearMessage(___Msg)
      End Try
    End Function
    
    ''' <summary>
    ''' Task form of the CompressDataToFile pair, resolving to the server's Boolean result.
    ''' </summary>
    Public Overridable Function CompressDataToFileAsync(aSQLText as String, aFileName as String, aConnectionString as String) As Task(Of Boolean) Implements ISmartLicenseService_Async.CompressDataToFileAsync
      Return Task(Of Boolean).Factory.FromAsync(BeginCompressDataToFile(aSQLText, aFileName, aConnectionString, Nothing, Nothing), AddressOf EndCompressDataToFile)
      
    End Function
        
    ''' <summary>
    ''' Same as CompressDataToFile, plus an aFileSource argument written between aFileName and
    ''' aConnectionString.
    ''' </summary>
    Public Overridable Function BeginCompressDataToRecord(aSQLText as String, aFileName as String, aFileSource as String, aConnectionString as String, ByVal ___Callback As AsyncCallback, ___UserData As Object) As IAsyncResult Implements ISmartLicenseService_Async.BeginCompressDataToRecord
      Dim ___Msg As IMessage = ___GetMessage()
      Try
        ___Msg.InitializeRequestMessage(ClientChannel, "SmartIMSLibrary", ActiveInterfaceName, "CompressDataToRecord")
        ___Msg.WriteUtf8String("aSQLText", aSQLText)
        ___Msg.WriteAnsiString("aFileName", aFileName)
        ___Msg.WriteAnsiString("aFileSource", aFileSource)
        ___Msg.WriteAnsiString("aConnectionString", aConnectionString)
              
        ___Msg.FinalizeMessage()
        
        Return ClientChannel.AsyncDispatch(___Msg, ___Callback, ___UserData)
      Catch Ex As Exception
        ___ClearMessage(___Msg)
        Throw Ex
      End Try
    End Function
        
    ''' <summary>
    ''' Reads only the Boolean "Result" field from the reply.
    ''' </summary>
    Public Overridable Function EndCompressDataToRecord(___AsyncResult As IAsyncResult) As Boolean Implements ISmartLicenseService_Async.EndCompressDataToRecord
      Dim ___Msg As IMessage = CType(___AsyncResult, IClientAsyncResult).Message
      Try
        
        Dim ___result As Boolean 
        ___result = ___Msg.ReadBoolean("Result")
        Return ___result
      
      Finally
        ___ClearMessage(___Msg)
      End Try
    End Function
    
    ''' <summary>
    ''' Task form of the CompressDataToRecord pair, with the same four arguments forwarded in order.
    ''' </summary>
    Public Overridable Function CompressDataToRecordAsync(aSQLText as String, aFileName as String, aFileSource as String, aConnectionString as String) As Task(Of Boolean) Implements ISmartLicenseService_Async.CompressDataToRecordAsync
      Return Task(Of Boolean).Factory.FromAsync(BeginCompressDataToRecord(aSQLText, aFileName, aFileSource, aConnectionString, Nothing, Nothing), AddressOf EndCompressDataToRecord)
      
    End Function
        
    ''' <summary>
    ''' Sends a CustomSQLExecuteCommand request whose single argument is the UTF-8 SQL text.
    ''' </summary>
    Public Overridable Function BeginCustomSQLExecuteCommand(aSQLText as String, ByVal ___Callback As AsyncCallback, ___UserData As Object) As IAsyncResult Implements ISmartLicenseService_Async.BeginCustomSQLExecuteCommand
      Dim ___Msg As IMessage = ___GetMessage()
      Try
        ___Msg.InitializeRequestMessage(ClientChannel, "SmartIMSLibrary", ActiveInterfaceName, "CustomSQLExecuteCommand")
        ___Msg.WriteUtf8String("aSQLText", aSQLText)
              
        ___Msg.FinalizeMessage()
        
        Return ClientChannel.AsyncDispatch(___Msg, ___Callback, ___UserData)
      Catch Ex As Exception
        ___ClearMessage(___Msg)
        Throw Ex
      End Try
    End Function
        
    ''' <summary>
    ''' Returns the Int32 the server places under "Result".
    ''' </summary>
    Public Overridable Function EndCustomSQLExecuteCommand(___AsyncResult As IAsyncResult) As Int32 Implements ISmartLicenseService_Async.EndCustomSQLExecuteCommand
      Dim ___Msg As IMessage = CType(___AsyncResult, IClientAsyncResult).Message
      Try
        
        Dim ___result As Int32 
        ___result = ___Msg.ReadInt32("Result")
        Return ___result
      
      Finally
        ___ClearMessage(___Msg)
      End Try
    End Function
    
    Public Overridable Function CustomSQLExecuteCommandAsync(aSQLText as String) As Task(Of Int32) Implements ISmartLicenseService_Async.CustomSQLExecuteCommandAsync
      Return Task(Of Int32).Factory.FromAsync(BeginCustomSQLExecuteCommand(aSQLText, Nothing, Nothing), AddressOf EndCustomSQLExecuteCommand)
      
    End Function
        
    ''' <summary>
    ''' Requests without arguments still go through initialize and finalize, so the message carries
    ''' only the routing names.
    ''' </summary>
    Public Overridable Function BeginCheckLicense(ByVal ___Callback As AsyncCallback, ___UserData As Object) As IAsyncResult Implements ISmartLicenseService_Async.BeginCheckLicense
      Dim ___Msg As IMessage = ___GetMessage()
      Try
        ___Msg.InitializeRequestMessage(ClientChannel, "SmartIMSLibrary", ActiveInterfaceName, "CheckLicense")
              
        ___Msg.FinalizeMessage()
        
        Return ClientChannel.AsyncDispatch(___Msg, ___Callback, ___UserData)
      Catch Ex As Exception
        ___ClearMessage(___Msg)
        Throw Ex
      End Try
    End Function
        
    ''' <summary>
    ''' The license check answers with an Int32 under "Result".
    ''' </summary>
    Public Overridable Function EndCheckLicense(___AsyncResult As IAsyncResult) As Int32 Implements ISmartLicenseService_Async.EndCheckLicense
      Dim ___Msg As IMessage = CType(___AsyncResult, IClientAsyncResult).Message
      Try
        
        Dim ___result As Int32 
        ___result = ___Msg.ReadInt32("Result")
        Return ___result
      
      Finally
        ___ClearMessage(___Msg)
      End Try
    End Function
    
    Public Overridable Function CheckLicenseAsync() As Task(Of Int32) Implements ISmartLicenseService_Async.CheckLicenseAsync
      Return Task(Of Int32).Factory.FromAsync(BeginCheckLicense(Nothing, Nothing), AddressOf EndCheckLicense)
      
    End Function
        
    ''' <summary>
    ''' Argument-free request for CheckUserCount, built and dispatched the same way as CheckLicense.
    ''' </summary>
    Public Overridable Function BeginCheckUserCount(ByVal ___Callback As AsyncCallback, ___UserData As Object) As IAsyncResult Implements ISmartLicenseService_Async.BeginCheckUserCount
      Dim ___Msg As IMessage = ___GetMessage()
      Try
        ___Msg.InitializeRequestMessage(ClientChannel, "SmartIMSLibrary", ActiveInterfaceName, "CheckUserCount")
              
        ___Msg.FinalizeMessage()
        
        Return ClientChannel.AsyncDispatch(___Msg, ___Callback, ___UserData)
      Catch Ex As Exception
        ___ClearMessage(___Msg)
        Throw Ex
      End Try
    End Function
        
    ''' <summary>
    ''' The Int32 result is read straight from the reply.
    ''' </summary>
    Public Overridable Function EndCheckUserCount(___AsyncResult As IAsyncResult) As Int32 Implements ISmartLicenseService_Async.EndCheckUserCount
      Dim ___Msg As IMessage = CType(___AsyncResult, IClientAsyncResult).Message
      Try
        
        Dim ___result As Int32 
        ___result = ___Msg.ReadInt32("Result")
        Return ___result
      
      Finally
        ___ClearMessage(___Msg)
      End Try
    End Function
    
    Public Overridable Function CheckUserCountAsync() As Task(Of Int32) Implements ISmartLicenseService_Async.CheckUserCountAsync
      Return Task(Of Int32).Factory.FromAsync(BeginCheckUserCount(Nothing, Nothing), AddressOf EndCheckUserCount)
      
    End Function
        
    ''' <summary>
    ''' Argument-free request for CheckLicenseExpiryDate.
    ''' </summary>
    Public Overridable Function BeginCheckLicenseExpiryDate(ByVal ___Callback As AsyncCallback, ___UserData As Object) As IAsyncResult Implements ISmartLicenseService_Async.BeginCheckLicenseExpiryDate
      Dim ___Msg As IMessage = ___GetMessage()
      Try
        ___Msg.InitializeRequestMessage(ClientChannel, "SmartIMSLibrary", ActiveInterfaceName, "CheckLicenseExpiryDate")
              
        ___Msg.FinalizeMessage()
        
        Return ClientChannel.AsyncDispatch(___Msg, ___Callback, ___UserData)
      Catch Ex As Exception
        ___ClearMessage(___Msg)
        Throw Ex
      End Try
    End Function
        
    ''' <summary>
    ''' The reply field is decoded with ReadDateTime, so the task form resolves to a DateTime.
    ''' </summary>
    Public Overridable Function EndCheckLicenseExpiryDate(___AsyncResult As IAsyncResult) As DateTime Implements ISmartLicenseService_Async.EndCheckLicenseExpiryDate
      Dim ___Msg As IMessage = CType(___AsyncResult, IClientAsyncResult).Message
      Try
        
        Dim ___result As DateTime 
        ___result = ___Msg.ReadDateTime("Result")
        Return ___result
      
      Finally
        ___ClearMessage(___Msg)
      End Try
    End Function
    
    Public Overridable Function CheckLicenseExpiryDateAsync() As Task(Of DateTime) Implements ISmartLicenseService_Async.CheckLicenseExpiryDateAsync
      Return Task(Of DateTime).Factory.FromAsync(BeginCheckLicenseExpiryDate(Nothing, Nothing), AddressOf EndCheckLicenseExpiryDate)
      
    End Function
        
    ''' <summary>
    ''' Argument-free request for GetFileList.
    ''' </summary>
    Public Overridable Function BeginGetFileList(ByVal ___Callback As AsyncCallback, ___UserData As Object) As IAsyncResult Implements ISmartLicenseService_Async.BeginGetFileList
      Dim ___Msg As IMessage = ___GetMessage()
      Try
        ___Msg.InitializeRequestMessage(ClientChannel, "SmartIMSLibrary", ActiveInterfaceName, "GetFileList")
              
        ___Msg.FinalizeMessage()
        
        Return ClientChannel.AsyncDispatch(___Msg, ___Callback, ___UserData)
      Catch Ex As Exception
        ___ClearMessage(___Msg)
        Throw Ex
      End Try
    End Function
        
    Public Overridable Function EndGetFileList(___AsyncResult As IAsyncResult) As TFileInfo() Implements ISmartLicenseService_Async.EndGetFileList
      Dim ___Msg As IMessage = CType(___AsyncResult, IClientAsyncResult).Message
      Try
        
        Dim ___result As TFileInfo() 
        ' The array of TFileInfo is read as one value through the general Read call with the array
        ' type, then cast back to TFileInfo().
        ___result = CType(___Msg.Read("Result", GetType(TFileInfo()), RemObjects.SDK.StreamingFormat.Default), TFileInfo())
        Return ___result
      
      Finally
        ___ClearMessage(___Msg)
      End Try
    End Function
    
    Public Overridable Function GetFileListAsync() As Task(Of TFileInfo()) Implements ISmartLicenseService_Async.GetFileListAsync
      Return Task(Of TFileInfo()).Factory.FromAsync(BeginGetFileList(Nothing, Nothing), AddressOf EndGetFileList)
      
    End Function
        
    ''' <summary>
    ''' Requests one part of a named file. FileName is ANSI-encoded, and PartNo and PartSize go as
    ''' Int32 values.
    ''' </summary>
    Public Overridable Function BeginDownloadFilePart(FileName as String, PartNo as Int32, PartSize as Int32, ByVal ___Callback As AsyncCallback, ___UserData As Object) As IAsyncResult Implements ISmartLicenseService_Async.BeginDownloadFilePart
      Dim ___Msg As IMessage = ___GetMessage()
      Try
        ___Msg.InitializeRequestMessage(ClientChannel, "SmartIMSLibrary", ActiveInterfaceName, "DownloadFilePart")
        ___Msg.WriteAnsiString("FileName", FileName)
        ___Msg.WriteInt32("PartNo", PartNo)
        ___Msg.WriteInt32("PartSize", PartSize)
              
        ___Msg.FinalizeMessage()
        
        Return ClientChannel.AsyncDispatch(___Msg, ___Callback, ___UserData)
      Catch Ex As Exception
        ___ClearMessage(___Msg)
        Throw Ex
      End Try
    End Function
        
    ''' <summary>
    ''' The part arrives as a Binary under "Result".
    ''' </summary>
    Public Overridable Function EndDownloadFilePart(___AsyncResult As IAsyncResult) As Binary Implements ISmartLicenseService_Async.EndDownloadFilePart
      Dim ___Msg As IMessage = CType(___AsyncResult, IClientAsyncResult).Message
      Try
        
        Dim ___result As RemObjects.SDK.Types.Binary 
        ___result = CType(___Msg.Read("Result", GetType(RemObjects.SDK.Types.Binary), RemObjects.SDK.StreamingFormat.Default), RemObjects.SDK.Types.Binary)
        Return ___result
      
      Finally
        ___ClearMessage(___Msg)
      End Try
    End Function
    
    ''' <summary>
    ''' Task form of DownloadFilePart. Each call sends one request, so fetching several parts takes
    ''' one call per PartNo.
    ''' </summary>
    Public Overridable Function DownloadFilePartAsync(FileName as String, PartNo as Int32, PartSize as Int32) As Task(Of Binary) Implements ISmartLicenseService_Async.DownloadFilePartAsync
      Return Task(Of Binary).Factory.FromAsync(BeginDownloadFilePart(FileName, PartNo, PartSize, Nothing, Nothing), AddressOf EndDownloadFilePart)
      
    End Function
        
    ''' <summary>
    ''' Requests a whole file by name in one call, with FileName ANSI-encoded as in
    ''' DownloadFilePart.
    ''' </summary>
    Public Overridable Function BeginDownloadFile(FileName as String, ByVal ___Callback As AsyncCallback, ___UserData As Object) As IAsyncResult Implements ISmartLicenseService_Async.BeginDownloadFile
      Dim ___Msg As IMessage = ___GetMessage()
      Try
        ___Msg.InitializeRequestMessage(ClientChannel, "SmartIMSLibrary", ActiveInterfaceName, "DownloadFile")
        ___Msg.WriteAnsiString("FileName", FileName)
              
        ___Msg.FinalizeMessage()
        
        Return ClientChannel.AsyncDispatch(___Msg, ___Callback, ___UserData)
      Catch Ex As Exception
        ___ClearMessage(___Msg)
        Throw Ex
      End Try
    End Function
        
    ''' <summary>
    ''' The file content is returned as a single Binary.
    ''' </summary>
    Public Overridable Function EndDownloadFile(___AsyncResult As IAsyncResult) As Binary Implements ISmartLicenseService_Async.EndDownloadFile
      Dim ___Msg As IMessage = CType(___AsyncResult, IClientAsyncResult).Message
      Try
        
        Dim ___result As RemObjects.SDK.Types.Binary 
        ___result = CType(___Msg.Read("Result", GetType(RemObjects.SDK.Types.Binary), RemObjects.SDK.StreamingFormat.Default), RemObjects.SDK.Types.Binary)
        Return ___result
      
      Finally
        ___ClearMessage(___Msg)
      End Try
    End Function
    
    Public Overridable Function DownloadFileAsync(FileName as String) As Task(Of Binary) Implements ISmartLicenseService_Async.DownloadFileAsync
      Return Task(Of Binary).Factory.FromAsync(BeginDownloadFile(FileName, Nothing, Nothing), AddressOf EndDownloadFile)
      
    End Function
        
    ''' <summary>
    ''' Asks the server to remove the named file. The request carries only FileName.
    ''' </summary>
    Public Overridable Function BeginRemoveFile(FileName as String, ByVal ___Callback As AsyncCallback, ___UserData As Object) As IAsyncResult Implements ISmartLicenseService_Async.BeginRemoveFile
      Dim ___Msg As IMessage = ___GetMessage()
      Try
        ___Msg.InitializeRequestMessage(ClientChannel, "SmartIMSLibrary", ActiveInterfaceName, "RemoveFile")
        ___Msg.WriteAnsiString("FileName", FileName)
              
        ___Msg.FinalizeMessage()
        
        Return ClientChannel.AsyncDispatch(___Msg, ___Callback, ___UserData)
      Catch Ex As Exception
        ___ClearMessage(___Msg)
        Throw Ex
      End Try
    End Function
        
    Public Overridable Sub EndRemoveFile(___AsyncResult As IAsyncResult) Implements ISmartLicenseService_Async.EndRemoveFile
      Dim ___Msg As IMessage = CType(___AsyncResult, IClientAsyncResult).Message
      ' No reply field is read. The empty Try exists so that Finally still clears the message once
      ' the call has completed.
      Try
      Finally
        ___ClearMessage(___Msg)
      End Try
    End Sub
    
    ''' <summary>
    ''' The non-generic Task form completes when EndRemoveFile returns and carries no value.
    ''' </summary>
    Public Overridable Function RemoveFileAsync(FileName as String) As Task Implements ISmartLicenseService_Async.RemoveFileAsync
      Return [Task].Factory.FromAsync(BeginRemoveFile(FileName, Nothing, Nothing), AddressOf EndRemoveFile)
      
    End Function
        
    ''' <summary>
    ''' Argument-free request for GetSystemVersion.
    ''' </summary>
    Public Overridable Function BeginGetSystemVersion(ByVal ___Callback As AsyncCallback, ___UserData As Object) As IAsyncResult Implements ISmartLicenseService_Async.BeginGetSystemVersion
      Dim ___Msg As IMessage = ___GetMessage()
      Try
        ___Msg.InitializeRequestMessage(ClientChannel, "SmartIMSLibrary", ActiveInterfaceName, "GetSystemVersion")
              
        ___Msg.FinalizeMessage()
        
        Return ClientChannel.AsyncDispatch(___Msg, ___Callback, ___UserData)
      Catch Ex As Exception
        ___ClearMessage(___Msg)
        Throw Ex
      End Try
    End Function
        
    Public Overridable Function EndGetSystemVersion(___AsyncResult As IAsyncResult) As String Implements ISmartLicenseService_Async.EndGetSystemVersion
      Dim ___Msg As IMessage = CType(___AsyncResult, IClientAsyncResult).Message
      Try
        
        Dim ___result As String 
        ' The version string is decoded with ReadWideString, unlike the ANSI and UTF-8 strings
        ' used elsewhere.
        ___result = ___Msg.ReadWideString("Result")
        Return ___result
      
      Finally
        ___ClearMessage(___Msg)
      End Try
    End Function
    
    Public Overridable Function GetSystemVersionAsync() As Task(Of String) Implements ISmartLicenseService_Async.GetSystemVersionAsync
      Return Task(Of String).Factory.FromAsync(BeginGetSystemVersion(Nothing, Nothing), AddressOf EndGetSystemVersion)
      
    End Function
        
    ''' <summary>
    ''' Sends SerialKey encoded as a wide string for the LicenseFileEncrypt operation.
    ''' </summary>
    Public Overridable Function BeginLicenseFileEncrypt(SerialKey as String, ByVal ___Callback As AsyncCallback, ___UserData As Object) As IAsyncResult Implements ISmartLicenseService_Async.BeginLicenseFileEncrypt
      Dim ___Msg As IMessage = ___GetMessage()
      Try
        ___Msg.InitializeRequestMessage(ClientChannel, "SmartIMSLibrary", ActiveInterfaceName, "LicenseFileEncrypt")
        ___Msg.WriteWideString("SerialKey", SerialKey)
              
        ___Msg.FinalizeMessage()
        
        Return ClientChannel.AsyncDispatch(___Msg, ___Callback, ___UserData)
      Catch Ex As Exception
        ___ClearMessage(___Msg)
        Throw Ex
      End Try
    End Function
        
    ''' <summary>
    ''' Returns two values from one reply: the Boolean under "Result", and the FileNameToDownload
    ''' output, which is assigned through the ByRef parameter.
    ''' </summary>
    Public Overridable Function EndLicenseFileEncrypt(___AsyncResult As IAsyncResult, ByRef FileNameToDownload as String) As Boolean Implements ISmartLicenseService_Async.EndLicenseFileEncrypt
      Dim ___Msg As IMessage = CType(___AsyncResult, IClientAsyncResult).Message
      Try
        
        Dim ___result As Boolean 
        ___result = ___Msg.ReadBoolean("Result")
        ' The output parameter is read after "Result" and from the same message, before the
        ' Finally clears it.
        FileNameToDownload = ___Msg.ReadWideString("FileNameToDownload")
        Return ___result
      
      Finally
        ___ClearMessage(___Msg)
      End Try
    End Function
    
  End Class
  
  ''' <summary>
  ''' Static factory for the async license proxy. Callers receive it as ISmartLicenseService_Async,
  ''' not as the concrete class.
  ''' </summary>
  Public Class CoSmartLicenseServiceAsync
    
    ''' <summary>
    ''' Each Create overload forwards to the proxy constructor with the same arguments. None of them
    ''' exposes the interfaceName constructors.
    ''' </summary>
    Public Shared Function Create(message As RemObjects.SDK.IMessage, clientChannel As RemObjects.SDK.IClientChannel) As ISmartLicenseService_Async
      Return new SmartLicenseService_AsyncProxy(message, clientChannel)
    End Function
    
    Public Shared Function Create(remoteService As RemObjects.SDK.IRemoteService) As ISmartLicenseService_Async
      Return new SmartLicenseService_AsyncProxy(remoteService)
    End Function
    
    Public Shared Function Create(uri As Uri) As ISmartLicenseService_Async
      Return new SmartLicenseService_AsyncProxy(uri)
    End Function
    
    Public Shared Function Create(url As String) As ISmartLicenseService_Async
      Return new SmartLicenseService_AsyncProxy(url)
    End Function
    
  End Class
  
End Namespace

Namespace SmartIMSLibrary

  ''' <summary>
  ''' Blocking proxy for SmartLicenseMultiDBLoginService, built on the multi-database login proxy it
  ''' inherits. It adds GetConnectionString to the login calls the base provides.
  ''' </summary>
  Public Class SmartLicenseMultiDBLoginService_Proxy
    Inherits RemObjects.DataAbstract.Server.MultiDbLoginServiceV5_Proxy
    Implements ISmartLicenseMultiDBLoginService 

    Public Sub New(message As RemObjects.SDK.IMessage, clientChannel As RemObjects.SDK.IClientChannel)
      MyBase.New(message, clientChannel)
    End Sub
    
    Public Sub New(message As RemObjects.SDK.IMessage, clientChannel As RemObjects.SDK.IClientChannel, interfaceName as String)
      MyBase.New(message, clientChannel, interfaceName)
    End Sub
    
    Public Sub New(remoteService As RemObjects.SDK.IRemoteService)
      MyBase.New(remoteService)
    End Sub
    
    Public Sub New(remoteService As RemObjects.SDK.IRemoteService, interfaceName as String)
      MyBase.New(remoteService, interfaceName)
    End Sub
    
    Public Sub New(uri As Uri)
      MyBase.New(uri)
    End Sub
    
    Public Sub New(url As String)
      MyBase.New(url)
    End Sub
    
    ''' <summary>
    ''' Service name this proxy identifies itself with, used in the same way as the license proxy's
    ''' InterfaceName.
    ''' </summary>
    Public Overrides ReadOnly Property InterfaceName As String
      Get
        Return "SmartLicenseMultiDBLoginService"
      End Get
    End Property
    
    ''' <summary>
    ''' Fetches a connection string by name in one synchronous round trip. The calling thread waits
    ''' until the reply arrives.
    ''' </summary>
    Public Overridable Function GetConnectionString(aConnectionName as String) As String Implements ISmartLicenseMultiDBLoginService.GetConnectionString
      Dim ___Msg As IMessage = ___GetMessage()
      Try
        ___Msg.InitializeRequestMessage(ClientChannel, "SmartIMSLibrary", ActiveInterfaceName, "GetConnectionString")
        ___Msg.WriteUtf8String("aConnectionName", aConnectionName)
        
        ___Msg.FinalizeMessage()
        
        ' Dispatch blocks until the reply is in, and the reply is read from the same message
        ' object that carried the request.
        ClientChannel.Dispatch(___Msg)
        
        Dim ___result As String 
        ' The request name goes out as UTF-8, but the result comes back ANSI-decoded, as the read
        ' method here fixes.
        ___result = ___Msg.ReadAnsiString("Result")
        Return ___result
      
      Finally
        ' Unlike the async Begin methods, this method clears the message on every path, because no
        ' later call still needs it.
        ___ClearMessage(___Msg)
      End Try
    End Function
    
  End Class
  
  ''' <summary>
  ''' Static factory returning the login proxy as ISmartLicenseMultiDBLoginService, with one Create
  ''' overload per basic constructor form.
  ''' </summary>
  Public Class CoSmartLicenseMultiDBLoginService
    
    Public Shared Function Create(message As RemObjects.SDK.IMessage, clientChannel As RemObjects.SDK.IClientChannel) As ISmartLicenseMultiDBLoginService
      Return new SmartLicenseMultiDBLoginService_Proxy(message, clientChannel)
    End Function
    
    Public Shared Function Create(remoteService As RemObjects.SDK.IRemoteService) As ISmartLicenseMultiDBLoginService
      Return new SmartLicenseMultiDBLoginService_Proxy(remoteService)
    End Function
    
    Public Shared Function Create(uri As Uri) As ISmartLicenseMultiDBLoginService
      Return new SmartLicenseMultiDBLoginService_Proxy(uri)
    End Function
    
    Public Shared Function Create(url As String) As ISmartLicenseMultiDBLoginService
      Return new SmartLicenseMultiDBLoginService_Proxy(url)
    End Function
    
  End Class
  
End Namespace
