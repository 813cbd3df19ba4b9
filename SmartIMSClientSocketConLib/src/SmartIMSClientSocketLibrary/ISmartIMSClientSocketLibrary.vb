' Declares the remote contract of a client-socket data service in two forms, a synchronous
' interface and a matching Begin/End asynchronous interface, plus a multi-database login contract
' that adds one connection-string lookup to the library's IMultiDbLoginServiceV5. Each Begin
' method takes the inputs of its synchronous counterpart plus a callback and a user-data object,
' and returns an IAsyncResult. The paired End method takes that IAsyncResult and yields the value,
' so every asynchronous call needs one Begin followed by one End. Outputs that the synchronous
' form returns through ByRef parameters move to the End method.
Imports RemObjects.DataAbstract.Server
Imports RemObjects.SDK
Imports RemObjects.SDK.Types

Namespace SmartIMSClientSocketLibrary


''' <summary>
''' Inheriting IDataAbstractService means an implementation must supply the base Data Abstract
''' operations as well as the custom members below.
''' </summary>
Public Interface ISmartIMSClientSocketService
    Inherits IDataAbstractService

    Function UploadDataToServer() As String

    ''' <summary>
    ''' The query result travels as one RemObjects Binary payload; aIncludeSchema and aMaxRecords
    ''' are sent along with the SQL text, so a caller shapes the payload through these flags rather
    ''' than by post-processing.
    ''' </summary>
    Function CustomSQLGetData(ByVal aSQLText As String, ByVal aIncludeSchema As Boolean, ByVal aMaxRecords As Integer) As RemObjects.SDK.Types.Binary

    ''' <summary>
    ''' Both CompressData methods take an explicit connection string, while CustomSQLGetData and
    ''' CustomSQLExecuteCommand take none, so those two run against whatever connection the service
    ''' session already holds.
    ''' </summary>
    Function CompressDataToFile(ByVal aSQLText As String, ByVal aFileName As String, ByVal aConnectionString As String) As Boolean

    Function CompressDataToRecord(ByVal aSQLText As String, ByVal aFileName As String, ByVal aFileSource As String, ByVal aConnectionString As String) As Boolean

    Function CustomSQLExecuteCommand(ByVal aSQLText As String) As Integer

    Function GetFileList() As TFileInfo()

    ''' <summary>
    ''' DownloadFilePart addresses a file slice by PartNo and PartSize, letting a caller fetch a
    ''' large file over several calls instead of the single Binary that DownloadFile returns.
    ''' </summary>
    Function DownloadFilePart(ByVal FileName As String, ByVal PartNo As Integer, ByVal PartSize As Integer) As RemObjects.SDK.Types.Binary

    Function DownloadFile(ByVal FileName As String) As RemObjects.SDK.Types.Binary

    Sub RemoveFile(ByVal FileName As String)

    Function GetSystemVersion() As String

    ''' <summary>
    ''' Success is the Boolean result, while the produced file name and any error text come back
    ''' through the two ByRef arguments, so callers must pass variables, not literals, to read them.
    ''' </summary>
    Function BackupDatabase(ByVal ConnectionName As String, ByRef DatabaseFileName As String, ByRef ErrorMessage As String) As Boolean

    Function DatabaseBackupDirectory() As String

    ''' <summary>
    ''' Progress is a separate integer call with no arguments, so it reports on whichever backup the
    ''' service is tracking rather than on one named by the caller.
    ''' </summary>
    Function DatabaseBackupProgress() As Integer

    Function GetConnectionNames() As String()

    Function GetDefaultConnectionName() As String

    Function GetConnectionString(ByVal ConnectionName As String) As String

    ''' <summary>
    ''' The three SetSync members all key on the same AcClientSocketSyncID string and return
    ''' nothing, so a caller gets no confirmation value and must read state elsewhere to verify a
    ''' change.
    ''' </summary>
    Sub SetSyncIsEnabledAutoRun(ByVal AcClientSocketSyncID As String, ByVal IsEnabledAutoRun As Boolean)

    Sub SetSyncAutoRunMinute(ByVal AcClientSocketSyncID As String, ByVal AutoRunMinute As Integer)

    Sub SetSyncPerformAction(ByVal AcClientSocketSyncID As String, ByVal Action As String)
End Interface

''' <summary>
''' Inheriting IDataAbstractService_Async brings the asynchronous forms of the base operations; each
''' Begin here must be matched with its End using the returned IAsyncResult.
''' </summary>
Public Interface ISmartIMSClientSocketService_Async
    Inherits IDataAbstractService_Async

    Function BeginUploadDataToServer(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult

    Function EndUploadDataToServer(ByVal __AsyncResult As System.IAsyncResult) As String

    Function BeginCustomSQLGetData(ByVal aSQLText As String, ByVal aIncludeSchema As Boolean, ByVal aMaxRecords As Integer, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult

    Function EndCustomSQLGetData(ByVal __AsyncResult As System.IAsyncResult) As RemObjects.SDK.Types.Binary

    Function BeginCompressDataToFile(ByVal aSQLText As String, ByVal aFileName As String, ByVal aConnectionString As String, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult

    Function EndCompressDataToFile(ByVal __AsyncResult As System.IAsyncResult) As Boolean

    Function BeginCompressDataToRecord(ByVal aSQLText As String, ByVal aFileName As String, ByVal aFileSource As String, ByVal aConnectionString As String, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult

    Function EndCompressDataToRecord(ByVal __AsyncResult As System.IAsyncResult) As Boolean

    Function BeginCustomSQLExecuteCommand(ByVal aSQLText As String, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult

    Function EndCustomSQLExecuteCommand(ByVal __AsyncResult As System.IAsyncResult) As Integer

    Function BeginGetFileList(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult

    Function EndGetFileList(ByVal __AsyncResult As System.IAsyncResult) As TFileInfo()

    Function BeginDownloadFilePart(ByVal FileName As String, ByVal PartNo As Integer, ByVal PartSize As Integer, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult

    Function EndDownloadFilePart(ByVal __AsyncResult As System.IAsyncResult) As RemObjects.SDK.Types.Binary

    Function BeginDownloadFile(ByVal FileName As String, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult

    Function EndDownloadFile(ByVal __AsyncResult As System.IAsyncResult) As RemObjects.SDK.Types.Binary

    Function BeginRemoveFile(ByVal FileName As String, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult

    Sub EndRemoveFile(ByVal __AsyncResult As System.IAsyncResult)

    Function BeginGetSystemVersion(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult

    Function EndGetSystemVersion(ByVal __AsyncResult As System.IAsyncResult) As String

    ''' <summary>
    ''' Only ConnectionName is sent at Begin time; the ByRef DatabaseFileName and ErrorMessage of
    ''' the synchronous form are filled in by EndBackupDatabase.
    ''' </summary>
    Function BeginBackupDatabase(ByVal ConnectionName As String, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult

    Function EndBackupDatabase(ByVal __AsyncResult As System.IAsyncResult, ByRef DatabaseFileName As String, ByRef ErrorMessage As String) As Boolean

    Function BeginDatabaseBackupDirectory(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult

    Function EndDatabaseBackupDirectory(ByVal __AsyncResult As System.IAsyncResult) As String

    Function BeginDatabaseBackupProgress(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult

    Function EndDatabaseBackupProgress(ByVal __AsyncResult As System.IAsyncResult) As Integer

    Function BeginGetConnectionNames(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult

    Function EndGetConnectionNames(ByVal __AsyncResult As System.IAsyncResult) As String()

    Function BeginGetDefaultConnectionName(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult

    Function EndGetDefaultConnectionName(ByVal __AsyncResult As System.IAsyncResult) As String

    Function BeginGetConnectionString(ByVal ConnectionName As String, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult

    Function EndGetConnectionString(ByVal __AsyncResult As System.IAsyncResult) As String

    Function BeginSetSyncIsEnabledAutoRun(ByVal AcClientSocketSyncID As String, ByVal IsEnabledAutoRun As Boolean, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult

    Sub EndSetSyncIsEnabledAutoRun(ByVal __AsyncResult As System.IAsyncResult)

    Function BeginSetSyncAutoRunMinute(ByVal AcClientSocketSyncID As String, ByVal AutoRunMinute As Integer, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult

    Sub EndSetSyncAutoRunMinute(ByVal __AsyncResult As System.IAsyncResult)

    Function BeginSetSyncPerformAction(ByVal AcClientSocketSyncID As String, ByVal Action As String, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult

    Sub EndSetSyncPerformAction(ByVal __AsyncResult As System.IAsyncResult)
End Interface

''' <summary>
''' This GetConnectionString takes aConnectionName and lives on the login contract, separate from
''' the GetConnectionString on ISmartIMSClientSocketService, so an implementation of each interface
''' supplies its own.
''' </summary>
Public Interface ISmartMultiDBLoginService
    Inherits RemObjects.DataAbstract.Server.IMultiDbLoginServiceV5

    Function GetConnectionString(ByVal aConnectionName As String) As String
End Interface

Public Interface ISmartMultiDBLoginService_Async
    Inherits RemObjects.DataAbstract.Server.IMultiDbLoginServiceV5_Async

    Function BeginGetConnectionString(ByVal aConnectionName As String, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult

    Function EndGetConnectionString(ByVal __AsyncResult As System.IAsyncResult) As String
End Interface

End Namespace
