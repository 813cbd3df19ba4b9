' Wraps each remote call of the service in a Begin/End pair built on the RemObjects SDK message
' and channel. A Begin method takes a message from __GetMessage, stamps it with the library name,
' the active interface name and the remote method name, writes the arguments by name, finalizes it
' and hands it to the client channel for asynchronous dispatch. The matching End method takes the
' same IAsyncResult, reaches the reply through IClientAsyncResult, reads "Result" and any ByRef
' values, then clears the message. Callers must pass a result only to the End method of the same
' operation.
Imports System
Imports RemObjects.SDK
Imports RemObjects.SDK.Server
Imports RemObjects.DataAbstract
Imports RemObjects.DataAbstract.Data
Imports System.Data.SqlTypes
Imports RemObjects.DataAbstract.Server

Namespace SmartIMSClientSocketLibrary
''' <summary>
''' Client-side asynchronous proxy: no state of its own beyond what the base class holds (message,
''' channel, interface name), so every request goes through the inherited __GetMessage and
''' __ClientChannel.
''' </summary>
Public Class SmartIMSClientSocketService_AsyncProxy
    Inherits RemObjects.DataAbstract.Server.DataAbstractService_AsyncProxy
    Implements ISmartIMSClientSocketService_Async

	''' <summary>
	''' Builds the proxy from an existing message and channel; both are passed straight to the base
	''' class, which owns them afterwards.
	''' </summary>
	Public Sub New(ByVal aMessage As IMessage, ByVal aClientChannel As IClientChannel)
		MyBase.New(aMessage, aClientChannel)
	
	End Sub
    ''' <summary>
    ''' Same as the two-argument form, but the base class also receives aOverrideInterfaceName, so
    ''' requests can name a different interface than the one __GetInterfaceName returns.
    ''' </summary>
    Public Sub New(ByVal aMessage As IMessage, ByVal aClientChannel As IClientChannel, ByVal aOverrideInterfaceName As String)
        MyBase.New(aMessage, aClientChannel, aOverrideInterfaceName)

    End Sub

    ''' <summary>
    ''' Builds the proxy from an IRemoteService and leaves it to the base class to take the message
    ''' and channel from it.
    ''' </summary>
    Public Sub New(ByVal aRemoteService As IRemoteService)
        MyBase.New(aRemoteService)

    End Sub
    ''' <summary>
    ''' IRemoteService form with an override interface name, for reaching the same calls under
    ''' another published interface name.
    ''' </summary>
    Public Sub New(ByVal aRemoteService As IRemoteService, ByVal aOverrideInterfaceName As String)
        MyBase.New(aRemoteService, aOverrideInterfaceName)

    End Sub

    ''' <summary>
    ''' Default interface name. Requests do not use it directly; they ask __GetActiveInterfaceName,
    ''' so an override given to a constructor wins over this value.
    ''' </summary>
    Protected Overrides Function __GetInterfaceName() As String 
        Return "SmartIMSClientSocketService"
    End Function


    ''' <summary>
    ''' Starts the UploadDataToServer call, which carries no arguments; the returned IAsyncResult
    ''' must later be passed to EndUploadDataToServer to get the reply string.
    ''' </summary>
    Public Overridable Function BeginUploadDataToServer(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements ISmartIMSClientSocketService_Async.BeginUploadDataToServer
       Dim __Message As IMessage = __GetMessage()
       ' The library name, the interface name and the method name together select the server-side
       ' method; a typo in the method string only shows up at run time.
       __Message.InitializeRequestMessage(__ClientChannel, "SmartIMSClientSocketLibrary", __GetActiveInterfaceName(), "UploadDataToServer")
       
       ' Finalizing closes the request body. It has to come after the last argument write and
       ' before dispatch, otherwise the request goes out incomplete.
       __Message.FinalizeMessage()
       ' Returns at once; __Callback, if given, is invoked by the channel when the reply arrives,
       ' and __UserData travels with the IAsyncResult.
       Return __ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function

    ''' <summary>
    ''' Completes UploadDataToServer. The reply string is read as UTF-8, matching how the service
    ''' writes it.
    ''' </summary>
    Public Overridable Function EndUploadDataToServer(ByVal __AsyncResult As IAsyncResult) As String Implements ISmartIMSClientSocketService_Async.EndUploadDataToServer
       ' The cast requires a result that came from this proxy's channel; an IAsyncResult from
       ' elsewhere fails here with an invalid cast.
       Dim __Message As IMessage = CType(__AsyncResult, RemObjects.SDK.IClientAsyncResult).Message
       Dim __Result As String = __Message.ReadUtf8String("Result")
       ' Clearing comes after the read, because once the message is cleared the reply values are
       ' no longer there to read.
       __Message.Clear()
       Return __Result
    End Function
    ''' <summary>
    ''' Sends a SQL text for the server to run and return data for; aIncludeSchema and aMaxRecords
    ''' are passed through unchanged, so any limit or default is decided by the service.
    ''' </summary>
    Public Overridable Function BeginCustomSQLGetData(ByVal aSQLText As String, ByVal aIncludeSchema As Boolean, ByVal aMaxRecords As Int32, ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements ISmartIMSClientSocketService_Async.BeginCustomSQLGetData
       Dim __Message As IMessage = __GetMessage()
       __Message.InitializeRequestMessage(__ClientChannel, "SmartIMSClientSocketLibrary", __GetActiveInterfaceName(), "CustomSQLGetData")
       ' SQL text goes as UTF-8, so non-ASCII characters in literals or names survive the trip,
       ' unlike the ANSI strings used for file names below.
       __Message.WriteUtf8String("aSQLText", aSQLText)
       __Message.WriteBoolean("aIncludeSchema", aIncludeSchema)
       __Message.WriteInt32("aMaxRecords", aMaxRecords)
       __Message.FinalizeMessage()
       Return __ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function

    ''' <summary>
    ''' Completes CustomSQLGetData. The data comes back as a Binary blob read with the default
    ''' streaming format, and it is left to the caller to decode it.
    ''' </summary>
    Public Overridable Function EndCustomSQLGetData(ByVal __AsyncResult As IAsyncResult) As RemObjects.SDK.Types.Binary Implements ISmartIMSClientSocketService_Async.EndCustomSQLGetData
       Dim __Message As IMessage = CType(__AsyncResult, RemObjects.SDK.IClientAsyncResult).Message
       Dim __Result As RemObjects.SDK.Types.Binary = DirectCast(__Message.Read("Result", GetType(RemObjects.SDK.Types.Binary), RemObjects.SDK.StreamingFormat.Default), RemObjects.SDK.Types.Binary)
       __Message.Clear()
       Return __Result
    End Function
    ''' <summary>
    ''' Asks the service to run aSQLText against aConnectionString and write the compressed result
    ''' to aFileName. Only the SQL is UTF-8; the file name and connection string are written as
    ''' ANSI.
    ''' </summary>
    Public Overridable Function BeginCompressDataToFile(ByVal aSQLText As String, ByVal aFileName As String, ByVal aConnectionString As String, ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements ISmartIMSClientSocketService_Async.BeginCompressDataToFile
       Dim __Message As IMessage = __GetMessage()
       __Message.InitializeRequestMessage(__ClientChannel, "SmartIMSClientSocketLibrary", __GetActiveInterfaceName(), "CompressDataToFile")
       __Message.WriteUtf8String("aSQLText", aSQLText)
       __Message.WriteAnsiString("aFileName", aFileName)
       __Message.WriteAnsiString("aConnectionString", aConnectionString)
       __Message.FinalizeMessage()
       Return __ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function

    ''' <summary>
    ''' True or false as reported by the service; no error text comes back, so a false result gives
    ''' no reason.
    ''' </summary>
    Public Overridable Function EndCompressDataToFile(ByVal __AsyncResult As IAsyncResult) As Boolean Implements ISmartIMSClientSocketService_Async.EndCompressDataToFile
       Dim __Message As IMessage = CType(__AsyncResult, RemObjects.SDK.IClientAsyncResult).Message
       Dim __Result As Boolean = __Message.ReadBoolean("Result")
       __Message.Clear()
       Return __Result
    End Function
    ''' <summary>
    ''' Same request shape as CompressDataToFile plus aFileSource, written between the file name and
    ''' the connection string.
    ''' </summary>
    Public Overridable Function BeginCompressDataToRecord(ByVal aSQLText As String, ByVal aFileName As String, ByVal aFileSource As String, ByVal aConnectionString As String, ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements ISmartIMSClientSocketService_Async.BeginCompressDataToRecord
       Dim __Message As IMessage = __GetMessage()
       __Message.InitializeRequestMessage(__ClientChannel, "SmartIMSClientSocketLibrary", __GetActiveInterfaceName(), "CompressDataToRecord")
       __Message.WriteUtf8String("aSQLText", aSQLText)
       __Message.WriteAnsiString("aFileName", aFileName)
       __Message.WriteAnsiString("aFileSource", aFileSource)
       __Message.WriteAnsiString("aConnectionString", aConnectionString)
       __Message.FinalizeMessage()
       Return __ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function

    ''' <summary>
    ''' Completes CompressDataToRecord and returns only the success flag.
    ''' </summary>
    Public Overridable Function EndCompressDataToRecord(ByVal __AsyncResult As IAsyncResult) As Boolean Implements ISmartIMSClientSocketService_Async.EndCompressDataToRecord
       Dim __Message As IMessage = CType(__AsyncResult, RemObjects.SDK.IClientAsyncResult).Message
       Dim __Result As Boolean = __Message.ReadBoolean("Result")
       __Message.Clear()
       Return __Result
    End Function
    ''' <summary>
    ''' Sends a SQL command with no result set expected; only the text is written.
    ''' </summary>
    Public Overridable Function BeginCustomSQLExecuteCommand(ByVal aSQLText As String, ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements ISmartIMSClientSocketService_Async.BeginCustomSQLExecuteCommand
       Dim __Message As IMessage = __GetMessage()
       __Message.InitializeRequestMessage(__ClientChannel, "SmartIMSClientSocketLibrary", __GetActiveInterfaceName(), "CustomSQLExecuteCommand")
       __Message.WriteUtf8String("aSQLText", aSQLText)
       __Message.FinalizeMessage()
       Return __ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function

    ''' <summary>
    ''' Returns the Int32 the service sends back for the command; what that number means is up to
    ''' the service.
    ''' </summary>
    Public Overridable Function EndCustomSQLExecuteCommand(ByVal __AsyncResult As IAsyncResult) As Int32 Implements ISmartIMSClientSocketService_Async.EndCustomSQLExecuteCommand
       Dim __Message As IMessage = CType(__AsyncResult, RemObjects.SDK.IClientAsyncResult).Message
       Dim __Result As Int32 = __Message.ReadInt32("Result")
       __Message.Clear()
       Return __Result
    End Function
    ''' <summary>
    ''' Requests the list of files the service exposes; there are no arguments.
    ''' </summary>
    Public Overridable Function BeginGetFileList(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements ISmartIMSClientSocketService_Async.BeginGetFileList
       Dim __Message As IMessage = __GetMessage()
       __Message.InitializeRequestMessage(__ClientChannel, "SmartIMSClientSocketLibrary", __GetActiveInterfaceName(), "GetFileList")

       __Message.FinalizeMessage()
       Return __ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function

    ''' <summary>
    ''' Completes GetFileList. The reply is deserialized into a TFileInfo array with the default
    ''' streaming format.
    ''' </summary>
    Public Overridable Function EndGetFileList(ByVal __AsyncResult As IAsyncResult) As TFileInfo() Implements ISmartIMSClientSocketService_Async.EndGetFileList
       Dim __Message As IMessage = CType(__AsyncResult, RemObjects.SDK.IClientAsyncResult).Message
       Dim __Result As TFileInfo() = DirectCast(__Message.Read("Result", GetType(TFileInfo()), RemObjects.SDK.StreamingFormat.Default), TFileInfo())
       __Message.Clear()
       Return __Result
    End Function
    ''' <summary>
    ''' Requests one part of a file. FileName, PartNo and PartSize are sent as given, so how parts
    ''' are numbered and where a part starts is decided entirely on the server side.
    ''' </summary>
    Public Overridable Function BeginDownloadFilePart(ByVal FileName As String, ByVal PartNo As Int32, ByVal PartSize As Int32, ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements ISmartIMSClientSocketService_Async.BeginDownloadFilePart
       Dim __Message As IMessage = __GetMessage()
       __Message.InitializeRequestMessage(__ClientChannel, "SmartIMSClientSocketLibrary", __GetActiveInterfaceName(), "DownloadFilePart")
       __Message.WriteAnsiString("FileName", FileName)
       __Message.WriteInt32("PartNo", PartNo)
       __Message.WriteInt32("PartSize", PartSize)

       __Message.FinalizeMessage()
       Return __ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function

    ''' <summary>
    ''' Completes DownloadFilePart and returns the bytes of that part as a Binary.
    ''' </summary>
    Public Overridable Function EndDownloadFilePart(ByVal __AsyncResult As IAsyncResult) As RemObjects.SDK.Types.Binary Implements ISmartIMSClientSocketService_Async.EndDownloadFilePart
       Dim __Message As IMessage = CType(__AsyncResult, RemObjects.SDK.IClientAsyncResult).Message
       Dim __Result As RemObjects.SDK.Types.Binary = DirectCast(__Message.Read("Result", GetType(RemObjects.SDK.Types.Binary), RemObjects.SDK.StreamingFormat.Default), RemObjects.SDK.Types.Binary)
       __Message.Clear()
       Return __Result
    End Function
    ''' <summary>
    ''' Requests a whole file in one reply, unlike DownloadFilePart, which fetches it piece by
    ''' piece.
    ''' </summary>
    Public Overridable Function BeginDownloadFile(ByVal FileName As String, ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements ISmartIMSClientSocketService_Async.BeginDownloadFile
       Dim __Message As IMessage = __GetMessage()
       __Message.InitializeRequestMessage(__ClientChannel, "SmartIMSClientSocketLibrary", __GetActiveInterfaceName(), "DownloadFile")
       __Message.WriteAnsiString("FileName", FileName)

       __Message.FinalizeMessage()
       Return __ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function

    ''' <summary>
    ''' Completes DownloadFile. The whole file arrives as a single Binary in memory.
    ''' </summary>
    Public Overridable Function EndDownloadFile(ByVal __AsyncResult As IAsyncResult) As RemObjects.SDK.Types.Binary Implements ISmartIMSClientSocketService_Async.EndDownloadFile
       Dim __Message As IMessage = CType(__AsyncResult, RemObjects.SDK.IClientAsyncResult).Message
       Dim __Result As RemObjects.SDK.Types.Binary = DirectCast(__Message.Read("Result", GetType(RemObjects.SDK.Types.Binary), RemObjects.SDK.StreamingFormat.Default), RemObjects.SDK.Types.Binary)
       __Message.Clear()
       Return __Result
    End Function
    ''' <summary>
    ''' Asks the service to remove the named file.
    ''' </summary>
    Public Overridable Function BeginRemoveFile(ByVal FileName As String, ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements ISmartIMSClientSocketService_Async.BeginRemoveFile
       Dim __Message As IMessage = __GetMessage()
       __Message.InitializeRequestMessage(__ClientChannel, "SmartIMSClientSocketLibrary", __GetActiveInterfaceName(), "RemoveFile")
       __Message.WriteAnsiString("FileName", FileName)

       __Message.FinalizeMessage()
       Return __ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function

    ''' <summary>
    ''' RemoveFile has no return value, so this only clears the reply; it still has to be called to
    ''' complete the Begin/End pair.
    ''' </summary>
    Public Overridable Sub EndRemoveFile(ByVal __AsyncResult As IAsyncResult) Implements ISmartIMSClientSocketService_Async.EndRemoveFile
       Dim __Message As IMessage = CType(__AsyncResult, RemObjects.SDK.IClientAsyncResult).Message
       __Message.Clear()
    End Sub
    ''' <summary>
    ''' Asks for the service's system version string; there are no arguments.
    ''' </summary>
    Public Overridable Function BeginGetSystemVersion(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements ISmartIMSClientSocketService_Async.BeginGetSystemVersion
       Dim __Message As IMessage = __GetMessage()
       __Message.InitializeRequestMessage(__ClientChannel, "SmartIMSClientSocketLibrary", __GetActiveInterfaceName(), "GetSystemVersion")

       __Message.FinalizeMessage()
       Return __ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function

    Public Overridable Function EndGetSystemVersion(ByVal __AsyncResult As IAsyncResult) As String Implements ISmartIMSClientSocketService_Async.EndGetSystemVersion
       Dim __Message As IMessage = CType(__AsyncResult, RemObjects.SDK.IClientAsyncResult).Message
       ' Unlike the other string results, this one is read as a wide (UTF-16) string.
       Dim __Result As String = __Message.ReadWideString("Result")
       __Message.Clear()
       Return __Result
    End Function
    ''' <summary>
    ''' Starts a database backup for the named connection.
    ''' </summary>
    Public Overridable Function BeginBackupDatabase(ByVal ConnectionName As String, ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements ISmartIMSClientSocketService_Async.BeginBackupDatabase
       Dim __Message As IMessage = __GetMessage()
       __Message.InitializeRequestMessage(__ClientChannel, "SmartIMSClientSocketLibrary", __GetActiveInterfaceName(), "BackupDatabase")
       __Message.WriteAnsiString("ConnectionName", ConnectionName)

       __Message.FinalizeMessage()
       Return __ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function

    ''' <summary>
    ''' Completes BackupDatabase with three outputs: the Boolean result plus DatabaseFileName and
    ''' ErrorMessage, both filled through ByRef from the same reply.
    ''' </summary>
    Public Overridable Function EndBackupDatabase(ByVal __AsyncResult As IAsyncResult, ByRef DatabaseFileName As String, ByRef ErrorMessage As String) As Boolean Implements ISmartIMSClientSocketService_Async.EndBackupDatabase
       Dim __Message As IMessage = CType(__AsyncResult, RemObjects.SDK.IClientAsyncResult).Message
       Dim __Result As Boolean = __Message.ReadBoolean("Result")
       ' The two ByRef values are read after "Result" and before Clear, so both are set whenever
       ' this method returns normally.
       DatabaseFileName = __Message.ReadAnsiString("DatabaseFileName")
       ErrorMessage = __Message.ReadAnsiString("ErrorMessage")
       __Message.Clear()
       Return __Result
    End Function
    ''' <summary>
    ''' Asks for the backup directory path; there are no arguments.
    ''' </summary>
    Public Overridable Function BeginDatabaseBackupDirectory(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements ISmartIMSClientSocketService_Async.BeginDatabaseBackupDirectory
       Dim __Message As IMessage = __GetMessage()
       __Message.InitializeRequestMessage(__ClientChannel, "SmartIMSClientSocketLibrary", __GetActiveInterfaceName(), "DatabaseBackupDirectory")

       __Message.FinalizeMessage()
       Return __ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function

    ''' <summary>
    ''' Returns the directory as an ANSI string.
    ''' </summary>
    Public Overridable Function EndDatabaseBackupDirectory(ByVal __AsyncResult As IAsyncResult) As String Implements ISmartIMSClientSocketService_Async.EndDatabaseBackupDirectory
       Dim __Message As IMessage = CType(__AsyncResult, RemObjects.SDK.IClientAsyncResult).Message
       Dim __Result As String = __Message.ReadAnsiString("Result")
       __Message.Clear()
       Return __Result
    End Function
    ''' <summary>
    ''' Polls backup progress; there are no arguments, so the request does not name which backup it
    ''' refers to.
    ''' </summary>
    Public Overridable Function BeginDatabaseBackupProgress(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements ISmartIMSClientSocketService_Async.BeginDatabaseBackupProgress
       Dim __Message As IMessage = __GetMessage()
       __Message.InitializeRequestMessage(__ClientChannel, "SmartIMSClientSocketLibrary", __GetActiveInterfaceName(), "DatabaseBackupProgress")

       __Message.FinalizeMessage()
       Return __ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function

    ''' <summary>
    ''' Returns the progress value as an Int32; its scale is set by the service.
    ''' </summary>
    Public Overridable Function EndDatabaseBackupProgress(ByVal __AsyncResult As IAsyncResult) As Int32 Implements ISmartIMSClientSocketService_Async.EndDatabaseBackupProgress
       Dim __Message As IMessage = CType(__AsyncResult, RemObjects.SDK.IClientAsyncResult).Message
       Dim __Result As Int32 = __Message.ReadInt32("Result")
       __Message.Clear()
       Return __Result
    End Function
    ''' <summary>
    ''' Asks for the names of the configured connections.
    ''' </summary>
    Public Overridable Function BeginGetConnectionNames(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements ISmartIMSClientSocketService_Async.BeginGetConnectionNames
       Dim __Message As IMessage = __GetMessage()
       __Message.InitializeRequestMessage(__ClientChannel, "SmartIMSClientSocketLibrary", __GetActiveInterfaceName(), "GetConnectionNames")

       __Message.FinalizeMessage()
       Return __ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function

    ''' <summary>
    ''' Completes GetConnectionNames and returns a String array.
    ''' </summary>
    Public Overridable Function EndGetConnectionNames(ByVal __AsyncResult As IAsyncResult) As String() Implements ISmartIMSClientSocketService_Async.EndGetConnectionNames
       Dim __Message As IMessage = CType(__AsyncResult, RemObjects.SDK.IClientAsyncResult).Message
       ' Unlike the other array and Binary reads, this one passes an explicit streaming-format
       ' value cast from an integer instead of StreamingFormat.Default.
       Dim __Result As String() = DirectCast(__Message.Read("Result", GetType(String()), CType(3, RemObjects.SDK.StreamingFormat)), String())
       __Message.Clear()
       Return __Result
    End Function
    ''' <summary>
    ''' Asks for the name of the default connection; there are no arguments.
    ''' </summary>
    Public Overridable Function BeginGetDefaultConnectionName(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements ISmartIMSClientSocketService_Async.BeginGetDefaultConnectionName
       Dim __Message As IMessage = __GetMessage()
       __Message.InitializeRequestMessage(__ClientChannel, "SmartIMSClientSocketLibrary", __GetActiveInterfaceName(), "GetDefaultConnectionName")

       __Message.FinalizeMessage()
       Return __ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function

    ''' <summary>
    ''' Returns the default connection name as an ANSI string.
    ''' </summary>
    Public Overridable Function EndGetDefaultConnectionName(ByVal __AsyncResult As IAsyncResult) As String Implements ISmartIMSClientSocketService_Async.EndGetDefaultConnectionName
       Dim __Message As IMessage = CType(__AsyncResult, RemObjects.SDK.IClientAsyncResult).Message
       Dim __Result As String = __Message.ReadAnsiString("Result")
       __Message.Clear()
       Return __Result
    End Function
    ''' <summary>
    ''' Asks for the connection string behind ConnectionName, for example one of the names returned
    ''' by GetConnectionNames.
    ''' </summary>
    Public Overridable Function BeginGetConnectionString(ByVal ConnectionName As String, ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements ISmartIMSClientSocketService_Async.BeginGetConnectionString
       Dim __Message As IMessage = __GetMessage()
       __Message.InitializeRequestMessage(__ClientChannel, "SmartIMSClientSocketLibrary", __GetActiveInterfaceName(), "GetConnectionString")
       __Message.WriteAnsiString("ConnectionName", ConnectionName)

       __Message.FinalizeMessage()
       Return __ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function

    ''' <summary>
    ''' Returns the connection string as an ANSI string.
    ''' </summary>
    Public Overridable Function EndGetConnectionString(ByVal __AsyncResult As IAsyncResult) As String Implements ISmartIMSClientSocketService_Async.EndGetConnectionString
       Dim __Message As IMessage = CType(__AsyncResult, RemObjects.SDK.IClientAsyncResult).Message
       Dim __Result As String = __Message.ReadAnsiString("Result")
       __Message.Clear()
       Return __Result
    End Function
    ''' <summary>
    ''' Turns auto-run on or off for the sync entry named by AcClientSocketSyncID.
    ''' </summary>
    Public Overridable Function BeginSetSyncIsEnabledAutoRun(ByVal AcClientSocketSyncID As String, ByVal IsEnabledAutoRun As Boolean, ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements ISmartIMSClientSocketService_Async.BeginSetSyncIsEnabledAutoRun
       Dim __Message As IMessage = __GetMessage()
       __Message.InitializeRequestMessage(__ClientChannel, "SmartIMSClientSocketLibrary", __GetActiveInterfaceName(), "SetSyncIsEnabledAutoRun")
       __Message.WriteAnsiString("AcClientSocketSyncID", AcClientSocketSyncID)
       __Message.WriteBoolean("IsEnabledAutoRun", IsEnabledAutoRun)

       __Message.FinalizeMessage()
       Return __ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function

    ''' <summary>
    ''' The reply has no values; this only clears the message so the pair is complete.
    ''' </summary>
    Public Overridable Sub EndSetSyncIsEnabledAutoRun(ByVal __AsyncResult As IAsyncResult) Implements ISmartIMSClientSocketService_Async.EndSetSyncIsEnabledAutoRun
       Dim __Message As IMessage = CType(__AsyncResult, RemObjects.SDK.IClientAsyncResult).Message
       __Message.Clear()
    End Sub
    ''' <summary>
    ''' Sets the auto-run interval for a sync entry. AutoRunMinute is sent as given, so any range
    ''' rules are enforced by the service.
    ''' </summary>
    Public Overridable Function BeginSetSyncAutoRunMinute(ByVal AcClientSocketSyncID As String, ByVal AutoRunMinute As Int32, ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements ISmartIMSClientSocketService_Async.BeginSetSyncAutoRunMinute
       Dim __Message As IMessage = __GetMessage()
       __Message.InitializeRequestMessage(__ClientChannel, "SmartIMSClientSocketLibrary", __GetActiveInterfaceName(), "SetSyncAutoRunMinute")
       __Message.WriteAnsiString("AcClientSocketSyncID", AcClientSocketSyncID)
       __Message.WriteInt32("AutoRunMinute", AutoRunMinute)

       __Message.FinalizeMessage()
       Return __ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function

    ''' <summary>
    ''' No values come back; the message is only cleared.
    ''' </summary>
    Public Overridable Sub EndSetSyncAutoRunMinute(ByVal __AsyncResult As IAsyncResult) Implements ISmartIMSClientSocketService_Async.EndSetSyncAutoRunMinute
       Dim __Message As IMessage = CType(__AsyncResult, RemObjects.SDK.IClientAsyncResult).Message
       __Message.Clear()
    End Sub
    ''' <summary>
    ''' Asks the service to perform Action on the sync entry; Action is a free-form ANSI string, and
    ''' the service decides which values it accepts.
    ''' </summary>
    Public Overridable Function BeginSetSyncPerformAction(ByVal AcClientSocketSyncID As String, ByVal Action As String, ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements ISmartIMSClientSocketService_Async.BeginSetSyncPerformAction
       Dim __Message As IMessage = __GetMessage()
       __Message.InitializeRequestMessage(__ClientChannel, "SmartIMSClientSocketLibrary", __GetActiveInterfaceName(), "SetSyncPerformAction")
       __Message.WriteAnsiString("AcClientSocketSyncID", AcClientSocketSyncID)
       __Message.WriteAnsiString("Action", Action)

       __Message.FinalizeMessage()
       Return __ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function

    ''' <summary>
    ''' Completes SetSyncPerformAction. Nothing is read, so the caller learns nothing about whether
    ''' the action succeeded.
    ''' </summary>
    Public Overridable Sub EndSetSyncPerformAction(ByVal __AsyncResult As IAsyncResult) Implements ISmartIMSClientSocketService_Async.EndSetSyncPerformAction
       Dim __Message As IMessage = CType(__AsyncResult, RemObjects.SDK.IClientAsyncResult).Message
       __Message.Clear()
    End Sub

End Class
End Namespace
