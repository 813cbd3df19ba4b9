' Client side of a remote license and file service, built on the RemObjects SDK. TFileInfo is a
' serializable record of a file's name, size and type name, and TFileInfo_Activator gives the SDK
' a way to create empty instances before filling them from a message. Each
' SmartLicenseService_Proxy method takes a pooled message, writes a request header and its named
' arguments, dispatches it on the client channel, reads "Result" and any ByRef values from the
' same message, and releases it in Finally. CoSmartLicenseService builds a proxy from a message
' and channel, a remote service, a Uri or a URL string, and returns it typed as
' ISmartLicenseService.
Imports System
Imports RemObjects.SDK
Imports RemObjects.SDK.Types
Imports RemObjects.DataAbstract.Server

Namespace SmartIMSLibrary

  ''' <summary>
  ''' File description returned by GetFileList. The RemotableAttribute names TFileInfo_Activator as
  ''' the creator, and each property is Overridable and raises a change notification when set.
  ''' </summary>
  <System.Serializable()> _
  <RemObjects.SDK.RemotableAttribute(ActivatorClass:=GetType(TFileInfo_Activator))> _
  <System.Reflection.Obfuscation(Exclude:=True)> _
  Public Class TFileInfo
        Inherits RemObjects.SDK.Types.ComplexType
    
        Private ___FileName As String
    
        Private ___Size As Integer
    
        Private ___TypeName As String

        <RemObjects.SDK.StreamAsAttribute(CType(2, RemObjects.SDK.StreamingFormat))> _
        Public Overridable Property [FileName]() As String
            Get
                Return ___FileName
            End Get
            Set(ByVal Value As String)
                ___FileName = Value
                ' The name passed to TriggerPropertyChanged is a literal, so renaming the property
                ' without changing this string would notify listeners under the old name.
                TriggerPropertyChanged("FileName")
            End Set
        End Property

        Public Overridable Property [Size]() As Integer
            Get
                Return ___Size
            End Get
            Set(ByVal Value As Integer)
                ___Size = Value
                TriggerPropertyChanged("Size")
            End Set
        End Property

        <RemObjects.SDK.StreamAsAttribute(CType(2, RemObjects.SDK.StreamingFormat))> _
        Public Overridable Property [TypeName]() As String
            Get
                Return ___TypeName
            End Get
            Set(ByVal Value As String)
                ___TypeName = Value
                TriggerPropertyChanged("TypeName")
            End Set
        End Property

        ''' <summary>
        ''' Fields are read in the order FileName, Size, TypeName in both branches, whichever
        ''' ordering mode the serializer uses. This order and the field names must match
        ''' WriteComplex and the server's definition. Values go through the property setters, so
        ''' each field read also raises its change notification.
        ''' </summary>
        Public Overrides Sub ReadComplex(ByVal serializer As RemObjects.SDK.Serializer)
            If serializer.RecordStrictOrder Then
                Me.FileName = serializer.ReadAnsiString("FileName")
                Me.Size = serializer.ReadInt32("Size")
                Me.TypeName = serializer.ReadAnsiString("TypeName")
            Else
                Me.FileName = serializer.ReadAnsiString("FileName")
                Me.Size = serializer.ReadInt32("Size")
                Me.TypeName = serializer.ReadAnsiString("TypeName")
            End If
        End Sub

        ''' <summary>
        ''' Writes the same three named fields in the same order that ReadComplex reads them.
        ''' </summary>
        Public Overrides Sub WriteComplex(ByVal serializer As RemObjects.SDK.Serializer)
            If serializer.RecordStrictOrder Then
                serializer.WriteAnsiString("FileName", Me.FileName)
                serializer.WriteInt32("Size", Me.Size)
                serializer.WriteAnsiString("TypeName", Me.TypeName)
            Else
                serializer.WriteAnsiString("FileName", Me.FileName)
                serializer.WriteInt32("Size", Me.Size)
                serializer.WriteAnsiString("TypeName", Me.TypeName)
            End If
        End Sub
  End Class

  ''' <summary>
  ''' Creates an empty TFileInfo on request, for use by the activation the RemotableAttribute on
  ''' TFileInfo points to; ReadComplex then fills it in.
  ''' </summary>
  <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=False)> _
  Public Class TFileInfo_Activator
        Implements ITypeActivator
    
        Public Function CreateInstance() As Object Implements ITypeActivator.CreateInstance
            Return New TFileInfo()
        End Function
  End Class

  ''' <summary>
  ''' RemObjects SDK client proxy for service SmartLicenseService
  ''' </summary>
  Public Class SmartLicenseService_Proxy
        Inherits RemObjects.DataAbstract.Server.DataAbstractService_Proxy
        Implements ISmartLicenseService


    #Region "Constructors"

    ''' <summary>
    ''' Every constructor passes its arguments unchanged to the DataAbstractService_Proxy base. The
    ''' message and channel forms supply the transport directly, the others build on a remote
    ''' service, Uri or URL string, and the interfaceName overloads pass a name other than the
    ''' default to the base.
    ''' </summary>
    Public Sub New(ByVal message As RemObjects.SDK.IMessage, ByVal clientChannel As RemObjects.SDK.IClientChannel)
      MyBase.New(message, clientChannel)
    End Sub

    Public Sub New(ByVal message As RemObjects.SDK.IMessage, ByVal clientChannel As RemObjects.SDK.IClientChannel, ByVal interfaceName As String)
      MyBase.New(message, clientChannel, interfaceName)
    End Sub

    Public Sub New(ByVal remoteService As RemObjects.SDK.IRemoteService)
      MyBase.New(remoteService)
    End Sub

    Public Sub New(ByVal remoteService As RemObjects.SDK.IRemoteService, ByVal interfaceName As String)
      MyBase.New(remoteService, interfaceName)
    End Sub

		Public Sub New(byVal uri as System.Uri)
			MyBase.New(uri)
		End Sub

    Public Sub New(ByVal url As String)
      MyBase.New(url)
    End Sub
    
    #End Region


    ''' <summary>
    ''' Fixed service name this proxy reports as its interface.
    ''' </summary>
    Public Overrides ReadOnly Property InterfaceName() As String
      Get
        Return "SmartLicenseService"
      End Get
    End Property







    ''' <summary>
    ''' Shows the pattern every call here follows. A message is taken from the base, initialised
    ''' with the library name, the active interface name and the method name, then the arguments are
    ''' written by name. It is finalised and dispatched, and the reply is read from the same message
    ''' object once Dispatch returns. Finally hands the message back through ___ClearMessage, even
    ''' when Dispatch or a read throws.
    ''' </summary>
    Public Overridable Function CustomSQLGetData(ByVal aSQLText As String, ByVal aIncludeSchema As Boolean, ByVal aMaxRecords As Integer) As RemObjects.SDK.Types.Binary Implements ISmartLicenseService.CustomSQLGetData
      Dim __message As RemObjects.SDK.IMessage = Me.___GetMessage()
      Try
        __message.InitializeRequestMessage(Me.clientChannel, "SmartIMSLibrary", Me.ActiveInterfaceName, "CustomSQLGetData")
        ' Each argument's write method has to match the type the server declares for that
        ' parameter. SQL text goes as a UTF-8 string here, while file names and connection strings
        ' elsewhere go as Ansi strings.
        __message.WriteUtf8String("aSQLText", aSQLText)
        __message.WriteBoolean("aIncludeSchema", aIncludeSchema)
        __message.WriteInt32("aMaxRecords", aMaxRecords)
        __message.FinalizeMessage()
        Me.clientChannel.Dispatch(__message)

        ' The Binary result is read through the general Read call with its type, not a typed
        ' reader like ReadInt32.
        Return CType(__message.Read("Result", GetType(RemObjects.SDK.Types.Binary), RemObjects.SDK.StreamingFormat.Default), RemObjects.SDK.Types.Binary)
      Finally
        Me.___ClearMessage(__message)
      End Try
    End Function


    ''' <summary>
    ''' Sends the SQL text, the target file name and a connection string, and returns the server's
    ''' Boolean answer.
    ''' </summary>
    Public Overridable Function CompressDataToFile(ByVal aSQLText As String, ByVal aFileName As String, ByVal aConnectionString As String) As Boolean Implements ISmartLicenseService.CompressDataToFile
      Dim __message As RemObjects.SDK.IMessage = Me.___GetMessage()
      Try
        __message.InitializeRequestMessage(Me.clientChannel, "SmartIMSLibrary", Me.ActiveInterfaceName, "CompressDataToFile")
        __message.WriteUtf8String("aSQLText", aSQLText)
        __message.WriteAnsiString("aFileName", aFileName)
        __message.WriteAnsiString("aConnectionString", aConnectionString)
        __message.FinalizeMessage()
        Me.clientChannel.Dispatch(__message)

        Return __message.ReadBoolean("Result")
      Finally
        Me.___ClearMessage(__message)
      End Try
    End Function


    ''' <summary>
    ''' Same as CompressDataToFile plus aFileSource, which is written between the file name and the
    ''' connection string.
    ''' </summary>
    Public Overridable Function CompressDataToRecord(ByVal aSQLText As String, ByVal aFileName As String, ByVal aFileSource As String, ByVal aConnectionString As String) As Boolean Implements ISmartLicenseService.CompressDataToRecord
      Dim __message As RemObjects.SDK.IMessage = Me.___GetMessage()
      Try
        __message.InitializeRequestMessage(Me.clientChannel, "SmartIMSLibrary", Me.ActiveInterfaceName, "CompressDataToRecord")
        __message.WriteUtf8String("aSQLText", aSQLText)
        __message.WriteAnsiString("aFileName", aFileName)
        __message.WriteAnsiString("aFileSource", aFileSource)
        __message.WriteAnsiString("aConnectionString", aConnectionString)
        __message.FinalizeMessage()
        Me.clientChannel.Dispatch(__message)

        Return __message.ReadBoolean("Result")
      Finally
        Me.___ClearMessage(__message)
      End Try
    End Function


    ''' <summary>
    ''' Sends only the SQL text and returns the Int32 the server replies with.
    ''' </summary>
    Public Overridable Function CustomSQLExecuteCommand(ByVal aSQLText As String) As Integer Implements ISmartLicenseService.CustomSQLExecuteCommand
      Dim __message As RemObjects.SDK.IMessage = Me.___GetMessage()
      Try
        __message.InitializeRequestMessage(Me.clientChannel, "SmartIMSLibrary", Me.ActiveInterfaceName, "CustomSQLExecuteCommand")
        __message.WriteUtf8String("aSQLText", aSQLText)
        __message.FinalizeMessage()
        Me.clientChannel.Dispatch(__message)

        Return __message.ReadInt32("Result")
      Finally
        Me.___ClearMessage(__message)
      End Try
    End Function


    ''' <summary>
    ''' CheckLicense, CheckUserCount and CheckLicenseExpiryDate send no arguments, so the request
    ''' holds only the header. They differ only in how the result is read.
    ''' </summary>
    Public Overridable Function CheckLicense() As Integer Implements ISmartLicenseService.CheckLicense
      Dim __message As RemObjects.SDK.IMessage = Me.___GetMessage()
      Try
        __message.InitializeRequestMessage(Me.clientChannel, "SmartIMSLibrary", Me.ActiveInterfaceName, "CheckLicense")
        __message.FinalizeMessage()
        Me.clientChannel.Dispatch(__message)

        Return __message.ReadInt32("Result")
      Finally
        Me.___ClearMessage(__message)
      End Try
    End Function


    Public Overridable Function CheckUserCount() As Integer Implements ISmartLicenseService.CheckUserCount
      Dim __message As RemObjects.SDK.IMessage = Me.___GetMessage()
      Try
        __message.InitializeRequestMessage(Me.clientChannel, "SmartIMSLibrary", Me.ActiveInterfaceName, "CheckUserCount")
        __message.FinalizeMessage()
        Me.clientChannel.Dispatch(__message)

        Return __message.ReadInt32("Result")
      Finally
        Me.___ClearMessage(__message)
      End Try
    End Function


    ''' <summary>
    ''' The reply is read with ReadDateTime, so the server must return a date-time value.
    ''' </summary>
    Public Overridable Function CheckLicenseExpiryDate() As Date Implements ISmartLicenseService.CheckLicenseExpiryDate
      Dim __message As RemObjects.SDK.IMessage = Me.___GetMessage()
      Try
        __message.InitializeRequestMessage(Me.clientChannel, "SmartIMSLibrary", Me.ActiveInterfaceName, "CheckLicenseExpiryDate")
        __message.FinalizeMessage()
        Me.clientChannel.Dispatch(__message)

        Return __message.ReadDateTime("Result")
      Finally
        Me.___ClearMessage(__message)
      End Try
    End Function


    ''' <summary>
    ''' The reply is read as a TFileInfo array. Each element is created and filled through the
    ''' TFileInfo streaming code above.
    ''' </summary>
    Public Overridable Function GetFileList() As TFileInfo() Implements ISmartLicenseService.GetFileList
      Dim __message As RemObjects.SDK.IMessage = Me.___GetMessage()
      Try
        __message.InitializeRequestMessage(Me.clientChannel, "SmartIMSLibrary", Me.ActiveInterfaceName, "GetFileList")
        __message.FinalizeMessage()
        Me.clientChannel.Dispatch(__message)

        Return CType(__message.Read("Result", GetType(TFileInfo()), RemObjects.SDK.StreamingFormat.Default), TFileInfo())
      Finally
        Me.___ClearMessage(__message)
      End Try
    End Function


    ''' <summary>
    ''' Sends the file name, part number and part size unchanged. The proxy does no offset
    ''' arithmetic, so the server alone decides which bytes a given PartNo and PartSize return.
    ''' </summary>
    Public Overridable Function DownloadFilePart(ByVal FileName As String, ByVal PartNo As Integer, ByVal PartSize As Integer) As RemObjects.SDK.Types.Binary Implements ISmartLicenseService.DownloadFilePart
      Dim __message As RemObjects.SDK.IMessage = Me.___GetMessage()
      Try
        __message.InitializeRequestMessage(Me.clientChannel, "SmartIMSLibrary", Me.ActiveInterfaceName, "DownloadFilePart")
        __message.WriteAnsiString("FileName", FileName)
        __message.WriteInt32("PartNo", PartNo)
        __message.WriteInt32("PartSize", PartSize)
        __message.FinalizeMessage()
        Me.clientChannel.Dispatch(__message)

        Return CType(__message.Read("Result", GetType(RemObjects.SDK.Types.Binary), RemObjects.SDK.StreamingFormat.Default), RemObjects.SDK.Types.Binary)
      Finally
        Me.___ClearMessage(__message)
      End Try
    End Function


    Public Overridable Function DownloadFile(ByVal FileName As String) As RemObjects.SDK.Types.Binary Implements ISmartLicenseService.DownloadFile
      Dim __message As RemObjects.SDK.IMessage = Me.___GetMessage()
      Try
        __message.InitializeRequestMessage(Me.clientChannel, "SmartIMSLibrary", Me.ActiveInterfaceName, "DownloadFile")
        __message.WriteAnsiString("FileName", FileName)
        __message.FinalizeMessage()
        Me.clientChannel.Dispatch(__message)

        Return CType(__message.Read("Result", GetType(RemObjects.SDK.Types.Binary), RemObjects.SDK.StreamingFormat.Default), RemObjects.SDK.Types.Binary)
      Finally
        Me.___ClearMessage(__message)
      End Try
    End Function


    ''' <summary>
    ''' Has no result, so nothing is read after Dispatch.
    ''' </summary>
    Public Overridable Sub RemoveFile(ByVal FileName As String) Implements ISmartLicenseService.RemoveFile
      Dim __message As RemObjects.SDK.IMessage = Me.___GetMessage()
      Try
        __message.InitializeRequestMessage(Me.clientChannel, "SmartIMSLibrary", Me.ActiveInterfaceName, "RemoveFile")
        __message.WriteAnsiString("FileName", FileName)
        __message.FinalizeMessage()
        Me.clientChannel.Dispatch(__message)

'        No return value
      Finally
        Me.___ClearMessage(__message)
      End Try
    End Sub


    ''' <summary>
    ''' The version string is read as a wide string.
    ''' </summary>
    Public Overridable Function GetSystemVersion() As String Implements ISmartLicenseService.GetSystemVersion
      Dim __message As RemObjects.SDK.IMessage = Me.___GetMessage()
      Try
        __message.InitializeRequestMessage(Me.clientChannel, "SmartIMSLibrary", Me.ActiveInterfaceName, "GetSystemVersion")
        __message.FinalizeMessage()
        Me.clientChannel.Dispatch(__message)

        Return __message.ReadWideString("Result")
      Finally
        Me.___ClearMessage(__message)
      End Try
    End Function


    ''' <summary>
    ''' FileNameToDownload is ByRef but only received: its incoming value is never written to the
    ''' request. If an exception occurs before the second read, the caller's variable keeps its old
    ''' value.
    ''' </summary>
    Public Overridable Function LicenseFileEncrypt(ByVal SerialKey As String, ByRef FileNameToDownload As String) As Boolean Implements ISmartLicenseService.LicenseFileEncrypt
      Dim __message As RemObjects.SDK.IMessage = Me.___GetMessage()
      Try
        __message.InitializeRequestMessage(Me.clientChannel, "SmartIMSLibrary", Me.ActiveInterfaceName, "LicenseFileEncrypt")
        __message.WriteWideString("SerialKey", SerialKey)
        __message.FinalizeMessage()
        Me.clientChannel.Dispatch(__message)

        ' Result is read before FileNameToDownload, the order the reply carries them in.
        Dim ___Result As Boolean = __message.ReadBoolean("Result")

        FileNameToDownload = __message.ReadWideString("FileNameToDownload")

        Return ___Result
      Finally
        Me.___ClearMessage(__message)
      End Try
    End Function

  End Class

  ''' <summary>
  ''' RemObjects SDK class factory for service SmartLicenseService
  ''' </summary>
  Public Class CoSmartLicenseService

    ''' <summary>
    ''' Each Create overload wraps the matching proxy constructor and hides the concrete type behind
    ''' ISmartLicenseService. No overload takes an interface name.
    ''' </summary>
    Public Shared Function Create(ByVal message As RemObjects.SDK.IMessage, ByVal clientChannel As RemObjects.SDK.IClientChannel) As ISmartLicenseService
      Return New SmartLicenseService_Proxy(message, clientChannel)
    End Function

    Public Shared Function Create(ByVal remoteService As RemObjects.SDK.IRemoteService) As ISmartLicenseService
      Return New SmartLicenseService_Proxy(remoteService)
    End Function

    Public Shared Function Create(ByVal uri as System.Uri) As ISmartLicenseService
      Return New SmartLicenseService_Proxy(uri)
		End Function

    Public Shared Function Create(ByVal url As String) As ISmartLicenseService
      Return New SmartLicenseService_Proxy(url)
    End Function

  End Class
End Namespace
