Imports SmartIMSClientSocketConLib.SmartIMSLibrary

Namespace SmartIMSLibrary
	'*** Proxy
	Public Class SmartIMSService_Proxy
	Inherits RemObjects.DataAbstract.Server.DataAbstractService_Proxy
    Implements ISmartIMSService 

#Region " Constructors"
		''' <summary>
		''' Client proxy that turns each ISmartIMSService call into a remote request and blocks the
		''' calling thread until the server replies. Every method follows one sequence. It takes a
		''' message from __GetMessage and stamps it with the channel, the library name
		''' "SmartIMSLibrary", the active interface name and the method name. It then writes the
		''' arguments by name, finalizes, passes the message to __ClientChannel.Dispatch, reads
		''' "Result" and any ByRef outputs back from the same message, and clears it. The proxy
		''' keeps no state of its own between calls and imposes no order on them; the message and
		''' channel come from whichever constructor was used, this one taking both directly.
		''' </summary>
		Public Sub New(aMessage As RemObjects.SDK.IMessage, aClientChannel As RemObjects.SDK.IClientChannel)
			MyBase.New(aMessage, aClientChannel)
		End Sub
		''' <summary>
		''' Same as the two-argument form, but aOverrideInterfaceName goes to the base class to be
		''' used in place of the "SmartIMSService" returned by __GetInterfaceName, for a server that
		''' publishes this interface under another name.
		''' </summary>
		Public Sub New(aMessage As RemObjects.SDK.IMessage, aClientChannel As RemObjects.SDK.IClientChannel, aOverrideInterfaceName As String)
			MyBase.New(aMessage, aClientChannel, aOverrideInterfaceName)
		End Sub
		''' <summary>
		''' Builds the proxy over an existing IRemoteService, from which the base class takes the
		''' message and channel instead of receiving them as arguments.
		''' </summary>
		Public Sub New(aRemoteService As RemObjects.SDK.IRemoteService)
			MyBase.New(aRemoteService)
		End Sub
		''' <summary>
		''' IRemoteService form with an interface name override, combining the behaviour of the two
		''' constructors above.
		''' </summary>
		Public Sub New(aRemoteService As RemObjects.SDK.IRemoteService, aOverrideInterfaceName As String)
			MyBase.New(aRemoteService, aOverrideInterfaceName)
		End Sub
#End Region
#Region " Methods "
		#Region " Abstract Methods Implementation: SmartIMSService"
		''' <summary>
		''' Default service name written into every request header through __GetActiveInterfaceName.
		''' It must equal the name the server registers the service under, so changing this literal
		''' redirects every call in the class at once.
		''' </summary>
		Protected Overrides Function __GetInterfaceName() As String
			Return "SmartIMSService"
		End Function

		#End Region
		#Region " CustomSQLGetData"
		Public Overridable Function CustomSQLGetData(aSQLText As String, aIncludeSchema As Boolean, aMaxRecords As Integer) As RemObjects.SDK.Types.Binary Implements ISmartIMSService.CustomSQLGetData
			' The message returned here is filled, sent, read and cleared within this one call.
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			' Initialization comes before any Write, because it sets the header the server uses to
			' route the request to the CustomSQLGetData handler. The method name string must match
			' the server's operation name exactly; the .NET method name alone does not decide
			' routing.
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CustomSQLGetData")
			' SQL text is written as UTF-8, so non-ASCII characters in it survive. File names and
			' connection strings elsewhere in this class are written as ANSI. The name and
			' encoding of each write must match what the server reads for that parameter.
			loc_message.WriteUtf8String("aSQLText", aSQLText)
			loc_message.WriteBoolean("aIncludeSchema", aIncludeSchema)
			' aMaxRecords is forwarded unchanged: the proxy applies no limit or check, so zero or
			' negative values reach the server as they are and their meaning is decided there.
			loc_message.WriteInt32("aMaxRecords", aMaxRecords)
			' Closes the request body; all arguments have to be written before this point.
			loc_message.FinalizeMessage()
			' Sends the request and waits for the reply, which is read back out of the same
			' message object. An error returned by the server surfaces from this call as an
			' exception, so the Read below is not reached.
			__ClientChannel.Dispatch(loc_message)
			' The generic Read deserializes the reply field into a Binary using the default
			' streaming format. DirectCast requires that exact runtime type, but passes Nothing
			' through if the reply carries no value.
			Dim Result As RemObjects.SDK.Types.Binary = DirectCast(loc_message.Read("Result", GetType(RemObjects.SDK.Types.Binary), RemObjects.SDK.StreamingFormat.Default), RemObjects.SDK.Types.Binary)
			' Clear comes only after every field is read, because reading after it would find
			' nothing; the same read-then-clear order holds in every method below.
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CompressDataToFile"
		''' <summary>
		''' Sends the query as UTF-8 and both the target file name and the connection string as
		''' ANSI. Characters outside the ANSI code page in a path or connection string may therefore
		''' not survive the trip. The Boolean outcome is whatever the server reports.
		''' </summary>
		Public Overridable Function CompressDataToFile(aSQLText As String, aFileName As String, aConnectionString As String) As Boolean Implements ISmartIMSService.CompressDataToFile
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CompressDataToFile")
			' The three writes go in signature order with their parameter names as keys; renaming
			' or reordering them would no longer match the server's reader.
			loc_message.WriteUtf8String("aSQLText", aSQLText)
			loc_message.WriteAnsiString("aFileName", aFileName)
			loc_message.WriteAnsiString("aConnectionString", aConnectionString)
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As Boolean = loc_message.ReadBoolean("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CompressDataToRecord"
		''' <summary>
		''' Like CompressDataToFile with an extra aFileSource string, so four arguments go out: one
		''' UTF-8 and three ANSI, in the order written below.
		''' </summary>
		Public Overridable Function CompressDataToRecord(aSQLText As String, aFileName As String, aFileSource As String, aConnectionString As String) As Boolean Implements ISmartIMSService.CompressDataToRecord
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CompressDataToRecord")
			loc_message.WriteUtf8String("aSQLText", aSQLText)
			loc_message.WriteAnsiString("aFileName", aFileName)
			loc_message.WriteAnsiString("aFileSource", aFileSource)
			loc_message.WriteAnsiString("aConnectionString", aConnectionString)
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As Boolean = loc_message.ReadBoolean("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CustomSQLExecuteCommand"
		''' <summary>
		''' Only the SQL text is sent here, with no connection string, unlike the XML and
		''' client-command calls further down. The Int32 that comes back is produced entirely by the
		''' server.
		''' </summary>
		Public Overridable Function CustomSQLExecuteCommand(aSQLText As String) As Integer Implements ISmartIMSService.CustomSQLExecuteCommand
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CustomSQLExecuteCommand")
			loc_message.WriteUtf8String("aSQLText", aSQLText)
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As Integer = loc_message.ReadInt32("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " GetFileList"
		''' <summary>
		''' A call with no arguments: nothing is written between initialization and finalization, so
		''' the request carries only its header.
		''' </summary>
		Public Overridable Function GetFileList() As TFileInfo() Implements ISmartIMSService.GetFileList
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "GetFileList")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			' The reply is deserialized as a whole TFileInfo array in one Read. If the server
			' sends no array, DirectCast yields Nothing, so callers need to handle Nothing as well
			' as an empty array.
			Dim Result As TFileInfo() = DirectCast(loc_message.Read("Result", GetType(TFileInfo()), RemObjects.SDK.StreamingFormat.Default), TFileInfo())
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " DownloadFilePart"
		''' <summary>
		''' Requests one slice of a named file. The proxy forwards PartNo and PartSize as plain
		''' Int32 values without range checks. How they map to byte positions, and what comes back
		''' past the end of the file, is decided by the server.
		''' </summary>
		Public Overridable Function DownloadFilePart(FileName As String, PartNo As Integer, PartSize As Integer) As RemObjects.SDK.Types.Binary Implements ISmartIMSService.DownloadFilePart
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "DownloadFilePart")
			' The file name travels as ANSI, the same encoding used by DownloadFile and
			' RemoveFile, so all three name files the same way on the wire.
			loc_message.WriteAnsiString("FileName", FileName)
			loc_message.WriteInt32("PartNo", PartNo)
			loc_message.WriteInt32("PartSize", PartSize)
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As RemObjects.SDK.Types.Binary = DirectCast(loc_message.Read("Result", GetType(RemObjects.SDK.Types.Binary), RemObjects.SDK.StreamingFormat.Default), RemObjects.SDK.Types.Binary)
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " DownloadFile"
		''' <summary>
		''' Returns the whole named file as one Binary in a single reply, rather than in slices as
		''' DownloadFilePart does; the entire content is held in memory on arrival.
		''' </summary>
		Public Overridable Function DownloadFile(FileName As String) As RemObjects.SDK.Types.Binary Implements ISmartIMSService.DownloadFile
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "DownloadFile")
			loc_message.WriteAnsiString("FileName", FileName)
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As RemObjects.SDK.Types.Binary = DirectCast(loc_message.Read("Result", GetType(RemObjects.SDK.Types.Binary), RemObjects.SDK.StreamingFormat.Default), RemObjects.SDK.Types.Binary)
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " RemoveFile"
		''' <summary>
		''' A Sub, so no field is read back. Dispatch still waits for the server's reply, so a
		''' failure on the server side is raised here rather than lost.
		''' </summary>
		Public Overridable Sub RemoveFile(FileName As String) Implements ISmartIMSService.RemoveFile
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "RemoveFile")
			loc_message.WriteAnsiString("FileName", FileName)
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			loc_message.Clear()
		End Sub

		#End Region
		#Region " GetSystemVersion"
		''' <summary>
		''' Reads its result as a wide string, while most other text results in this class use
		''' ReadAnsiString; each reader must match the type the server writes for that operation.
		''' </summary>
		Public Overridable Function GetSystemVersion() As String Implements ISmartIMSService.GetSystemVersion
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "GetSystemVersion")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As String = loc_message.ReadWideString("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckProductIsActivate"
		''' <summary>
		''' Like all the parameterless Check calls that follow, this one sends only the header and
		''' reads one typed "Result" field. The proxy does no caching, so every call is a fresh
		''' round trip to the server.
		''' </summary>
		Public Overridable Function CheckProductIsActivate() As Boolean Implements ISmartIMSService.CheckProductIsActivate
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckProductIsActivate")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As Boolean = loc_message.ReadBoolean("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckProductRegisteredToCompanyName"
		''' <summary>
		''' ANSI-string result. This group of registration and provider lookups all use
		''' ReadAnsiString, so text the server returns outside the ANSI code page may not come
		''' through intact.
		''' </summary>
		Public Overridable Function CheckProductRegisteredToCompanyName() As String Implements ISmartIMSService.CheckProductRegisteredToCompanyName
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckProductRegisteredToCompanyName")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As String = loc_message.ReadAnsiString("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckProductRegisteredToCompanyROC"
		Public Overridable Function CheckProductRegisteredToCompanyROC() As String Implements ISmartIMSService.CheckProductRegisteredToCompanyROC
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckProductRegisteredToCompanyROC")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As String = loc_message.ReadAnsiString("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckProductSerialKey"
		Public Overridable Function CheckProductSerialKey() As String Implements ISmartIMSService.CheckProductSerialKey
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckProductSerialKey")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As String = loc_message.ReadAnsiString("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckProductActivationDate"
		''' <summary>
		''' DateTime results are read with ReadDateTime; the proxy passes the value on exactly as
		''' decoded and does no time-zone conversion.
		''' </summary>
		Public Overridable Function CheckProductActivationDate() As DateTime Implements ISmartIMSService.CheckProductActivationDate
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckProductActivationDate")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As DateTime = loc_message.ReadDateTime("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckProductExpiryDate"
		Public Overridable Function CheckProductExpiryDate() As DateTime Implements ISmartIMSService.CheckProductExpiryDate
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckProductExpiryDate")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As DateTime = loc_message.ReadDateTime("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckProductIsExpired"
		''' <summary>
		''' Boolean result read straight from the reply; no client-side comparison of dates takes
		''' place here.
		''' </summary>
		Public Overridable Function CheckProductIsExpired() As Boolean Implements ISmartIMSService.CheckProductIsExpired
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckProductIsExpired")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As Boolean = loc_message.ReadBoolean("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckProductLicenseType"
		Public Overridable Function CheckProductLicenseType() As String Implements ISmartIMSService.CheckProductLicenseType
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckProductLicenseType")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As String = loc_message.ReadAnsiString("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckProductCountryName"
		Public Overridable Function CheckProductCountryName() As String Implements ISmartIMSService.CheckProductCountryName
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckProductCountryName")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As String = loc_message.ReadAnsiString("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckProductLicenseUserCount"
		''' <summary>
		''' Int32 result taken from the server as it is; the proxy adds no meaning to zero or
		''' negative counts.
		''' </summary>
		Public Overridable Function CheckProductLicenseUserCount() As Integer Implements ISmartIMSService.CheckProductLicenseUserCount
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckProductLicenseUserCount")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As Integer = loc_message.ReadInt32("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckProductAllow_Business_Intelligence"
		Public Overridable Function CheckProductAllow_Business_Intelligence() As Boolean Implements ISmartIMSService.CheckProductAllow_Business_Intelligence
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckProductAllow_Business_Intelligence")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As Boolean = loc_message.ReadBoolean("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckProductAllow_Promotion"
		Public Overridable Function CheckProductAllow_Promotion() As Boolean Implements ISmartIMSService.CheckProductAllow_Promotion
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckProductAllow_Promotion")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As Boolean = loc_message.ReadBoolean("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckProductIsBlock"
		''' <summary>
		''' Boolean result; the related date and message come from separate calls, each with its own
		''' round trip.
		''' </summary>
		Public Overridable Function CheckProductIsBlock() As Boolean Implements ISmartIMSService.CheckProductIsBlock
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckProductIsBlock")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As Boolean = loc_message.ReadBoolean("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckProductBlockFromDate"
		''' <summary>
		''' DateTime read the same way as the other date queries.
		''' </summary>
		Public Overridable Function CheckProductBlockFromDate() As DateTime Implements ISmartIMSService.CheckProductBlockFromDate
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckProductBlockFromDate")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As DateTime = loc_message.ReadDateTime("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckProductBlockMessage"
		''' <summary>
		''' ANSI-string result.
		''' </summary>
		Public Overridable Function CheckProductBlockMessage() As String Implements ISmartIMSService.CheckProductBlockMessage
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckProductBlockMessage")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As String = loc_message.ReadAnsiString("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckCoverIsSubscribe"
		''' <summary>
		''' Boolean result.
		''' </summary>
		Public Overridable Function CheckCoverIsSubscribe() As Boolean Implements ISmartIMSService.CheckCoverIsSubscribe
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckCoverIsSubscribe")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As Boolean = loc_message.ReadBoolean("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckCoverSerialKey"
		Public Overridable Function CheckCoverSerialKey() As String Implements ISmartIMSService.CheckCoverSerialKey
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckCoverSerialKey")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As String = loc_message.ReadAnsiString("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckCoverActivateDate"
		Public Overridable Function CheckCoverActivateDate() As DateTime Implements ISmartIMSService.CheckCoverActivateDate
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckCoverActivateDate")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As DateTime = loc_message.ReadDateTime("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckCoverExpiryDate"
		Public Overridable Function CheckCoverExpiryDate() As DateTime Implements ISmartIMSService.CheckCoverExpiryDate
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckCoverExpiryDate")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As DateTime = loc_message.ReadDateTime("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckCoverDaysToExpire"
		''' <summary>
		''' The day count is computed on the server and returned as an Int32; nothing is derived on
		''' the client from the expiry date.
		''' </summary>
		Public Overridable Function CheckCoverDaysToExpire() As Integer Implements ISmartIMSService.CheckCoverDaysToExpire
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckCoverDaysToExpire")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As Integer = loc_message.ReadInt32("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckCoverYearVersion"
		''' <summary>
		''' Int32 result.
		''' </summary>
		Public Overridable Function CheckCoverYearVersion() As Integer Implements ISmartIMSService.CheckCoverYearVersion
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckCoverYearVersion")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As Integer = loc_message.ReadInt32("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckServiceProviderName"
		''' <summary>
		''' The service provider calls from here to CheckServiceProviderWebSite each return one ANSI
		''' string, each in a separate request.
		''' </summary>
		Public Overridable Function CheckServiceProviderName() As String Implements ISmartIMSService.CheckServiceProviderName
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckServiceProviderName")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As String = loc_message.ReadAnsiString("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckServiceProviderContactPerson"
		Public Overridable Function CheckServiceProviderContactPerson() As String Implements ISmartIMSService.CheckServiceProviderContactPerson
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckServiceProviderContactPerson")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As String = loc_message.ReadAnsiString("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckServiceProviderTelephone"
		Public Overridable Function CheckServiceProviderTelephone() As String Implements ISmartIMSService.CheckServiceProviderTelephone
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckServiceProviderTelephone")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As String = loc_message.ReadAnsiString("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckServiceProviderFax"
		Public Overridable Function CheckServiceProviderFax() As String Implements ISmartIMSService.CheckServiceProviderFax
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckServiceProviderFax")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As String = loc_message.ReadAnsiString("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckServiceProviderEmail"
		Public Overridable Function CheckServiceProviderEmail() As String Implements ISmartIMSService.CheckServiceProviderEmail
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckServiceProviderEmail")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As String = loc_message.ReadAnsiString("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckServiceProviderWebSite"
		Public Overridable Function CheckServiceProviderWebSite() As String Implements ISmartIMSService.CheckServiceProviderWebSite
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckServiceProviderWebSite")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As String = loc_message.ReadAnsiString("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckEldeNixWebSite"
		''' <summary>
		''' ANSI-string result, read the same way as the provider fields above.
		''' </summary>
		Public Overridable Function CheckEldeNixWebSite() As String Implements ISmartIMSService.CheckEldeNixWebSite
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckEldeNixWebSite")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As String = loc_message.ReadAnsiString("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckCoverDateIsValid"
		''' <summary>
		''' Boolean result computed by the server.
		''' </summary>
		Public Overridable Function CheckCoverDateIsValid() As Boolean Implements ISmartIMSService.CheckCoverDateIsValid
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckCoverDateIsValid")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As Boolean = loc_message.ReadBoolean("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckLicense"
		''' <summary>
		''' Returns an Int32 whose values are defined only by the server; the proxy does not
		''' interpret it.
		''' </summary>
		Public Overridable Function CheckLicense() As Integer Implements ISmartIMSService.CheckLicense
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckLicense")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As Integer = loc_message.ReadInt32("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckLicenseUserCount"
		Public Overridable Function CheckLicenseUserCount() As Integer Implements ISmartIMSService.CheckLicenseUserCount
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckLicenseUserCount")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As Integer = loc_message.ReadInt32("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckLicenseExpiryDate"
		''' <summary>
		''' DateTime result.
		''' </summary>
		Public Overridable Function CheckLicenseExpiryDate() As DateTime Implements ISmartIMSService.CheckLicenseExpiryDate
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckLicenseExpiryDate")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As DateTime = loc_message.ReadDateTime("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " GetSessionUserList"
		''' <summary>
		''' Deserializes a TUserInfo array in one Read, the same way GetFileList does; a reply
		''' without an array becomes Nothing through DirectCast.
		''' </summary>
		Public Overridable Function GetSessionUserList() As TUserInfo() Implements ISmartIMSService.GetSessionUserList
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "GetSessionUserList")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As TUserInfo() = DirectCast(loc_message.Read("Result", GetType(TUserInfo()), RemObjects.SDK.StreamingFormat.Default), TUserInfo())
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " SendRequestForApproval"
		''' <summary>
		''' Sends the transaction ID as a wide string, unlike the ANSI file names, and reads nothing
		''' back; the call still blocks until the server replies.
		''' </summary>
		Public Overridable Sub SendRequestForApproval(aTransactionID As String) Implements ISmartIMSService.SendRequestForApproval
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "SendRequestForApproval")
			loc_message.WriteWideString("aTransactionID", aTransactionID)
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			loc_message.Clear()
		End Sub

		#End Region
		#Region " SendRespondForApproval"
		''' <summary>
		''' Same wire shape as SendRequestForApproval, differing only in the operation name written
		''' into the header.
		''' </summary>
		Public Overridable Sub SendRespondForApproval(aTransactionID As String) Implements ISmartIMSService.SendRespondForApproval
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "SendRespondForApproval")
			loc_message.WriteWideString("aTransactionID", aTransactionID)
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			loc_message.Clear()
		End Sub

		#End Region
		#Region " CustomSQLGetXML"
		''' <summary>
		''' The query and connection string are encoded as in CustomSQLGetData and
		''' CompressDataToFile. The reply is read with ReadXml, so the result arrives as an XmlNode
		''' rather than as text.
		''' </summary>
		Public Overridable Function CustomSQLGetXML(aSQLText As String, aConnectionString As String) As System.Xml.XmlNode Implements ISmartIMSService.CustomSQLGetXML
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CustomSQLGetXML")
			loc_message.WriteUtf8String("aSQLText", aSQLText)
			loc_message.WriteAnsiString("aConnectionString", aConnectionString)
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As System.Xml.XmlNode = loc_message.ReadXml("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CustomSQLGetXMLString"
		''' <summary>
		''' Same request as CustomSQLGetXML, but the reply is read as a wide string, so the caller
		''' gets unparsed text instead of an XmlNode.
		''' </summary>
		Public Overridable Function CustomSQLGetXMLString(aSQLText As String, aConnectionString As String) As String Implements ISmartIMSService.CustomSQLGetXMLString
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CustomSQLGetXMLString")
			loc_message.WriteUtf8String("aSQLText", aSQLText)
			loc_message.WriteAnsiString("aConnectionString", aConnectionString)
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As String = loc_message.ReadWideString("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CustomSQLClientCommand"
		''' <summary>
		''' Same argument layout as the two XML calls; the wide-string result is produced by the
		''' server.
		''' </summary>
		Public Overridable Function CustomSQLClientCommand(aSQLText As String, aConnectionString As String) As String Implements ISmartIMSService.CustomSQLClientCommand
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CustomSQLClientCommand")
			loc_message.WriteUtf8String("aSQLText", aSQLText)
			loc_message.WriteAnsiString("aConnectionString", aConnectionString)
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As String = loc_message.ReadWideString("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckLicenseSTDAccountingUserCount"
		''' <summary>
		''' The per-tier user counts from here through CheckLicenseENTFullUserCount share one shape:
		''' no arguments and one Int32 read back, each in its own round trip.
		''' </summary>
		Public Overridable Function CheckLicenseSTDAccountingUserCount() As Integer Implements ISmartIMSService.CheckLicenseSTDAccountingUserCount
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckLicenseSTDAccountingUserCount")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As Integer = loc_message.ReadInt32("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckLicenseSTDInventoryUserCount"
		Public Overridable Function CheckLicenseSTDInventoryUserCount() As Integer Implements ISmartIMSService.CheckLicenseSTDInventoryUserCount
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckLicenseSTDInventoryUserCount")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As Integer = loc_message.ReadInt32("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckLicenseSTDFullUserCount"
		Public Overridable Function CheckLicenseSTDFullUserCount() As Integer Implements ISmartIMSService.CheckLicenseSTDFullUserCount
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckLicenseSTDFullUserCount")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As Integer = loc_message.ReadInt32("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckLicensePROAccountingUserCount"
		''' <summary>
		''' Int32 result, one request per call like the other tier counts.
		''' </summary>
		Public Overridable Function CheckLicensePROAccountingUserCount() As Integer Implements ISmartIMSService.CheckLicensePROAccountingUserCount
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckLicensePROAccountingUserCount")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As Integer = loc_message.ReadInt32("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckLicensePROInventoryUserCount"
		Public Overridable Function CheckLicensePROInventoryUserCount() As Integer Implements ISmartIMSService.CheckLicensePROInventoryUserCount
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckLicensePROInventoryUserCount")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As Integer = loc_message.ReadInt32("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckLicensePROFullUserCount"
		Public Overridable Function CheckLicensePROFullUserCount() As Integer Implements ISmartIMSService.CheckLicensePROFullUserCount
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckLicensePROFullUserCount")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As Integer = loc_message.ReadInt32("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckLicenseENTAccountingUserCount"
		''' <summary>
		''' Int32 result.
		''' </summary>
		Public Overridable Function CheckLicenseENTAccountingUserCount() As Integer Implements ISmartIMSService.CheckLicenseENTAccountingUserCount
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckLicenseENTAccountingUserCount")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As Integer = loc_message.ReadInt32("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckLicenseENTInventoryUserCount"
		Public Overridable Function CheckLicenseENTInventoryUserCount() As Integer Implements ISmartIMSService.CheckLicenseENTInventoryUserCount
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckLicenseENTInventoryUserCount")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As Integer = loc_message.ReadInt32("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckLicenseENTFullUserCount"
		''' <summary>
		''' Int32 result.
		''' </summary>
		Public Overridable Function CheckLicenseENTFullUserCount() As Integer Implements ISmartIMSService.CheckLicenseENTFullUserCount
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckLicenseENTFullUserCount")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As Integer = loc_message.ReadInt32("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckProductAllow_Stock_Matrix"
		''' <summary>
		''' The three feature flags from here on each come back as a single Boolean per request.
		''' </summary>
		Public Overridable Function CheckProductAllow_Stock_Matrix() As Boolean Implements ISmartIMSService.CheckProductAllow_Stock_Matrix
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckProductAllow_Stock_Matrix")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As Boolean = loc_message.ReadBoolean("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckProductAllow_Serial_Number"
		Public Overridable Function CheckProductAllow_Serial_Number() As Boolean Implements ISmartIMSService.CheckProductAllow_Serial_Number
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckProductAllow_Serial_Number")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As Boolean = loc_message.ReadBoolean("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " CheckProductAllow_Subsidiary_Company"
		''' <summary>
		''' Boolean result.
		''' </summary>
		Public Overridable Function CheckProductAllow_Subsidiary_Company() As Boolean Implements ISmartIMSService.CheckProductAllow_Subsidiary_Company
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "CheckProductAllow_Subsidiary_Company")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As Boolean = loc_message.ReadBoolean("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " BackupDatabase"
		''' <summary>
		''' Only ConnectionName is written. Whatever the caller puts in DatabaseFileName and
		''' ErrorMessage beforehand is never sent; both are overwritten from the reply once the call
		''' returns.
		''' </summary>
		Public Overridable Function BackupDatabase(ConnectionName As String, ByRef DatabaseFileName As String, ByRef ErrorMessage As String) As Boolean Implements ISmartIMSService.BackupDatabase
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "BackupDatabase")
			loc_message.WriteAnsiString("ConnectionName", ConnectionName)
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			' The result and both outputs are read in this order, Result first, then
			' DatabaseFileName, then ErrorMessage. The names and order have to match the fields
			' the server writes into the reply.
			Dim Result As Boolean = loc_message.ReadBoolean("Result")
			DatabaseFileName = loc_message.ReadAnsiString("DatabaseFileName")
			ErrorMessage = loc_message.ReadAnsiString("ErrorMessage")
			' Clear follows the last output read, so both ByRef values are already copied out.
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " DatabaseBackupDirectory"
		''' <summary>
		''' ANSI-string result.
		''' </summary>
		Public Overridable Function DatabaseBackupDirectory() As String Implements ISmartIMSService.DatabaseBackupDirectory
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "DatabaseBackupDirectory")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As String = loc_message.ReadAnsiString("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " DatabaseBackupProgress"
		''' <summary>
		''' Returns an Int32 whose scale is set by the server. Because BackupDatabase blocks its
		''' calling thread until the server replies, any progress polling during a backup has to
		''' come from another thread.
		''' </summary>
		Public Overridable Function DatabaseBackupProgress() As Integer Implements ISmartIMSService.DatabaseBackupProgress
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "DatabaseBackupProgress")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As Integer = loc_message.ReadInt32("Result")
			loc_message.Clear()
			Return Result
		End Function

		#End Region
		#Region " GetGalsaroLicenseInfo"
		''' <summary>
		''' Deserializes a single TGalsaroLicenseInfo structure through the generic Read with the
		''' default streaming format. DirectCast requires that exact type or Nothing.
		''' </summary>
		Public Overridable Function GetGalsaroLicenseInfo() As TGalsaroLicenseInfo Implements ISmartIMSService.GetGalsaroLicenseInfo
			Dim loc_message As RemObjects.SDK.IMessage = __GetMessage()
			loc_message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "GetGalsaroLicenseInfo")
			loc_message.FinalizeMessage()
			__ClientChannel.Dispatch(loc_message)
			Dim Result As TGalsaroLicenseInfo = DirectCast(loc_message.Read("Result", GetType(TGalsaroLicenseInfo), RemObjects.SDK.StreamingFormat.Default), TGalsaroLicenseInfo)
			loc_message.Clear()
			Return Result
		End Function

		#End Region
#End Region
	End Class
End Namespace
