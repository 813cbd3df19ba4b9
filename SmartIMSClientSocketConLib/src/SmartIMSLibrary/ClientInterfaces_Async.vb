' Declares the asynchronous client-side contracts for two remote services, using the Begin/End
' pattern. Each operation is split in two: a Begin call takes the inputs plus an AsyncCallback and
' a user-state object, and returns an IAsyncResult. The matching End call takes that IAsyncResult
' and yields the result, or nothing for Sub forms. One interface extends the inherited
' multi-database login contract with a connection-string lookup. The other extends the inherited
' data service contract with custom SQL, file transfer, licence queries, approval messages and
' database backup. Each End call must receive the IAsyncResult returned by its own Begin call, not
' one from a different operation.
Namespace SmartIMSLibrary
''' <summary>
''' Inherits the multi-database login operations from the inherited V5 async contract and adds only
''' the connection-string lookup below.
''' </summary>
Public Interface ISmartMultiDBLoginService_Async
	Inherits RemObjects.DataAbstract.Server.IMultiDbLoginServiceV5_Async
	''' <summary>
	''' The connection is chosen by the name passed here. Under the standard pattern, __Callback
	''' receives the IAsyncResult on completion and __UserData comes back as its AsyncState.
	''' </summary>
	Function BeginGetConnectionString(ByVal aConnectionName As System.String, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	''' <summary>
	''' Returns the connection string for the name given to the matching Begin call; the string
	''' arrives only through this End call.
	''' </summary>
	Function EndGetConnectionString(ByVal __AsyncResult As System.IAsyncResult) As System.String
End Interface
''' <summary>
''' Extends the inherited data service async contract. Most operations after the SQL and file groups
''' take no inputs besides the callback and state, so their Begin calls differ only by name.
''' </summary>
Public Interface ISmartIMSService_Async
	Inherits RemObjects.DataAbstract.Server.IDataAbstractService_Async
	''' <summary>
	''' aIncludeSchema and aMaxRecords travel with the SQL text. The rows come back from
	''' EndCustomSQLGetData as one RemObjects Binary value, not as typed rows.
	''' </summary>
	Function BeginCustomSQLGetData(ByVal aSQLText As System.String, ByVal aIncludeSchema As System.Boolean, ByVal aMaxRecords As System.Int32, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCustomSQLGetData(ByVal __AsyncResult As System.IAsyncResult) As RemObjects.SDK.Types.Binary
	''' <summary>
	''' Takes a connection string directly instead of a connection name. The Boolean from
	''' EndCompressDataToFile is the only success signal this contract exposes.
	''' </summary>
	Function BeginCompressDataToFile(ByVal aSQLText As System.String, ByVal aFileName As System.String, ByVal aConnectionString As System.String, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCompressDataToFile(ByVal __AsyncResult As System.IAsyncResult) As System.Boolean
	''' <summary>
	''' Same inputs as BeginCompressDataToFile plus aFileSource, with the outcome again reported
	''' only as the Boolean from EndCompressDataToRecord.
	''' </summary>
	Function BeginCompressDataToRecord(ByVal aSQLText As System.String, ByVal aFileName As System.String, ByVal aFileSource As System.String, ByVal aConnectionString As System.String, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCompressDataToRecord(ByVal __AsyncResult As System.IAsyncResult) As System.Boolean
	''' <summary>
	''' Takes only SQL text, with no connection string; EndCustomSQLExecuteCommand returns an Int32.
	''' </summary>
	Function BeginCustomSQLExecuteCommand(ByVal aSQLText As System.String, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCustomSQLExecuteCommand(ByVal __AsyncResult As System.IAsyncResult) As System.Int32
	''' <summary>
	''' EndGetFileList returns an array of TFileInfo, a type declared outside this file.
	''' </summary>
	Function BeginGetFileList(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndGetFileList(ByVal __AsyncResult As System.IAsyncResult) As TFileInfo()
	''' <summary>
	''' Fetches one piece of a named file. The caller picks PartNo and PartSize and must keep
	''' PartSize the same across the parts of one file so that they line up when joined.
	''' </summary>
	Function BeginDownloadFilePart(ByVal FileName As System.String, ByVal PartNo As System.Int32, ByVal PartSize As System.Int32, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndDownloadFilePart(ByVal __AsyncResult As System.IAsyncResult) As RemObjects.SDK.Types.Binary
	''' <summary>
	''' Fetches a whole named file in one Binary, in contrast to the part-by-part call above.
	''' </summary>
	Function BeginDownloadFile(ByVal FileName As System.String, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndDownloadFile(ByVal __AsyncResult As System.IAsyncResult) As RemObjects.SDK.Types.Binary
	Function BeginRemoveFile(ByVal FileName As System.String, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	''' <summary>
	''' Returns nothing, but it must still be called with the IAsyncResult to complete the removal
	''' call.
	''' </summary>
	Sub EndRemoveFile(ByVal __AsyncResult As System.IAsyncResult)
	Function BeginGetSystemVersion(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndGetSystemVersion(ByVal __AsyncResult As System.IAsyncResult) As System.String
	''' <summary>
	''' From here, each Check operation takes only the callback and state. The End result type
	''' varies: Boolean for flags, String for text, DateTime for dates and Int32 for counts.
	''' </summary>
	Function BeginCheckProductIsActivate(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckProductIsActivate(ByVal __AsyncResult As System.IAsyncResult) As System.Boolean
	Function BeginCheckProductRegisteredToCompanyName(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckProductRegisteredToCompanyName(ByVal __AsyncResult As System.IAsyncResult) As System.String
	Function BeginCheckProductRegisteredToCompanyROC(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckProductRegisteredToCompanyROC(ByVal __AsyncResult As System.IAsyncResult) As System.String
	Function BeginCheckProductSerialKey(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckProductSerialKey(ByVal __AsyncResult As System.IAsyncResult) As System.String
	Function BeginCheckProductActivationDate(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	''' <summary>
	''' The activation and expiry dates come back as separate DateTime results, so the caller needs
	''' two round trips to compare them.
	''' </summary>
	Function EndCheckProductActivationDate(ByVal __AsyncResult As System.IAsyncResult) As System.DateTime
	Function BeginCheckProductExpiryDate(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckProductExpiryDate(ByVal __AsyncResult As System.IAsyncResult) As System.DateTime
	Function BeginCheckProductIsExpired(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	''' <summary>
	''' Reports expiry as a Boolean, separate from EndCheckProductExpiryDate.
	''' </summary>
	Function EndCheckProductIsExpired(ByVal __AsyncResult As System.IAsyncResult) As System.Boolean
	Function BeginCheckProductLicenseType(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckProductLicenseType(ByVal __AsyncResult As System.IAsyncResult) As System.String
	Function BeginCheckProductCountryName(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckProductCountryName(ByVal __AsyncResult As System.IAsyncResult) As System.String
	Function BeginCheckProductLicenseUserCount(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckProductLicenseUserCount(ByVal __AsyncResult As System.IAsyncResult) As System.Int32
	Function BeginCheckProductAllow_Business_Intelligence(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckProductAllow_Business_Intelligence(ByVal __AsyncResult As System.IAsyncResult) As System.Boolean
	Function BeginCheckProductAllow_Promotion(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckProductAllow_Promotion(ByVal __AsyncResult As System.IAsyncResult) As System.Boolean
	Function BeginCheckProductIsBlock(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckProductIsBlock(ByVal __AsyncResult As System.IAsyncResult) As System.Boolean
	Function BeginCheckProductBlockFromDate(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckProductBlockFromDate(ByVal __AsyncResult As System.IAsyncResult) As System.DateTime
	Function BeginCheckProductBlockMessage(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckProductBlockMessage(ByVal __AsyncResult As System.IAsyncResult) As System.String
	''' <summary>
	''' The Cover group mirrors the Product group with its own subscription flag, serial key, dates,
	''' days-to-expire count and year version.
	''' </summary>
	Function BeginCheckCoverIsSubscribe(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckCoverIsSubscribe(ByVal __AsyncResult As System.IAsyncResult) As System.Boolean
	Function BeginCheckCoverSerialKey(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckCoverSerialKey(ByVal __AsyncResult As System.IAsyncResult) As System.String
	Function BeginCheckCoverActivateDate(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckCoverActivateDate(ByVal __AsyncResult As System.IAsyncResult) As System.DateTime
	Function BeginCheckCoverExpiryDate(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckCoverExpiryDate(ByVal __AsyncResult As System.IAsyncResult) As System.DateTime
	Function BeginCheckCoverDaysToExpire(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckCoverDaysToExpire(ByVal __AsyncResult As System.IAsyncResult) As System.Int32
	Function BeginCheckCoverYearVersion(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckCoverYearVersion(ByVal __AsyncResult As System.IAsyncResult) As System.Int32
	''' <summary>
	''' The service provider details are returned one text field per call, each as a String.
	''' </summary>
	Function BeginCheckServiceProviderName(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckServiceProviderName(ByVal __AsyncResult As System.IAsyncResult) As System.String
	Function BeginCheckServiceProviderContactPerson(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckServiceProviderContactPerson(ByVal __AsyncResult As System.IAsyncResult) As System.String
	Function BeginCheckServiceProviderTelephone(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckServiceProviderTelephone(ByVal __AsyncResult As System.IAsyncResult) As System.String
	Function BeginCheckServiceProviderFax(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckServiceProviderFax(ByVal __AsyncResult As System.IAsyncResult) As System.String
	Function BeginCheckServiceProviderEmail(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckServiceProviderEmail(ByVal __AsyncResult As System.IAsyncResult) As System.String
	Function BeginCheckServiceProviderWebSite(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckServiceProviderWebSite(ByVal __AsyncResult As System.IAsyncResult) As System.String
	Function BeginCheckEldeNixWebSite(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckEldeNixWebSite(ByVal __AsyncResult As System.IAsyncResult) As System.String
	''' <summary>
	''' A Boolean validity flag for the cover dates, separate from the DateTime values above.
	''' </summary>
	Function BeginCheckCoverDateIsValid(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckCoverDateIsValid(ByVal __AsyncResult As System.IAsyncResult) As System.Boolean
	Function BeginCheckLicense(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	''' <summary>
	''' Returns an Int32 rather than a Boolean; this contract gives no meaning for its values.
	''' </summary>
	Function EndCheckLicense(ByVal __AsyncResult As System.IAsyncResult) As System.Int32
	Function BeginCheckLicenseUserCount(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckLicenseUserCount(ByVal __AsyncResult As System.IAsyncResult) As System.Int32
	Function BeginCheckLicenseExpiryDate(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckLicenseExpiryDate(ByVal __AsyncResult As System.IAsyncResult) As System.DateTime
	Function BeginGetSessionUserList(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	''' <summary>
	''' Returns an array of TUserInfo, a type declared outside this file.
	''' </summary>
	Function EndGetSessionUserList(ByVal __AsyncResult As System.IAsyncResult) As TUserInfo()
	''' <summary>
	''' Request and respond take only a transaction ID string. Their End forms are Subs, so
	''' completion carries no result value.
	''' </summary>
	Function BeginSendRequestForApproval(ByVal aTransactionID As System.String, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Sub EndSendRequestForApproval(ByVal __AsyncResult As System.IAsyncResult)
	Function BeginSendRespondForApproval(ByVal aTransactionID As System.String, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Sub EndSendRespondForApproval(ByVal __AsyncResult As System.IAsyncResult)
	''' <summary>
	''' The three calls from here take SQL text plus a connection string. Each returns its data in a
	''' different shape: an XmlNode, an XML string, or a plain string from the client command.
	''' </summary>
	Function BeginCustomSQLGetXML(ByVal aSQLText As System.String, ByVal aConnectionString As System.String, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCustomSQLGetXML(ByVal __AsyncResult As System.IAsyncResult) As System.Xml.XmlNode
	Function BeginCustomSQLGetXMLString(ByVal aSQLText As System.String, ByVal aConnectionString As System.String, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCustomSQLGetXMLString(ByVal __AsyncResult As System.IAsyncResult) As System.String
	Function BeginCustomSQLClientCommand(ByVal aSQLText As System.String, ByVal aConnectionString As System.String, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCustomSQLClientCommand(ByVal __AsyncResult As System.IAsyncResult) As System.String
	''' <summary>
	''' Nine per-edition user counts follow: STD, PRO and ENT, each with Accounting, Inventory and
	''' Full. Each is a separate Int32 round trip.
	''' </summary>
	Function BeginCheckLicenseSTDAccountingUserCount(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckLicenseSTDAccountingUserCount(ByVal __AsyncResult As System.IAsyncResult) As System.Int32
	Function BeginCheckLicenseSTDInventoryUserCount(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckLicenseSTDInventoryUserCount(ByVal __AsyncResult As System.IAsyncResult) As System.Int32
	Function BeginCheckLicenseSTDFullUserCount(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckLicenseSTDFullUserCount(ByVal __AsyncResult As System.IAsyncResult) As System.Int32
	Function BeginCheckLicensePROAccountingUserCount(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckLicensePROAccountingUserCount(ByVal __AsyncResult As System.IAsyncResult) As System.Int32
	Function BeginCheckLicensePROInventoryUserCount(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckLicensePROInventoryUserCount(ByVal __AsyncResult As System.IAsyncResult) As System.Int32
	Function BeginCheckLicensePROFullUserCount(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckLicensePROFullUserCount(ByVal __AsyncResult As System.IAsyncResult) As System.Int32
	Function BeginCheckLicenseENTAccountingUserCount(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckLicenseENTAccountingUserCount(ByVal __AsyncResult As System.IAsyncResult) As System.Int32
	Function BeginCheckLicenseENTInventoryUserCount(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckLicenseENTInventoryUserCount(ByVal __AsyncResult As System.IAsyncResult) As System.Int32
	Function BeginCheckLicenseENTFullUserCount(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckLicenseENTFullUserCount(ByVal __AsyncResult As System.IAsyncResult) As System.Int32
	''' <summary>
	''' Feature flags, each returned as a Boolean by its End call, like the other Allow flags above.
	''' </summary>
	Function BeginCheckProductAllow_Stock_Matrix(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckProductAllow_Stock_Matrix(ByVal __AsyncResult As System.IAsyncResult) As System.Boolean
	Function BeginCheckProductAllow_Serial_Number(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckProductAllow_Serial_Number(ByVal __AsyncResult As System.IAsyncResult) As System.Boolean
	Function BeginCheckProductAllow_Subsidiary_Company(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndCheckProductAllow_Subsidiary_Company(ByVal __AsyncResult As System.IAsyncResult) As System.Boolean
	''' <summary>
	''' Only the connection name goes in. The backup file name and error text come back through
	''' ByRef parameters of EndBackupDatabase, alongside its Boolean result.
	''' </summary>
	Function BeginBackupDatabase(ByVal ConnectionName As System.String, ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	''' <summary>
	''' DatabaseFileName and ErrorMessage are filled in by this call, so read them only after it
	''' returns; the Boolean tells which of the two to use.
	''' </summary>
	Function EndBackupDatabase(ByVal __AsyncResult As System.IAsyncResult, ByRef DatabaseFileName As System.String, ByRef ErrorMessage As System.String) As System.Boolean
	Function BeginDatabaseBackupDirectory(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	Function EndDatabaseBackupDirectory(ByVal __AsyncResult As System.IAsyncResult) As System.String
	Function BeginDatabaseBackupProgress(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	''' <summary>
	''' Returns an Int32 progress value that the caller can poll with repeated Begin/End pairs while
	''' a backup runs.
	''' </summary>
	Function EndDatabaseBackupProgress(ByVal __AsyncResult As System.IAsyncResult) As System.Int32
	''' <summary>
	''' A single round trip for the licence data. It can stand in for the many separate licence
	''' Check calls above when several values are needed together.
	''' </summary>
	Function BeginGetGalsaroLicenseInfo(ByVal __Callback As System.AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult
	''' <summary>
	''' Returns all of its licence values in one TGalsaroLicenseInfo.
	''' </summary>
	Function EndGetGalsaroLicenseInfo(ByVal __AsyncResult As System.IAsyncResult) As TGalsaroLicenseInfo
End Interface
End Namespace
