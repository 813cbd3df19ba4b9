Imports RemObjects.SDK
Imports RemObjects.DataAbstract.Server

Namespace SmartIMSClientSocketLibrary
''' <summary>
''' Blocking client for the SmartIMSClientSocketService interface. Each call writes its arguments
''' with the same names and wire types as SmartIMSClientSocketService_AsyncProxy, dispatches the
''' message and reads the reply from it before clearing it.
''' </summary>
Public Class SmartIMSClientSocketService_Proxy
    Inherits DataAbstractService_Proxy
    Implements ISmartIMSClientSocketService

    ''' <summary>
    ''' Hands the message and channel to the base proxy; every call below takes its message from
    ''' __GetMessage and dispatches on __ClientChannel.
    ''' </summary>
    Public Sub New(ByVal aMessage As IMessage, ByVal aClientChannel As IClientChannel)
        MyBase.New(aMessage, aClientChannel)
    End Sub

    ''' <summary>
    ''' This is the service name of the proxy; requests themselves are addressed through
    ''' __GetActiveInterfaceName in NewRequest.
    ''' </summary>
    Protected Overrides Function __GetInterfaceName() As String
        Return "SmartIMSClientSocketService"
    End Function

    ''' <summary>
    ''' Every call starts here: the message is set up as a request to the
    ''' SmartIMSClientSocketLibrary namespace, the active interface and the given method, and the
    ''' caller then writes its arguments by name.
    ''' </summary>
    Private Function NewRequest(ByVal aMethodName As String) As IMessage
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(__ClientChannel, "SmartIMSClientSocketLibrary", __GetActiveInterfaceName(), aMethodName)
        Return __Message
    End Function

    ''' <summary>
    ''' FinalizeMessage must come before Dispatch, and the reply ends up in the same message, which
    ''' is why callers read their results from __Message after Send.
    ''' </summary>
    Private Sub Send(ByVal __Message As IMessage)
        __Message.FinalizeMessage()
        __ClientChannel.Dispatch(__Message)
    End Sub

    ''' <summary>
    ''' Takes no arguments, so the request holds only the method name before Send.
    ''' </summary>
    Public Overridable Function UploadDataToServer() As String Implements ISmartIMSClientSocketService.UploadDataToServer
        Dim __Message As IMessage = NewRequest("UploadDataToServer")
        Send(__Message)
        ' Read and write types must pair with the service's definition: this result is UTF-8,
        ' while other calls use Ansi or wide strings.
        Dim __Result As String = __Message.ReadUtf8String("Result")
        ' The result is already in a local, so clearing the message here loses nothing.
        __Message.Clear()
        Return __Result
    End Function

    Public Overridable Function CustomSQLGetData(ByVal aSQLText As String, ByVal aIncludeSchema As Boolean, ByVal aMaxRecords As Integer) As RemObjects.SDK.Types.Binary Implements ISmartIMSClientSocketService.CustomSQLGetData
        Dim __Message As IMessage = NewRequest("CustomSQLGetData")
        ' The SQL text travels as UTF-8, while file names and connection strings in other calls
        ' travel as Ansi strings.
        __Message.WriteUtf8String("aSQLText", aSQLText)
        __Message.WriteBoolean("aIncludeSchema", aIncludeSchema)
        __Message.WriteInt32("aMaxRecords", aMaxRecords)
        Send(__Message)
        ' Read returns Object, so the Binary is DirectCast after reading with the default
        ' streaming format; a reply of another type throws InvalidCastException.
        Dim __Result As RemObjects.SDK.Types.Binary = DirectCast(__Message.Read("Result", GetType(RemObjects.SDK.Types.Binary), StreamingFormat.Default), RemObjects.SDK.Types.Binary)
        __Message.Clear()
        Return __Result
    End Function

    Public Overridable Function CompressDataToFile(ByVal aSQLText As String, ByVal aFileName As String, ByVal aConnectionString As String) As Boolean Implements ISmartIMSClientSocketService.CompressDataToFile
        Dim __Message As IMessage = NewRequest("CompressDataToFile")
        __Message.WriteUtf8String("aSQLText", aSQLText)
        __Message.WriteAnsiString("aFileName", aFileName)
        __Message.WriteAnsiString("aConnectionString", aConnectionString)
        Send(__Message)
        Dim __Result As Boolean = __Message.ReadBoolean("Result")
        __Message.Clear()
        Return __Result
    End Function

    ''' <summary>
    ''' Same request as CompressDataToFile, plus aFileSource written between the file name and the
    ''' connection string.
    ''' </summary>
    Public Overridable Function CompressDataToRecord(ByVal aSQLText As String, ByVal aFileName As String, ByVal aFileSource As String, ByVal aConnectionString As String) As Boolean Implements ISmartIMSClientSocketService.CompressDataToRecord
        Dim __Message As IMessage = NewRequest("CompressDataToRecord")
        __Message.WriteUtf8String("aSQLText", aSQLText)
        __Message.WriteAnsiString("aFileName", aFileName)
        __Message.WriteAnsiString("aFileSource", aFileSource)
        __Message.WriteAnsiString("aConnectionString", aConnectionString)
        Send(__Message)
        Dim __Result As Boolean = __Message.ReadBoolean("Result")
        __Message.Clear()
        Return __Result
    End Function

    ''' <summary>
    ''' Returns the Int32 the service reports, without interpreting it.
    ''' </summary>
    Public Overridable Function CustomSQLExecuteCommand(ByVal aSQLText As String) As Integer Implements ISmartIMSClientSocketService.CustomSQLExecuteCommand
        Dim __Message As IMessage = NewRequest("CustomSQLExecuteCommand")
        __Message.WriteUtf8String("aSQLText", aSQLText)
        Send(__Message)
        Dim __Result As Integer = __Message.ReadInt32("Result")
        __Message.Clear()
        Return __Result
    End Function

    Public Overridable Function GetFileList() As TFileInfo() Implements ISmartIMSClientSocketService.GetFileList
        Dim __Message As IMessage = NewRequest("GetFileList")
        Send(__Message)
        ' The whole TFileInfo array comes back in one reply, read with the default streaming
        ' format.
        Dim __Result As TFileInfo() = DirectCast(__Message.Read("Result", GetType(TFileInfo()), StreamingFormat.Default), TFileInfo())
        __Message.Clear()
        Return __Result
    End Function

    ''' <summary>
    ''' PartNo and PartSize go as 32-bit integers; how they select bytes is up to the service, and
    ''' the Binary is returned as received.
    ''' </summary>
    Public Overridable Function DownloadFilePart(ByVal FileName As String, ByVal PartNo As Integer, ByVal PartSize As Integer) As RemObjects.SDK.Types.Binary Implements ISmartIMSClientSocketService.DownloadFilePart
        Dim __Message As IMessage = NewRequest("DownloadFilePart")
        __Message.WriteAnsiString("FileName", FileName)
        __Message.WriteInt32("PartNo", PartNo)
        __Message.WriteInt32("PartSize", PartSize)
        Send(__Message)
        Dim __Result As RemObjects.SDK.Types.Binary = DirectCast(__Message.Read("Result", GetType(RemObjects.SDK.Types.Binary), StreamingFormat.Default), RemObjects.SDK.Types.Binary)
        __Message.Clear()
        Return __Result
    End Function

    ''' <summary>
    ''' Same request and reply shape as DownloadFilePart, without part number or size.
    ''' </summary>
    Public Overridable Function DownloadFile(ByVal FileName As String) As RemObjects.SDK.Types.Binary Implements ISmartIMSClientSocketService.DownloadFile
        Dim __Message As IMessage = NewRequest("DownloadFile")
        __Message.WriteAnsiString("FileName", FileName)
        Send(__Message)
        Dim __Result As RemObjects.SDK.Types.Binary = DirectCast(__Message.Read("Result", GetType(RemObjects.SDK.Types.Binary), StreamingFormat.Default), RemObjects.SDK.Types.Binary)
        __Message.Clear()
        Return __Result
    End Function

    ''' <summary>
    ''' No result is read, but the message is still cleared after Dispatch returns.
    ''' </summary>
    Public Overridable Sub RemoveFile(ByVal FileName As String) Implements ISmartIMSClientSocketService.RemoveFile
        Dim __Message As IMessage = NewRequest("RemoveFile")
        __Message.WriteAnsiString("FileName", FileName)
        Send(__Message)
        __Message.Clear()
    End Sub

    Public Overridable Function GetSystemVersion() As String Implements ISmartIMSClientSocketService.GetSystemVersion
        Dim __Message As IMessage = NewRequest("GetSystemVersion")
        Send(__Message)
        ' This is the only wide-string read in this proxy; the other string results are UTF-8 or
        ' Ansi.
        Dim __Result As String = __Message.ReadWideString("Result")
        __Message.Clear()
        Return __Result
    End Function

    ''' <summary>
    ''' DatabaseFileName and ErrorMessage are outputs only: their incoming values are never sent,
    ''' and both are overwritten from the reply after Result is read.
    ''' </summary>
    Public Overridable Function BackupDatabase(ByVal ConnectionName As String, ByRef DatabaseFileName As String, ByRef ErrorMessage As String) As Boolean Implements ISmartIMSClientSocketService.BackupDatabase
        Dim __Message As IMessage = NewRequest("BackupDatabase")
        __Message.WriteAnsiString("ConnectionName", ConnectionName)
        Send(__Message)
        Dim __Result As Boolean = __Message.ReadBoolean("Result")
        DatabaseFileName = __Message.ReadAnsiString("DatabaseFileName")
        ErrorMessage = __Message.ReadAnsiString("ErrorMessage")
        __Message.Clear()
        Return __Result
    End Function

    ''' <summary>
    ''' Takes no arguments and reads the directory back as an Ansi string.
    ''' </summary>
    Public Overridable Function DatabaseBackupDirectory() As String Implements ISmartIMSClientSocketService.DatabaseBackupDirectory
        Dim __Message As IMessage = NewRequest("DatabaseBackupDirectory")
        Send(__Message)
        Dim __Result As String = __Message.ReadAnsiString("Result")
        __Message.Clear()
        Return __Result
    End Function

    ''' <summary>
    ''' Each call is a separate blocking round trip returning one Int32.
    ''' </summary>
    Public Overridable Function DatabaseBackupProgress() As Integer Implements ISmartIMSClientSocketService.DatabaseBackupProgress
        Dim __Message As IMessage = NewRequest("DatabaseBackupProgress")
        Send(__Message)
        Dim __Result As Integer = __Message.ReadInt32("Result")
        __Message.Clear()
        Return __Result
    End Function

    Public Overridable Function GetConnectionNames() As String() Implements ISmartIMSClientSocketService.GetConnectionNames
        Dim __Message As IMessage = NewRequest("GetConnectionNames")
        Send(__Message)
        ' Unlike the other array and Binary reads, this one passes an explicit StreamingFormat
        ' value rather than StreamingFormat.Default.
        Dim __Result As String() = DirectCast(__Message.Read("Result", GetType(String()), CType(3, StreamingFormat)), String())
        __Message.Clear()
        Return __Result
    End Function

    Public Overridable Function GetDefaultConnectionName() As String Implements ISmartIMSClientSocketService.GetDefaultConnectionName
        Dim __Message As IMessage = NewRequest("GetDefaultConnectionName")
        Send(__Message)
        Dim __Result As String = __Message.ReadAnsiString("Result")
        __Message.Clear()
        Return __Result
    End Function

    ''' <summary>
    ''' Both the name sent and the string returned are Ansi, as with the ConnectionName in
    ''' BackupDatabase.
    ''' </summary>
    Public Overridable Function GetConnectionString(ByVal ConnectionName As String) As String Implements ISmartIMSClientSocketService.GetConnectionString
        Dim __Message As IMessage = NewRequest("GetConnectionString")
        __Message.WriteAnsiString("ConnectionName", ConnectionName)
        Send(__Message)
        Dim __Result As String = __Message.ReadAnsiString("Result")
        __Message.Clear()
        Return __Result
    End Function

    ''' <summary>
    ''' The three SetSync calls share one shape: the sync ID as an Ansi string plus one value, with
    ''' no result read.
    ''' </summary>
    Public Overridable Sub SetSyncIsEnabledAutoRun(ByVal AcClientSocketSyncID As String, ByVal IsEnabledAutoRun As Boolean) Implements ISmartIMSClientSocketService.SetSyncIsEnabledAutoRun
        Dim __Message As IMessage = NewRequest("SetSyncIsEnabledAutoRun")
        __Message.WriteAnsiString("AcClientSocketSyncID", AcClientSocketSyncID)
        __Message.WriteBoolean("IsEnabledAutoRun", IsEnabledAutoRun)
        Send(__Message)
        __Message.Clear()
    End Sub

    Public Overridable Sub SetSyncAutoRunMinute(ByVal AcClientSocketSyncID As String, ByVal AutoRunMinute As Integer) Implements ISmartIMSClientSocketService.SetSyncAutoRunMinute
        Dim __Message As IMessage = NewRequest("SetSyncAutoRunMinute")
        __Message.WriteAnsiString("AcClientSocketSyncID", AcClientSocketSyncID)
        __Message.WriteInt32("AutoRunMinute", AutoRunMinute)
        Send(__Message)
        __Message.Clear()
    End Sub

    ''' <summary>
    ''' Action is sent as free text; the proxy checks no values before sending.
    ''' </summary>
    Public Overridable Sub SetSyncPerformAction(ByVal AcClientSocketSyncID As String, ByVal Action As String) Implements ISmartIMSClientSocketService.SetSyncPerformAction
        Dim __Message As IMessage = NewRequest("SetSyncPerformAction")
        __Message.WriteAnsiString("AcClientSocketSyncID", AcClientSocketSyncID)
        __Message.WriteAnsiString("Action", Action)
        Send(__Message)
        __Message.Clear()
    End Sub

End Class

''' <summary>
''' Creates the blocking SmartIMSClientSocketService client, typed as its interface.
''' </summary>
Public Class CoSmartIMSClientSocketService
    ''' <summary>
    ''' Callers get the interface type, so they depend only on ISmartIMSClientSocketService; the
    ''' message and channel go straight to the proxy constructor.
    ''' </summary>
    Public Shared Function Create(ByVal aMessage As IMessage, ByVal aClientChannel As IClientChannel) As ISmartIMSClientSocketService
        Return New SmartIMSClientSocketService_Proxy(aMessage, aClientChannel)
    End Function
End Class
End Namespace
