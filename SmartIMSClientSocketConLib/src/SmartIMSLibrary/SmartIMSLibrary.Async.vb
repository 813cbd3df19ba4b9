' Calls the remote "SmartIMSService" interface asynchronously over the RemObjects SDK message and
' channel model. Each operation is split into a Begin method and an End method. Begin takes a
' request message from the base class, fills in the header and the named arguments, finalizes it
' and passes it to the client channel's AsyncDispatch. End casts the returned IAsyncResult back to
' IClientAsyncResult to reach the reply message, reads "Result" and any output values where the
' operation has them, then clears the message. The proxy keeps no per-call fields, because the
' message travels inside the async result, so every End call must receive the IAsyncResult that
' its own Begin returned.
Imports System.Xml
Imports RemObjects.SDK
Imports RemObjects.SDK.Types
Imports RemObjects.DataAbstract.Server
Namespace SmartIMSLibrary
    ''' <summary>
    ''' Adds the SmartIMSService operations on top of DataAbstractService_AsyncProxy, whose channel,
    ''' message supply and interface-name handling every method here depends on. Implementing
    ''' ISmartIMSService_Async lets callers hold the interface instead of this class. Every member
    ''' is Overridable, so a subclass can wrap a Begin/End pair, but the two halves must still agree
    ''' on the message shape.
    ''' </summary>
    Public Class SmartIMSService_AsyncProxy
Inherits DataAbstractService_AsyncProxy
Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async

#Region "Constructors"

    ''' <summary>
    ''' Hands a message and a channel straight to the base. The channel becomes __ClientChannel,
    ''' which every Begin method dispatches on, and the base uses the message to supply requests
    ''' through __GetMessage.
    ''' </summary>
    Public Sub New(ByVal aMessage As RemObjects.SDK.IMessage, ByVal aClientChannel As RemObjects.SDK.IClientChannel)
        ' Nothing else is initialised here, so the proxy is usable as soon as the base has stored
        ' the two objects.
        MyBase.New(aMessage, aClientChannel)
    End Sub

    ''' <summary>
    ''' Same as the two-argument form, plus a name that __GetActiveInterfaceName can report instead
    ''' of the one __GetInterfaceName returns. This lets every request below reach a service
    ''' published under another name without any change to the methods.
    ''' </summary>
    Public Sub New(ByVal aMessage As RemObjects.SDK.IMessage, ByVal aClientChannel As RemObjects.SDK.IClientChannel, ByVal aOverrideInterfaceName As String)
        MyBase.New(aMessage, aClientChannel, aOverrideInterfaceName)
    End Sub

    ''' <summary>
    ''' Takes its message and channel from an existing IRemoteService, so this proxy sends over the
    ''' same channel that the remote-service object was configured with.
    ''' </summary>
    Public Sub New(ByVal aRemoteService As RemObjects.SDK.IRemoteService)
        MyBase.New(aRemoteService)
    End Sub

    ''' <summary>
    ''' Remote-service form with an interface-name override. The name takes effect as described for
    ''' the three-argument constructor.
    ''' </summary>
    Public Sub New(ByVal aRemoteService As RemObjects.SDK.IRemoteService, ByVal aOverrideInterfaceName As String)
        MyBase.New(aRemoteService, aOverrideInterfaceName)
    End Sub

#End Region

    ''' <summary>
    ''' Gives the default interface name. The Begin methods never call this directly; they call
    ''' __GetActiveInterfaceName, which falls back to this value when no override name was passed
    ''' in. It must match the service name the server registers, or every request is addressed to a
    ''' service the server does not know.
    ''' </summary>
    Protected Overrides Function __GetInterfaceName() As String
        Return "SmartIMSService"
    End Function

#Region "Service Implementation"
    ''' <summary>
    ''' Starts a remote CustomSQLGetData call and returns as soon as the request is dispatched;
    ''' EndCustomSQLGetData reads the reply later. The arguments are written by name in a fixed
    ''' order: text, schema flag, record limit. Renaming or reordering them changes the wire
    ''' contract with the server. __Callback fires when the call completes, and __UserData travels
    ''' with the async result for the caller's own use.
    ''' </summary>
    Public Overridable Function BeginCustomSQLGetData(ByVal aSQLText As String, ByVal aIncludeSchema As Boolean, ByVal aMaxRecords As Integer, ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCustomSQLGetData
        ' The request message comes from the base class. The End side later reaches the same
        ' message through the async result, not through any field of this proxy.
        Dim __Message As IMessage = __GetMessage()
        ' The header names the library, the active interface and the operation. The literal
        ' "CustomSQLGetData", not the .NET method name, selects the remote method, so it must
        ' match the server's name exactly.
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CustomSQLGetData")
        ' SQL text is always written as UTF-8 in this class, while file names and connection
        ' strings are written as ANSI. The encoding of each argument is part of the contract and
        ' has to stay as the server declares it.
        __Message.WriteUtf8String("aSQLText", aSQLText)
        __Message.WriteBoolean("aIncludeSchema", aIncludeSchema)
        ' Example: aIncludeSchema True with aMaxRecords 50 puts the Boolean True and then the
        ' Int32 50 after the SQL text. No range check happens here, so 0 or negative limits reach
        ' the server unchanged.
        __Message.WriteInt32("aMaxRecords", aMaxRecords)
        ' Closes the request body. It stays after the last Write and before dispatch in every
        ' Begin method.
        __Message.FinalizeMessage()

        ' Sends without waiting for the reply. The returned IAsyncResult carries the message that
        ' the matching End method reads.
        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Pairs with BeginCustomSQLGetData. Only the IAsyncResult returned by that call carries the
    ''' reply message; an IAsyncResult of another kind fails the CType on the next line.
    ''' </summary>
    Public Overridable Function EndCustomSQLGetData(ByVal __AsyncResult As System.IAsyncResult) As RemObjects.SDK.Types.Binary Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCustomSQLGetData
        ' The cast to IClientAsyncResult recovers the message holding the server's reply. It is
        ' the only link between the Begin and End halves.
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        ' Binary is not a primitive, so it is read through the general Read with its type and the
        ' default streaming format rather than through a typed reader such as ReadInt32.
        Dim Result As RemObjects.SDK.Types.Binary = CType(__Message.Read("Result", GetType(RemObjects.SDK.Types.Binary), RemObjects.SDK.StreamingFormat.Default), RemObjects.SDK.Types.Binary)
        ' Runs only after every value has been taken out. Placing Clear above the Read would leave
        ' nothing to read.
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends CompressDataToFile with the SQL text, a target file name and a connection string, in
    ''' that order. Only the SQL text goes as UTF-8; the other two are ANSI.
    ''' </summary>
    Public Overridable Function BeginCompressDataToFile(ByVal aSQLText As String, ByVal aFileName As String, ByVal aConnectionString As String, ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCompressDataToFile
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CompressDataToFile")
        __Message.WriteUtf8String("aSQLText", aSQLText)
        ' aFileName and aConnectionString are both plain strings, so a swapped pair at a call site
        ' would pass unnoticed here and simply be sent under the wrong names.
        __Message.WriteAnsiString("aFileName", aFileName)
        __Message.WriteAnsiString("aConnectionString", aConnectionString)
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads the single Boolean the server returns. The proxy gives True or False no further
    ''' meaning and does not look at any file itself.
    ''' </summary>
    Public Overridable Function EndCompressDataToFile(ByVal __AsyncResult As System.IAsyncResult) As Boolean Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCompressDataToFile
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Boolean = __Message.ReadBoolean("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Works like BeginCompressDataToFile but has an extra aFileSource argument between the file
    ''' name and the connection string. Four fields go out: the SQL text as UTF-8 and the other
    ''' three as ANSI.
    ''' </summary>
    Public Overridable Function BeginCompressDataToRecord(ByVal aSQLText As String, ByVal aFileName As String, ByVal aFileSource As String, ByVal aConnectionString As String, ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCompressDataToRecord
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CompressDataToRecord")
        __Message.WriteUtf8String("aSQLText", aSQLText)
        __Message.WriteAnsiString("aFileName", aFileName)
        ' Must stay in third place. The server reads the fields under these names, and a
        ' reordering would also change the order in which the body is written.
        __Message.WriteAnsiString("aFileSource", aFileSource)
        __Message.WriteAnsiString("aConnectionString", aConnectionString)
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Returns the Boolean outcome of CompressDataToRecord, read under the name "Result" like every
    ''' single-valued reply in this class.
    ''' </summary>
    Public Overridable Function EndCompressDataToRecord(ByVal __AsyncResult As System.IAsyncResult) As Boolean Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCompressDataToRecord
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Boolean = __Message.ReadBoolean("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends only the SQL text, as UTF-8. Unlike BeginCustomSQLClientCommand, no connection string
    ''' is sent, so the client names no connection for this command.
    ''' </summary>
    Public Overridable Function BeginCustomSQLExecuteCommand(ByVal aSQLText As String, ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCustomSQLExecuteCommand
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CustomSQLExecuteCommand")
        __Message.WriteUtf8String("aSQLText", aSQLText)
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Returns the Int32 the server puts in Result. Integer is a value type, so the caller gets a
    ''' number rather than Nothing, and the proxy does not interpret it.
    ''' </summary>
    Public Overridable Function EndCustomSQLExecuteCommand(ByVal __AsyncResult As System.IAsyncResult) As Integer Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCustomSQLExecuteCommand
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Integer = __Message.ReadInt32("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a parameterless request: nothing is written between InitializeRequestMessage and
    ''' FinalizeMessage, so the message carries only the header. The many Check methods below repeat
    ''' this three-step shape.
    ''' </summary>
    Public Overridable Function BeginGetFileList(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginGetFileList
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "GetFileList")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' The reply is an array of TFileInfo, deserialized through Read with the array type. The
    ''' client-side TFileInfo definition has to match the structure the server streams.
    ''' </summary>
    Public Overridable Function EndGetFileList(ByVal __AsyncResult As System.IAsyncResult) As TFileInfo() Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndGetFileList
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        ' The CType only narrows the Object that Read returns; the array itself is whatever Read
        ' produced.
        Dim Result As TFileInfo() = CType(__Message.Read("Result", GetType(TFileInfo()), RemObjects.SDK.StreamingFormat.Default), TFileInfo())
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Asks for one part of a file by number and size. FileName goes as ANSI, then PartNo and
    ''' PartSize as Int32 values.
    ''' </summary>
    Public Overridable Function BeginDownloadFilePart(ByVal FileName As String, ByVal PartNo As Integer, ByVal PartSize As Integer, ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginDownloadFilePart
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "DownloadFilePart")
        __Message.WriteAnsiString("FileName", FileName)
        __Message.WriteInt32("PartNo", PartNo)
        ' Example: PartNo 2 with PartSize 65536 writes the name, then 2, then 65536. The proxy
        ' does no offset arithmetic itself and checks neither value.
        __Message.WriteInt32("PartSize", PartSize)
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Each part arrives as its own Binary, read exactly as in EndDownloadFile.
    ''' </summary>
    Public Overridable Function EndDownloadFilePart(ByVal __AsyncResult As System.IAsyncResult) As RemObjects.SDK.Types.Binary Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndDownloadFilePart
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As RemObjects.SDK.Types.Binary = CType(__Message.Read("Result", GetType(RemObjects.SDK.Types.Binary), RemObjects.SDK.StreamingFormat.Default), RemObjects.SDK.Types.Binary)
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends only the ANSI FileName. The reply is a single Binary instead of one per part as with
    ''' BeginDownloadFilePart.
    ''' </summary>
    Public Overridable Function BeginDownloadFile(ByVal FileName As String, ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginDownloadFile
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "DownloadFile")
        __Message.WriteAnsiString("FileName", FileName)
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Has the same read-then-clear shape as EndDownloadFilePart. The returned Binary is the only
    ''' copy the caller receives, since the message is emptied before returning.
    ''' </summary>
    Public Overridable Function EndDownloadFile(ByVal __AsyncResult As System.IAsyncResult) As RemObjects.SDK.Types.Binary Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndDownloadFile
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As RemObjects.SDK.Types.Binary = CType(__Message.Read("Result", GetType(RemObjects.SDK.Types.Binary), RemObjects.SDK.StreamingFormat.Default), RemObjects.SDK.Types.Binary)
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends only the ANSI file name, and the reply defines no result value.
    ''' </summary>
    Public Overridable Function BeginRemoveFile(ByVal FileName As String, ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginRemoveFile
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "RemoveFile")
        __Message.WriteAnsiString("FileName", FileName)
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Has no Result to read, yet it still takes the message from the async result and clears it.
    ''' Each BeginRemoveFile is paired with this call just like the value-returning End methods.
    ''' </summary>
    Public Overridable Sub EndRemoveFile(ByVal __AsyncResult As System.IAsyncResult) Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndRemoveFile
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message

        __Message.Clear()
    End Sub
    ''' <summary>
    ''' Sends a header-only request for GetSystemVersion.
    ''' </summary>
    Public Overridable Function BeginGetSystemVersion(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginGetSystemVersion
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "GetSystemVersion")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads a wide string, while most other string replies in this class use ReadAnsiString. The
    ''' reader has to match the type the server declares for this reply.
    ''' </summary>
    Public Overridable Function EndGetSystemVersion(ByVal __AsyncResult As System.IAsyncResult) As String Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndGetSystemVersion
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As String = __Message.ReadWideString("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request. Every licence, cover and provider check from here through
    ''' BeginCheckLicenseExpiryDate takes no arguments, so only the operation literal distinguishes
    ''' them on the wire.
    ''' </summary>
    Public Overridable Function BeginCheckProductIsActivate(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckProductIsActivate
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckProductIsActivate")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' ReadBoolean yields True or False only, so this End never hands back a missing value.
    ''' </summary>
    Public Overridable Function EndCheckProductIsActivate(ByVal __AsyncResult As System.IAsyncResult) As Boolean Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckProductIsActivate
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Boolean = __Message.ReadBoolean("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' The operation literal is long and must match the server character for character. Renaming
    ''' the .NET method leaves the wire unchanged; editing this string does not.
    ''' </summary>
    Public Overridable Function BeginCheckProductRegisteredToCompanyName(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckProductRegisteredToCompanyName
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckProductRegisteredToCompanyName")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads one ANSI string under "Result", then clears the message.
    ''' </summary>
    Public Overridable Function EndCheckProductRegisteredToCompanyName(ByVal __AsyncResult As System.IAsyncResult) As String Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckProductRegisteredToCompanyName
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As String = __Message.ReadAnsiString("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends under the literal "CheckProductRegisteredToCompanyROC" exactly as written.
    ''' </summary>
    Public Overridable Function BeginCheckProductRegisteredToCompanyROC(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckProductRegisteredToCompanyROC
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckProductRegisteredToCompanyROC")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Uses the same read as EndCheckProductRegisteredToCompanyName, but it is a separate round
    ''' trip; fetching both needs two Begin/End pairs.
    ''' </summary>
    Public Overridable Function EndCheckProductRegisteredToCompanyROC(ByVal __AsyncResult As System.IAsyncResult) As String Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckProductRegisteredToCompanyROC
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As String = __Message.ReadAnsiString("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request.
    ''' </summary>
    Public Overridable Function BeginCheckProductSerialKey(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckProductSerialKey
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckProductSerialKey")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Returns the serial key as an ANSI string, read before Clear empties the reply.
    ''' </summary>
    Public Overridable Function EndCheckProductSerialKey(ByVal __AsyncResult As System.IAsyncResult) As String Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckProductSerialKey
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As String = __Message.ReadAnsiString("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request whose reply is a date.
    ''' </summary>
    Public Overridable Function BeginCheckProductActivationDate(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckProductActivationDate
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckProductActivationDate")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' ReadDateTime fills a .NET Date, which is a value type and is never a null reference. In VB,
    ''' comparing it with Nothing tests it against Date.MinValue.
    ''' </summary>
    Public Overridable Function EndCheckProductActivationDate(ByVal __AsyncResult As System.IAsyncResult) As Date Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckProductActivationDate
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Date = __Message.ReadDateTime("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request for the expiry date.
    ''' </summary>
    Public Overridable Function BeginCheckProductExpiryDate(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckProductExpiryDate
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckProductExpiryDate")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads a Date exactly as in EndCheckProductActivationDate.
    ''' </summary>
    Public Overridable Function EndCheckProductExpiryDate(ByVal __AsyncResult As System.IAsyncResult) As Date Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckProductExpiryDate
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Date = __Message.ReadDateTime("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request for the expired flag.
    ''' </summary>
    Public Overridable Function BeginCheckProductIsExpired(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckProductIsExpired
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckProductIsExpired")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Is a separate Boolean from EndCheckProductExpiryDate. The proxy derives neither answer from
    ''' the other, and each is its own round trip.
    ''' </summary>
    Public Overridable Function EndCheckProductIsExpired(ByVal __AsyncResult As System.IAsyncResult) As Boolean Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckProductIsExpired
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Boolean = __Message.ReadBoolean("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request.
    ''' </summary>
    Public Overridable Function BeginCheckProductLicenseType(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckProductLicenseType
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckProductLicenseType")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Returns the licence type as an ANSI string, passed back without any mapping or validation.
    ''' </summary>
    Public Overridable Function EndCheckProductLicenseType(ByVal __AsyncResult As System.IAsyncResult) As String Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckProductLicenseType
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As String = __Message.ReadAnsiString("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request.
    ''' </summary>
    Public Overridable Function BeginCheckProductCountryName(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckProductCountryName
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckProductCountryName")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads an ANSI string under "Result" and returns it as is.
    ''' </summary>
    Public Overridable Function EndCheckProductCountryName(ByVal __AsyncResult As System.IAsyncResult) As String Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckProductCountryName
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As String = __Message.ReadAnsiString("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request whose reply is an Int32.
    ''' </summary>
    Public Overridable Function BeginCheckProductLicenseUserCount(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckProductLicenseUserCount
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckProductLicenseUserCount")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Returns the Int32 count. It is a different operation from EndCheckLicenseUserCount even
    ''' though both return an Integer.
    ''' </summary>
    Public Overridable Function EndCheckProductLicenseUserCount(ByVal __AsyncResult As System.IAsyncResult) As Integer Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckProductLicenseUserCount
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Integer = __Message.ReadInt32("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Each feature flag, this one and the Allow_ methods further down, is a separate request.
    ''' Checking several flags takes several round trips, and these can be started together because
    ''' each Begin returns before its reply arrives.
    ''' </summary>
    Public Overridable Function BeginCheckProductAllow_Business_Intelligence(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckProductAllow_Business_Intelligence
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckProductAllow_Business_Intelligence")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads one Boolean and clears the message.
    ''' </summary>
    Public Overridable Function EndCheckProductAllow_Business_Intelligence(ByVal __AsyncResult As System.IAsyncResult) As Boolean Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckProductAllow_Business_Intelligence
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Boolean = __Message.ReadBoolean("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only feature-flag request.
    ''' </summary>
    Public Overridable Function BeginCheckProductAllow_Promotion(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckProductAllow_Promotion
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckProductAllow_Promotion")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Uses the same Boolean read as the other Allow_ checks.
    ''' </summary>
    Public Overridable Function EndCheckProductAllow_Promotion(ByVal __AsyncResult As System.IAsyncResult) As Boolean Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckProductAllow_Promotion
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Boolean = __Message.ReadBoolean("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request.
    ''' </summary>
    Public Overridable Function BeginCheckProductIsBlock(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckProductIsBlock
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckProductIsBlock")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Returns a Boolean. It is fetched separately from the block date and message, which come from
    ''' their own operations.
    ''' </summary>
    Public Overridable Function EndCheckProductIsBlock(ByVal __AsyncResult As System.IAsyncResult) As Boolean Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckProductIsBlock
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Boolean = __Message.ReadBoolean("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request whose reply is a date.
    ''' </summary>
    Public Overridable Function BeginCheckProductBlockFromDate(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckProductBlockFromDate
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckProductBlockFromDate")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads a Date and never Nothing, exactly as in the other date replies.
    ''' </summary>
    Public Overridable Function EndCheckProductBlockFromDate(ByVal __AsyncResult As System.IAsyncResult) As Date Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckProductBlockFromDate
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Date = __Message.ReadDateTime("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request.
    ''' </summary>
    Public Overridable Function BeginCheckProductBlockMessage(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckProductBlockMessage
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckProductBlockMessage")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Returns the block message as an ANSI string, unchanged.
    ''' </summary>
    Public Overridable Function EndCheckProductBlockMessage(ByVal __AsyncResult As System.IAsyncResult) As String Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckProductBlockMessage
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As String = __Message.ReadAnsiString("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request. The Cover checks that follow share this shape and differ only
    ''' in their literal and reply type.
    ''' </summary>
    Public Overridable Function BeginCheckCoverIsSubscribe(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckCoverIsSubscribe
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckCoverIsSubscribe")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads one Boolean and clears the message.
    ''' </summary>
    Public Overridable Function EndCheckCoverIsSubscribe(ByVal __AsyncResult As System.IAsyncResult) As Boolean Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckCoverIsSubscribe
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Boolean = __Message.ReadBoolean("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request.
    ''' </summary>
    Public Overridable Function BeginCheckCoverSerialKey(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckCoverSerialKey
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckCoverSerialKey")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Returns an ANSI string read under "Result".
    ''' </summary>
    Public Overridable Function EndCheckCoverSerialKey(ByVal __AsyncResult As System.IAsyncResult) As String Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckCoverSerialKey
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As String = __Message.ReadAnsiString("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request; note the literal uses "Activate" here, not "Activation" as in
    ''' the product check.
    ''' </summary>
    Public Overridable Function BeginCheckCoverActivateDate(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckCoverActivateDate
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckCoverActivateDate")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads a Date via ReadDateTime.
    ''' </summary>
    Public Overridable Function EndCheckCoverActivateDate(ByVal __AsyncResult As System.IAsyncResult) As Date Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckCoverActivateDate
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Date = __Message.ReadDateTime("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request.
    ''' </summary>
    Public Overridable Function BeginCheckCoverExpiryDate(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckCoverExpiryDate
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckCoverExpiryDate")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads a Date via ReadDateTime, then clears the message.
    ''' </summary>
    Public Overridable Function EndCheckCoverExpiryDate(ByVal __AsyncResult As System.IAsyncResult) As Date Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckCoverExpiryDate
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Date = __Message.ReadDateTime("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request whose reply is an Int32.
    ''' </summary>
    Public Overridable Function BeginCheckCoverDaysToExpire(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckCoverDaysToExpire
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckCoverDaysToExpire")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' The day count is read as sent and is not computed from EndCheckCoverExpiryDate. The two
    ''' values come from separate round trips and can therefore reflect different moments.
    ''' </summary>
    Public Overridable Function EndCheckCoverDaysToExpire(ByVal __AsyncResult As System.IAsyncResult) As Integer Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckCoverDaysToExpire
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Integer = __Message.ReadInt32("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request.
    ''' </summary>
    Public Overridable Function BeginCheckCoverYearVersion(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckCoverYearVersion
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckCoverYearVersion")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Returns the Int32 value from the reply with no range check.
    ''' </summary>
    Public Overridable Function EndCheckCoverYearVersion(ByVal __AsyncResult As System.IAsyncResult) As Integer Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckCoverYearVersion
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Integer = __Message.ReadInt32("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request. The five ServiceProvider checks that follow each fetch one ANSI
    ''' string field in its own round trip.
    ''' </summary>
    Public Overridable Function BeginCheckServiceProviderName(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckServiceProviderName
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckServiceProviderName")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads an ANSI string under "Result".
    ''' </summary>
    Public Overridable Function EndCheckServiceProviderName(ByVal __AsyncResult As System.IAsyncResult) As String Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckServiceProviderName
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As String = __Message.ReadAnsiString("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request.
    ''' </summary>
    Public Overridable Function BeginCheckServiceProviderContactPerson(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckServiceProviderContactPerson
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckServiceProviderContactPerson")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Returns an ANSI string, read before Clear.
    ''' </summary>
    Public Overridable Function EndCheckServiceProviderContactPerson(ByVal __AsyncResult As System.IAsyncResult) As String Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckServiceProviderContactPerson
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As String = __Message.ReadAnsiString("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request.
    ''' </summary>
    Public Overridable Function BeginCheckServiceProviderTelephone(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckServiceProviderTelephone
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckServiceProviderTelephone")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Returns the reply as a String. Nothing here parses it as a number.
    ''' </summary>
    Public Overridable Function EndCheckServiceProviderTelephone(ByVal __AsyncResult As System.IAsyncResult) As String Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckServiceProviderTelephone
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As String = __Message.ReadAnsiString("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request.
    ''' </summary>
    Public Overridable Function BeginCheckServiceProviderFax(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckServiceProviderFax
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckServiceProviderFax")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads an ANSI string and clears the message.
    ''' </summary>
    Public Overridable Function EndCheckServiceProviderFax(ByVal __AsyncResult As System.IAsyncResult) As String Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckServiceProviderFax
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As String = __Message.ReadAnsiString("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request.
    ''' </summary>
    Public Overridable Function BeginCheckServiceProviderEmail(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckServiceProviderEmail
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckServiceProviderEmail")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Returns the text as sent. No format check is made on the client side.
    ''' </summary>
    Public Overridable Function EndCheckServiceProviderEmail(ByVal __AsyncResult As System.IAsyncResult) As String Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckServiceProviderEmail
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As String = __Message.ReadAnsiString("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request.
    ''' </summary>
    Public Overridable Function BeginCheckServiceProviderWebSite(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckServiceProviderWebSite
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckServiceProviderWebSite")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads an ANSI string under "Result".
    ''' </summary>
    Public Overridable Function EndCheckServiceProviderWebSite(ByVal __AsyncResult As System.IAsyncResult) As String Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckServiceProviderWebSite
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As String = __Message.ReadAnsiString("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends under the literal "CheckEldeNixWebSite" exactly as written.
    ''' </summary>
    Public Overridable Function BeginCheckEldeNixWebSite(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckEldeNixWebSite
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckEldeNixWebSite")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads an ANSI string and clears the message.
    ''' </summary>
    Public Overridable Function EndCheckEldeNixWebSite(ByVal __AsyncResult As System.IAsyncResult) As String Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckEldeNixWebSite
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As String = __Message.ReadAnsiString("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request.
    ''' </summary>
    Public Overridable Function BeginCheckCoverDateIsValid(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckCoverDateIsValid
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckCoverDateIsValid")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Returns a Boolean. It is not computed from the cover dates read by the other End methods.
    ''' </summary>
    Public Overridable Function EndCheckCoverDateIsValid(ByVal __AsyncResult As System.IAsyncResult) As Boolean Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckCoverDateIsValid
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Boolean = __Message.ReadBoolean("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request whose reply is an Int32 rather than a Boolean.
    ''' </summary>
    Public Overridable Function BeginCheckLicense(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckLicense
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckLicense")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Returns the Int32 unchanged. The proxy assigns no meaning to particular values.
    ''' </summary>
    Public Overridable Function EndCheckLicense(ByVal __AsyncResult As System.IAsyncResult) As Integer Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckLicense
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Integer = __Message.ReadInt32("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends under "CheckLicenseUserCount", a different literal from
    ''' "CheckProductLicenseUserCount". The two are distinct remote operations and must not be
    ''' merged.
    ''' </summary>
    Public Overridable Function BeginCheckLicenseUserCount(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckLicenseUserCount
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckLicenseUserCount")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads an Int32 under "Result".
    ''' </summary>
    Public Overridable Function EndCheckLicenseUserCount(ByVal __AsyncResult As System.IAsyncResult) As Integer Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckLicenseUserCount
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Integer = __Message.ReadInt32("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request, the last of the parameterless licence checks that began at
    ''' BeginCheckProductIsActivate.
    ''' </summary>
    Public Overridable Function BeginCheckLicenseExpiryDate(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckLicenseExpiryDate
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckLicenseExpiryDate")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads a Date via ReadDateTime.
    ''' </summary>
    Public Overridable Function EndCheckLicenseExpiryDate(ByVal __AsyncResult As System.IAsyncResult) As Date Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckLicenseExpiryDate
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Date = __Message.ReadDateTime("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request whose reply is an array of TUserInfo.
    ''' </summary>
    Public Overridable Function BeginGetSessionUserList(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginGetSessionUserList
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "GetSessionUserList")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Uses the general Read with the array type, as in EndGetFileList. The client's TUserInfo
    ''' definition must match the structure the server streams.
    ''' </summary>
    Public Overridable Function EndGetSessionUserList(ByVal __AsyncResult As System.IAsyncResult) As TUserInfo() Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndGetSessionUserList
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As TUserInfo() = CType(__Message.Read("Result", GetType(TUserInfo()), RemObjects.SDK.StreamingFormat.Default), TUserInfo())
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' aTransactionID is written with WriteWideString. This operation and
    ''' BeginSendRespondForApproval are the only places in the class that send a wide-string
    ''' argument.
    ''' </summary>
    Public Overridable Function BeginSendRequestForApproval(ByVal aTransactionID As String, ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginSendRequestForApproval
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "SendRequestForApproval")
        __Message.WriteWideString("aTransactionID", aTransactionID)
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' The reply carries no value. Calling End still clears the message, as with EndRemoveFile.
    ''' </summary>
    Public Overridable Sub EndSendRequestForApproval(ByVal __AsyncResult As System.IAsyncResult) Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndSendRequestForApproval
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message

        __Message.Clear()
    End Sub
    ''' <summary>
    ''' Has the same argument shape as BeginSendRequestForApproval and differs only in the operation
    ''' literal.
    ''' </summary>
    Public Overridable Function BeginSendRespondForApproval(ByVal aTransactionID As String, ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginSendRespondForApproval
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "SendRespondForApproval")
        __Message.WriteWideString("aTransactionID", aTransactionID)
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Has no result; it only clears the reply message.
    ''' </summary>
    Public Overridable Sub EndSendRespondForApproval(ByVal __AsyncResult As System.IAsyncResult) Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndSendRespondForApproval
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message

        __Message.Clear()
    End Sub
    ''' <summary>
    ''' CustomSQLGetXML, CustomSQLGetXMLString and CustomSQLClientCommand all send the SQL as UTF-8
    ''' followed by the connection string as ANSI. They differ only in the operation literal and in
    ''' how the reply is read.
    ''' </summary>
    Public Overridable Function BeginCustomSQLGetXML(ByVal aSQLText As String, ByVal aConnectionString As String, ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCustomSQLGetXML
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CustomSQLGetXML")
        __Message.WriteUtf8String("aSQLText", aSQLText)
        __Message.WriteAnsiString("aConnectionString", aConnectionString)
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' ReadXml returns the reply as an XmlNode, which is why System.Xml is imported. The sibling
    ''' EndCustomSQLGetXMLString reads a wide string instead.
    ''' </summary>
    Public Overridable Function EndCustomSQLGetXML(ByVal __AsyncResult As System.IAsyncResult) As System.Xml.XmlNode Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCustomSQLGetXML
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As System.Xml.XmlNode = __Message.ReadXml("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Has the same two arguments in the same order as BeginCustomSQLGetXML.
    ''' </summary>
    Public Overridable Function BeginCustomSQLGetXMLString(ByVal aSQLText As String, ByVal aConnectionString As String, ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCustomSQLGetXMLString
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CustomSQLGetXMLString")
        __Message.WriteUtf8String("aSQLText", aSQLText)
        __Message.WriteAnsiString("aConnectionString", aConnectionString)
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Returns text through ReadWideString rather than an XmlNode, so any parsing is left to the
    ''' caller.
    ''' </summary>
    Public Overridable Function EndCustomSQLGetXMLString(ByVal __AsyncResult As System.IAsyncResult) As String Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCustomSQLGetXMLString
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As String = __Message.ReadWideString("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Has the same argument pair again. Here the connection string is sent, unlike
    ''' BeginCustomSQLExecuteCommand.
    ''' </summary>
    Public Overridable Function BeginCustomSQLClientCommand(ByVal aSQLText As String, ByVal aConnectionString As String, ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCustomSQLClientCommand
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CustomSQLClientCommand")
        __Message.WriteUtf8String("aSQLText", aSQLText)
        __Message.WriteAnsiString("aConnectionString", aConnectionString)
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads a wide string, whereas EndCustomSQLExecuteCommand returns an Int32.
    ''' </summary>
    Public Overridable Function EndCustomSQLClientCommand(ByVal __AsyncResult As System.IAsyncResult) As String Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCustomSQLClientCommand
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As String = __Message.ReadWideString("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' The first of nine parameterless Int32 queries, one for each pairing of the STD, PRO and ENT
    ''' prefixes with Accounting, Inventory and Full. All nine share this shape and differ only in
    ''' the operation literal.
    ''' </summary>
    Public Overridable Function BeginCheckLicenseSTDAccountingUserCount(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckLicenseSTDAccountingUserCount
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckLicenseSTDAccountingUserCount")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads the Int32 count and clears the message.
    ''' </summary>
    Public Overridable Function EndCheckLicenseSTDAccountingUserCount(ByVal __AsyncResult As System.IAsyncResult) As Integer Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckLicenseSTDAccountingUserCount
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Integer = __Message.ReadInt32("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request.
    ''' </summary>
    Public Overridable Function BeginCheckLicenseSTDInventoryUserCount(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckLicenseSTDInventoryUserCount
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckLicenseSTDInventoryUserCount")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads an Int32 under "Result".
    ''' </summary>
    Public Overridable Function EndCheckLicenseSTDInventoryUserCount(ByVal __AsyncResult As System.IAsyncResult) As Integer Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckLicenseSTDInventoryUserCount
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Integer = __Message.ReadInt32("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request.
    ''' </summary>
    Public Overridable Function BeginCheckLicenseSTDFullUserCount(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckLicenseSTDFullUserCount
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckLicenseSTDFullUserCount")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads an Int32 and clears the message.
    ''' </summary>
    Public Overridable Function EndCheckLicenseSTDFullUserCount(ByVal __AsyncResult As System.IAsyncResult) As Integer Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckLicenseSTDFullUserCount
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Integer = __Message.ReadInt32("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request, the first of the PRO group.
    ''' </summary>
    Public Overridable Function BeginCheckLicensePROAccountingUserCount(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckLicensePROAccountingUserCount
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckLicensePROAccountingUserCount")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads an Int32 under "Result".
    ''' </summary>
    Public Overridable Function EndCheckLicensePROAccountingUserCount(ByVal __AsyncResult As System.IAsyncResult) As Integer Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckLicensePROAccountingUserCount
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Integer = __Message.ReadInt32("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request.
    ''' </summary>
    Public Overridable Function BeginCheckLicensePROInventoryUserCount(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckLicensePROInventoryUserCount
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckLicensePROInventoryUserCount")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads an Int32 and clears the message.
    ''' </summary>
    Public Overridable Function EndCheckLicensePROInventoryUserCount(ByVal __AsyncResult As System.IAsyncResult) As Integer Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckLicensePROInventoryUserCount
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Integer = __Message.ReadInt32("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request.
    ''' </summary>
    Public Overridable Function BeginCheckLicensePROFullUserCount(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckLicensePROFullUserCount
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckLicensePROFullUserCount")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads an Int32 under "Result".
    ''' </summary>
    Public Overridable Function EndCheckLicensePROFullUserCount(ByVal __AsyncResult As System.IAsyncResult) As Integer Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckLicensePROFullUserCount
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Integer = __Message.ReadInt32("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request, the first of the ENT group.
    ''' </summary>
    Public Overridable Function BeginCheckLicenseENTAccountingUserCount(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckLicenseENTAccountingUserCount
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckLicenseENTAccountingUserCount")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads an Int32 and clears the message.
    ''' </summary>
    Public Overridable Function EndCheckLicenseENTAccountingUserCount(ByVal __AsyncResult As System.IAsyncResult) As Integer Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckLicenseENTAccountingUserCount
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Integer = __Message.ReadInt32("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request.
    ''' </summary>
    Public Overridable Function BeginCheckLicenseENTInventoryUserCount(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckLicenseENTInventoryUserCount
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckLicenseENTInventoryUserCount")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads an Int32 under "Result".
    ''' </summary>
    Public Overridable Function EndCheckLicenseENTInventoryUserCount(ByVal __AsyncResult As System.IAsyncResult) As Integer Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckLicenseENTInventoryUserCount
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Integer = __Message.ReadInt32("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request, the last of the nine edition counts.
    ''' </summary>
    Public Overridable Function BeginCheckLicenseENTFullUserCount(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckLicenseENTFullUserCount
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckLicenseENTFullUserCount")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads an Int32 and clears the message.
    ''' </summary>
    Public Overridable Function EndCheckLicenseENTFullUserCount(ByVal __AsyncResult As System.IAsyncResult) As Integer Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckLicenseENTFullUserCount
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Integer = __Message.ReadInt32("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only feature-flag request, like the Allow_ checks above.
    ''' </summary>
    Public Overridable Function BeginCheckProductAllow_Stock_Matrix(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckProductAllow_Stock_Matrix
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckProductAllow_Stock_Matrix")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads one Boolean and clears the message.
    ''' </summary>
    Public Overridable Function EndCheckProductAllow_Stock_Matrix(ByVal __AsyncResult As System.IAsyncResult) As Boolean Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckProductAllow_Stock_Matrix
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Boolean = __Message.ReadBoolean("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only feature-flag request.
    ''' </summary>
    Public Overridable Function BeginCheckProductAllow_Serial_Number(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckProductAllow_Serial_Number
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckProductAllow_Serial_Number")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Returns a Boolean read under "Result".
    ''' </summary>
    Public Overridable Function EndCheckProductAllow_Serial_Number(ByVal __AsyncResult As System.IAsyncResult) As Boolean Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckProductAllow_Serial_Number
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Boolean = __Message.ReadBoolean("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only feature-flag request.
    ''' </summary>
    Public Overridable Function BeginCheckProductAllow_Subsidiary_Company(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginCheckProductAllow_Subsidiary_Company
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "CheckProductAllow_Subsidiary_Company")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads one Boolean and clears the message.
    ''' </summary>
    Public Overridable Function EndCheckProductAllow_Subsidiary_Company(ByVal __AsyncResult As System.IAsyncResult) As Boolean Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndCheckProductAllow_Subsidiary_Company
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Boolean = __Message.ReadBoolean("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' ConnectionName goes as ANSI. The reply holds three values, so the End half takes two ByRef
    ''' parameters besides the async result.
    ''' </summary>
    Public Overridable Function BeginBackupDatabase(ByVal ConnectionName As String, ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginBackupDatabase
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "BackupDatabase")
        __Message.WriteAnsiString("ConnectionName", ConnectionName)
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads Result, then DatabaseFileName, then ErrorMessage, in that order, and assigns both
    ''' ByRef strings without any condition. They are overwritten even when Result is False, so
    ''' earlier contents of the caller's variables do not survive the call.
    ''' </summary>
    Public Overridable Function EndBackupDatabase(ByVal __AsyncResult As System.IAsyncResult, ByRef DatabaseFileName As String, ByRef ErrorMessage As String) As Boolean Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndBackupDatabase
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Boolean = __Message.ReadBoolean("Result")
        ' Both outputs are read before Clear, because the ByRef variables are the only way they
        ' leave this method.
        DatabaseFileName = __Message.ReadAnsiString("DatabaseFileName")
        ErrorMessage = __Message.ReadAnsiString("ErrorMessage")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request.
    ''' </summary>
    Public Overridable Function BeginDatabaseBackupDirectory(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginDatabaseBackupDirectory
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "DatabaseBackupDirectory")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Returns the directory as an ANSI string. The proxy does not check that the path exists on
    ''' the client.
    ''' </summary>
    Public Overridable Function EndDatabaseBackupDirectory(ByVal __AsyncResult As System.IAsyncResult) As String Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndDatabaseBackupDirectory
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As String = __Message.ReadAnsiString("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends a header-only request whose reply is an Int32.
    ''' </summary>
    Public Overridable Function BeginDatabaseBackupProgress(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginDatabaseBackupProgress
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "DatabaseBackupProgress")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' The proxy keeps no progress value between calls. Each End returns only what that one reply
    ''' held, so following progress means issuing this request again.
    ''' </summary>
    Public Overridable Function EndDatabaseBackupProgress(ByVal __AsyncResult As System.IAsyncResult) As Integer Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndDatabaseBackupProgress
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As Integer = __Message.ReadInt32("Result")
        __Message.Clear()
        Return Result
    End Function
    ''' <summary>
    ''' Sends no parameters. The reply is a single TGalsaroLicenseInfo structure.
    ''' </summary>
    Public Overridable Function BeginGetGalsaroLicenseInfo(ByVal __Callback As AsyncCallback, ByVal __UserData As Object) As System.IAsyncResult Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.BeginGetGalsaroLicenseInfo
        ' Follows the same three steps as the other parameterless calls. All handling of the
        ' structured reply happens in EndGetGalsaroLicenseInfo.
        Dim __Message As IMessage = __GetMessage()
        __Message.InitializeRequestMessage(Me.__ClientChannel, "SmartIMSLibrary", Me.__GetActiveInterfaceName(), "GetGalsaroLicenseInfo")
        __Message.FinalizeMessage()

        Return Me.__ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
    End Function
    ''' <summary>
    ''' Reads the structure through the general Read with its full type and the default streaming
    ''' format, as with the Binary and array replies. The client's TGalsaroLicenseInfo definition
    ''' must match what the server streams.
    ''' </summary>
    Public Overridable Function EndGetGalsaroLicenseInfo(ByVal __AsyncResult As System.IAsyncResult) As SmartIMSClientSocketConLib.SmartIMSLibrary.TGalsaroLicenseInfo Implements SmartIMSClientSocketConLib.SmartIMSLibrary.ISmartIMSService_Async.EndGetGalsaroLicenseInfo
        Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
        Dim Result As SmartIMSClientSocketConLib.SmartIMSLibrary.TGalsaroLicenseInfo = CType(__Message.Read("Result", GetType(SmartIMSClientSocketConLib.SmartIMSLibrary.TGalsaroLicenseInfo), RemObjects.SDK.StreamingFormat.Default), SmartIMSClientSocketConLib.SmartIMSLibrary.TGalsaroLicenseInfo)
        ' Runs last, once the structure has been read out, so the returned object no longer
        ' depends on the message.
        __Message.Clear()
        Return Result
    End Function
#End Region

End Class
End Namespace
