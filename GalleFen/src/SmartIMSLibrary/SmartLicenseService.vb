' Declares the contracts of a remote license service built on Data Abstract: a blocking interface
' and its asynchronous twin. Besides the inherited Data Abstract operations, the service takes SQL
' text in four calls, returning binary data, a success flag or an integer. It also offers license
' and user-count checks, a file listing with whole or part-wise downloads and removal, a version
' query and a serial-key call. Every blocking operation appears in the async interface as a
' Begin/End pair taking a callback and user state. All but LicenseFileEncrypt also get a
' Task-returning form.
Option Strict Off
Option Explicit On
Imports System.Runtime.CompilerServices
Imports RemObjects.SDK
Imports RemObjects.SDK.Types
Imports RemObjects.SDK.AspNet
Imports RemObjects.DataAbstract
Imports RemObjects.DataAbstract.Server

Namespace SmartIMSLibrary


    Public Interface ISmartLicenseService
        Inherits IDataAbstractService
        ''' <summary>
        ''' The schema flag and record limit travel with the SQL text, and the result comes back as
        ''' one Binary for the caller to decode.
        ''' </summary>
        Function CustomSQLGetData(ByVal aSQLText As String, ByVal aIncludeSchema As Boolean, ByVal aMaxRecords As Integer) As Binary
        Function CompressDataToFile(ByVal aSQLText As String, ByVal aFileName As String, ByVal aConnectionString As String) As Boolean
        ''' <summary>
        ''' Takes an extra aFileSource string besides the file name and connection string that
        ''' CompressDataToFile uses; both report only a Boolean.
        ''' </summary>
        Function CompressDataToRecord(ByVal aSQLText As String, ByVal aFileName As String, ByVal aFileSource As String, ByVal aConnectionString As String) As Boolean
        Function CustomSQLExecuteCommand(ByVal aSQLText As String) As Integer
        Function CheckLicense() As Integer
        Function CheckUserCount() As Integer
        Function CheckLicenseExpiryDate() As DateTime
        Function GetFileList() As TFileInfo()
        ''' <summary>
        ''' Takes a part number and part size alongside the file name, whereas DownloadFile returns
        ''' the named file's data in a single Binary.
        ''' </summary>
        Function DownloadFilePart(ByVal FileName As String, ByVal PartNo As Integer, ByVal PartSize As Integer) As Binary
        Function DownloadFile(ByVal FileName As String) As Binary
        ''' <summary>
        ''' The only Sub in the contract, so its async forms end in a Sub End and a plain Task.
        ''' </summary>
        Sub RemoveFile(ByVal FileName As String)
        Function GetSystemVersion() As String
        ''' <summary>
        ''' FileNameToDownload is ByRef, so a value from the server comes back in it along with the
        ''' Boolean result.
        ''' </summary>
        Function LicenseFileEncrypt(ByVal SerialKey As String, ByRef FileNameToDownload As String) As Boolean
    End Interface


    ''' <summary>
    ''' Each operation is split into Begin, which takes the arguments plus a callback and user
    ''' state, and End, which takes that IAsyncResult and yields the result. Most also have an
    ''' ...Async Task form.
    ''' </summary>
    Public Interface ISmartLicenseService_Async
        Inherits IDataAbstractService_Async

        Function BeginCustomSQLGetData(ByVal aSQLText As String, ByVal aIncludeSchema As Boolean, ByVal aMaxRecords As Integer, ByVal ___Callback As AsyncCallback, ByVal ___UserData As Object) As IAsyncResult
        Function EndCustomSQLGetData(ByVal ___AsyncResult As IAsyncResult) As Binary
        Function CustomSQLGetDataAsync(ByVal aSQLText As String, ByVal aIncludeSchema As Boolean, ByVal aMaxRecords As Integer) As Task(Of Binary)

        Function BeginCompressDataToFile(ByVal aSQLText As String, ByVal aFileName As String, ByVal aConnectionString As String, ByVal ___Callback As AsyncCallback, ByVal ___UserData As Object) As IAsyncResult
        Function EndCompressDataToFile(ByVal ___AsyncResult As IAsyncResult) As Boolean
        Function CompressDataToFileAsync(ByVal aSQLText As String, ByVal aFileName As String, ByVal aConnectionString As String) As Task(Of Boolean)

        Function BeginCompressDataToRecord(ByVal aSQLText As String, ByVal aFileName As String, ByVal aFileSource As String, ByVal aConnectionString As String, ByVal ___Callback As AsyncCallback, ByVal ___UserData As Object) As IAsyncResult
        Function EndCompressDataToRecord(ByVal ___AsyncResult As IAsyncResult) As Boolean
        Function CompressDataToRecordAsync(ByVal aSQLText As String, ByVal aFileName As String, ByVal aFileSource As String, ByVal aConnectionString As String) As Task(Of Boolean)

        Function BeginCustomSQLExecuteCommand(ByVal aSQLText As String, ByVal ___Callback As AsyncCallback, ByVal ___UserData As Object) As IAsyncResult
        Function EndCustomSQLExecuteCommand(ByVal ___AsyncResult As IAsyncResult) As Integer
        Function CustomSQLExecuteCommandAsync(ByVal aSQLText As String) As Task(Of Integer)

        Function BeginCheckLicense(ByVal ___Callback As AsyncCallback, ByVal ___UserData As Object) As IAsyncResult
        Function EndCheckLicense(ByVal ___AsyncResult As IAsyncResult) As Integer
        Function CheckLicenseAsync() As Task(Of Integer)

        Function BeginCheckUserCount(ByVal ___Callback As AsyncCallback, ByVal ___UserData As Object) As IAsyncResult
        Function EndCheckUserCount(ByVal ___AsyncResult As IAsyncResult) As Integer
        Function CheckUserCountAsync() As Task(Of Integer)

        Function BeginCheckLicenseExpiryDate(ByVal ___Callback As AsyncCallback, ByVal ___UserData As Object) As IAsyncResult
        Function EndCheckLicenseExpiryDate(ByVal ___AsyncResult As IAsyncResult) As DateTime
        Function CheckLicenseExpiryDateAsync() As Task(Of DateTime)

        Function BeginGetFileList(ByVal ___Callback As AsyncCallback, ByVal ___UserData As Object) As IAsyncResult
        Function EndGetFileList(ByVal ___AsyncResult As IAsyncResult) As TFileInfo()
        Function GetFileListAsync() As Task(Of TFileInfo())

        Function BeginDownloadFilePart(ByVal FileName As String, ByVal PartNo As Integer, ByVal PartSize As Integer, ByVal ___Callback As AsyncCallback, ByVal ___UserData As Object) As IAsyncResult
        Function EndDownloadFilePart(ByVal ___AsyncResult As IAsyncResult) As Binary
        Function DownloadFilePartAsync(ByVal FileName As String, ByVal PartNo As Integer, ByVal PartSize As Integer) As Task(Of Binary)

        Function BeginDownloadFile(ByVal FileName As String, ByVal ___Callback As AsyncCallback, ByVal ___UserData As Object) As IAsyncResult
        Function EndDownloadFile(ByVal ___AsyncResult As IAsyncResult) As Binary
        Function DownloadFileAsync(ByVal FileName As String) As Task(Of Binary)

        Function BeginRemoveFile(ByVal FileName As String, ByVal ___Callback As AsyncCallback, ByVal ___UserData As Object) As IAsyncResult
        ''' <summary>
        ''' End must still be paired with Begin even though it returns nothing.
        ''' </summary>
        Sub EndRemoveFile(ByVal ___AsyncResult As IAsyncResult)
        Function RemoveFileAsync(ByVal FileName As String) As Task

        Function BeginGetSystemVersion(ByVal ___Callback As AsyncCallback, ByVal ___UserData As Object) As IAsyncResult
        Function EndGetSystemVersion(ByVal ___AsyncResult As IAsyncResult) As String
        Function GetSystemVersionAsync() As Task(Of String)

        ''' <summary>
        ''' Begin sends only SerialKey, so in this form FileNameToDownload is output-only and
        ''' arrives through End's ByRef argument; because of that ByRef result, this operation has
        ''' only the Begin/End pair.
        ''' </summary>
        Function BeginLicenseFileEncrypt(ByVal SerialKey As String, ByVal ___Callback As AsyncCallback, ByVal ___UserData As Object) As IAsyncResult
        Function EndLicenseFileEncrypt(ByVal ___AsyncResult As IAsyncResult, ByRef FileNameToDownload As String) As Boolean
    End Interface

End Namespace
