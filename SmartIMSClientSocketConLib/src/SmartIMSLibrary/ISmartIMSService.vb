' Declares the main remote service contract on top of IDataAbstractService: custom SQL reads and
' commands, file listing, download and removal, database backup, session user listing, approval
' requests, and a large set of licence queries. Most licence members take no arguments and return
' one scalar each, and one member returns the whole set as a single structure. SQL members that
' run on the server's own connection take only the SQL text, while those that accept
' aConnectionString let the caller choose the database.
Imports RemObjects.DataAbstract.Server
Imports System.Xml
Imports RemObjects.SDK
Imports RemObjects.SDK.Types

Namespace SmartIMSLibrary


''' <summary>
''' Its file, SQL and backup members repeat the signatures in ISmartIMSClientSocketService, so one
''' implementation body can serve both contracts.
''' </summary>
Public Interface ISmartIMSService
    Inherits IDataAbstractService

    Function CustomSQLGetData(ByVal aSQLText As String, ByVal aIncludeSchema As Boolean, ByVal aMaxRecords As Integer) As RemObjects.SDK.Types.Binary

    Function CompressDataToFile(ByVal aSQLText As String, ByVal aFileName As String, ByVal aConnectionString As String) As Boolean

    Function CompressDataToRecord(ByVal aSQLText As String, ByVal aFileName As String, ByVal aFileSource As String, ByVal aConnectionString As String) As Boolean

    Function CustomSQLExecuteCommand(ByVal aSQLText As String) As Integer

    Function GetFileList() As TFileInfo()

    Function DownloadFilePart(ByVal FileName As String, ByVal PartNo As Integer, ByVal PartSize As Integer) As RemObjects.SDK.Types.Binary

    Function DownloadFile(ByVal FileName As String) As RemObjects.SDK.Types.Binary

    Sub RemoveFile(ByVal FileName As String)

    Function GetSystemVersion() As String

    ''' <summary>
    ''' Each licence field is a separate call, so reading the full licence state costs one round
    ''' trip per field. GetGalsaroLicenseInfo instead returns a single TGalsaroLicenseInfo.
    ''' </summary>
    Function CheckProductIsActivate() As Boolean

    Function CheckProductRegisteredToCompanyName() As String

    Function CheckProductRegisteredToCompanyROC() As String

    Function CheckProductSerialKey() As String

    Function CheckProductActivationDate() As Date

    Function CheckProductExpiryDate() As Date

    Function CheckProductIsExpired() As Boolean

    Function CheckProductLicenseType() As String

    Function CheckProductCountryName() As String

    Function CheckProductLicenseUserCount() As Integer

    Function CheckProductAllow_Business_Intelligence() As Boolean

    Function CheckProductAllow_Promotion() As Boolean

    Function CheckProductIsBlock() As Boolean

    Function CheckProductBlockFromDate() As Date

    Function CheckProductBlockMessage() As String

    Function CheckCoverIsSubscribe() As Boolean

    Function CheckCoverSerialKey() As String

    Function CheckCoverActivateDate() As Date

    Function CheckCoverExpiryDate() As Date

    Function CheckCoverDaysToExpire() As Integer

    Function CheckCoverYearVersion() As Integer

    Function CheckServiceProviderName() As String

    Function CheckServiceProviderContactPerson() As String

    Function CheckServiceProviderTelephone() As String

    Function CheckServiceProviderFax() As String

    Function CheckServiceProviderEmail() As String

    Function CheckServiceProviderWebSite() As String

    Function CheckEldeNixWebSite() As String

    Function CheckCoverDateIsValid() As Boolean

    ''' <summary>
    ''' CheckLicense returns an Integer rather than a Boolean, so callers must compare against
    ''' specific codes; their meanings are not declared here.
    ''' </summary>
    Function CheckLicense() As Integer

    Function CheckLicenseUserCount() As Integer

    Function CheckLicenseExpiryDate() As Date

    Function GetSessionUserList() As TUserInfo()

    ''' <summary>
    ''' Only aTransactionID is sent; the requesting user is not a parameter, so the server must take
    ''' it from the session.
    ''' </summary>
    Sub SendRequestForApproval(ByVal aTransactionID As String)

    Sub SendRespondForApproval(ByVal aTransactionID As String)

    ''' <summary>
    ''' CustomSQLGetXML returns an XmlNode while CustomSQLGetXMLString returns the same kind of
    ''' result as text; both take a connection string, unlike CustomSQLGetData.
    ''' </summary>
    Function CustomSQLGetXML(ByVal aSQLText As String, ByVal aConnectionString As String) As System.Xml.XmlNode

    Function CustomSQLGetXMLString(ByVal aSQLText As String, ByVal aConnectionString As String) As String

    Function CustomSQLClientCommand(ByVal aSQLText As String, ByVal aConnectionString As String) As String

    ''' <summary>
    ''' The nine tier counts cover STD, PRO and ENT editions, each split into Accounting, Inventory
    ''' and Full, and sit alongside the single totals from CheckLicenseUserCount and
    ''' CheckProductLicenseUserCount.
    ''' </summary>
    Function CheckLicenseSTDAccountingUserCount() As Integer

    Function CheckLicenseSTDInventoryUserCount() As Integer

    Function CheckLicenseSTDFullUserCount() As Integer

    Function CheckLicensePROAccountingUserCount() As Integer

    Function CheckLicensePROInventoryUserCount() As Integer

    Function CheckLicensePROFullUserCount() As Integer

    Function CheckLicenseENTAccountingUserCount() As Integer

    Function CheckLicenseENTInventoryUserCount() As Integer

    Function CheckLicenseENTFullUserCount() As Integer

    Function CheckProductAllow_Stock_Matrix() As Boolean

    Function CheckProductAllow_Serial_Number() As Boolean

    Function CheckProductAllow_Subsidiary_Company() As Boolean

    ''' <summary>
    ''' The ByRef DatabaseFileName and ErrorMessage arguments are outputs, as in the client-socket
    ''' contract, with success given by the Boolean result.
    ''' </summary>
    Function BackupDatabase(ByVal ConnectionName As String, ByRef DatabaseFileName As String, ByRef ErrorMessage As String) As Boolean

    Function DatabaseBackupDirectory() As String

    Function DatabaseBackupProgress() As Integer

    Function GetGalsaroLicenseInfo() As TGalsaroLicenseInfo
End Interface



End Namespace
