Imports RemObjects.SDK
Imports RemObjects.SDK.Types
Imports RemObjects.DataAbstract
Imports System.Data
Imports System.IO
Imports GalleFen.SmartIMSLibrary
Imports RemObjects.DataAbstract.Server

''' <summary>
''' Provides a single shared client for a remote SQL service: one channel, binary message, data
''' streamer and adapter wired together, plus two service proxies built on the same message and
''' channel. Callers reach it through Instance or ResetInstance, and SmartCommand runs its generated
''' scripts through DBExecuteSQL and DBGetTableFromSQL.
''' </summary>
Public Class SmartConnectionLib
    Private Shared FInstance As SmartConnectionLib
    Private FServerURL As String
    Private FServiceName As String

    Private FSmartRemoteService As RemoteService
    ''' <summary>
    ''' This field is Shared, unlike the other parts, so every construction replaces it. That is
    ''' also why ResetInstance retargets it through the class rather than through the instance.
    ''' </summary>
    Private Shared FSmartClientChannel As IpHttpClientChannel
    Private FSmartMessage As BinMessage
    Private FSmartBinDataStreamer As Bin2DataStreamer
    Private FSmartRemoteAdapter As RemoteDataAdapter

    Private FSmartDynamicSQL As ISmartLicenseService
    Private FSmartLoginService As ISmartLicenseMultiDBLoginService
    Private FSmartUserInfo As UserInfo

    Public Property ServerURL() As String
        Get
            Return FServerURL
        End Get
        Set(ByVal value As String)
            FServerURL = value
        End Set
    End Property

    Public Property ServiceName() As String
        Get
            Return FServiceName
        End Get
        Set(ByVal value As String)
            FServiceName = value
        End Set
    End Property

    Public Property SmartLoginService() As ISmartLicenseMultiDBLoginService
        Get
            Return FSmartLoginService
        End Get
        Set(ByVal value As ISmartLicenseMultiDBLoginService)
            FSmartLoginService = value
        End Set
    End Property

    Public Property SmartUserInfo() As UserInfo
        Get
            Return FSmartUserInfo
        End Get
        Set(ByVal value As UserInfo)
            FSmartUserInfo = value
        End Set
    End Property

    Public Property SmartRemoteService() As RemoteService
        Get
            Return FSmartRemoteService
        End Get
        Set(ByVal value As RemoteService)
            FSmartRemoteService = value
        End Set
    End Property
    Public Shared Property SmartClientChannel() As IpHttpClientChannel
        Get
            Return FSmartClientChannel
        End Get
        Set(ByVal value As IpHttpClientChannel)
            FSmartClientChannel = value
        End Set
    End Property
    Public Property SmartBinDataStreamer() As Bin2DataStreamer
        Get
            Return FSmartBinDataStreamer
        End Get
        Set(ByVal value As Bin2DataStreamer)
            FSmartBinDataStreamer = value
        End Set
    End Property
    Public Property SmartMessage() As BinMessage
        Get
            Return FSmartMessage
        End Get
        Set(ByVal value As BinMessage)
            FSmartMessage = value
        End Set
    End Property
    Public Property SmartRemoteDataAdapter() As RemoteDataAdapter
        Get
            Return FSmartRemoteAdapter
        End Get
        Set(ByVal value As RemoteDataAdapter)
            FSmartRemoteAdapter = value
        End Set
    End Property

    Public Property SmartDynamicSQL() As ISmartLicenseService
        Get
            Return FSmartDynamicSQL
        End Get
        Set(ByVal value As ISmartLicenseService)
            FSmartDynamicSQL = value
        End Set
    End Property


    'Protected constructor prevents direct instantiation
    Protected Sub New()

        ' The fields are still Nothing at this point, and VB compares Nothing as equal to
        ' String.Empty, so this constructor always applies both defaults.
        If ServerURL = String.Empty Then ServerURL = "http://licence-server.example:8000/bin" 'Default URL
        If ServiceName = String.Empty Then ServiceName = "SmartLicenseService" 'Default Service Name

        FSmartRemoteService = New RemoteService
        FSmartClientChannel = New IpHttpClientChannel
        FSmartMessage = New BinMessage
        FSmartBinDataStreamer = New Bin2DataStreamer
        FSmartRemoteAdapter = New RemoteDataAdapter

        ' Only this constructor turns on connection pooling and sets the 300 timeout; the other
        ' constructor leaves both at the channel's defaults.
        With FSmartClientChannel
            .TargetUrl = ServerURL

            .UseConnectionPooling = True
            .Timeout = 300
        End With

        With FSmartMessage
            .UseCompression = True
            .EnforceMaxMessageSize = False
        End With

        With FSmartRemoteService
            .ServiceName = ServiceName
            .Channel = FSmartClientChannel
            .Message = FSmartMessage
        End With

        With FSmartRemoteAdapter
            .RemoteService = FSmartRemoteService
            .DataStreamer = FSmartBinDataStreamer
            .DynamicSelect = True
        End With

        ' Both proxies are created from the same message and channel objects, so later changes to
        ' the channel's TargetUrl apply to them as well.
        FSmartDynamicSQL = CoSmartBELDEMEXService.Create(FSmartMessage, FSmartClientChannel)

        FSmartLoginService = CoSmartLicenseMultiDBLoginService.Create(SmartMessage, SmartClientChannel)
    End Sub

    ''' <summary>
    ''' Uses the same wiring as the default constructor, but with the given URL and service name.
    ''' </summary>
    Protected Sub New(ByVal sTargetURL As String, ByVal sServiceName As String)
        ServerURL = sTargetURL
        ServiceName = sServiceName
        FSmartRemoteService = New RemoteService
        FSmartClientChannel = New IpHttpClientChannel
        FSmartMessage = New BinMessage
        FSmartBinDataStreamer = New Bin2DataStreamer
        FSmartRemoteAdapter = New RemoteDataAdapter

        With FSmartClientChannel
            .TargetUrl = sTargetURL
        End With

        With FSmartMessage
            .UseCompression = True
            .EnforceMaxMessageSize = False
        End With

        With FSmartRemoteService
            .ServiceName = sServiceName
            .Channel = FSmartClientChannel
            .Message = FSmartMessage
        End With

        With FSmartRemoteAdapter
            .RemoteService = FSmartRemoteService
            .DataStreamer = FSmartBinDataStreamer
            .DynamicSelect = True
        End With


        FSmartDynamicSQL = CoSmartBELDEMEXService.Create(FSmartMessage, FSmartClientChannel)

        FSmartLoginService = CoSmartLicenseMultiDBLoginService.Create(SmartMessage, SmartClientChannel)
    End Sub
    ''' <summary>
    ''' Creates the instance with the default constructor on first use and returns that same
    ''' instance afterwards. After that, the URL and service name can be changed only through
    ''' ResetInstance.
    ''' </summary>
    Public Shared Function Instance() As SmartConnectionLib
        If FInstance Is Nothing Then
            FInstance = New SmartConnectionLib() 'Protected Constructor of the SmartConnectionLib class is visible inside this function
        End If
        Return FInstance
    End Function

    ''' <summary>
    ''' The first call builds the instance with the given URL and service name. Later calls keep the
    ''' existing objects and only repoint them; the proxies are not recreated and follow the new
    ''' TargetUrl because they share the channel.
    ''' </summary>
    Public Shared Function ResetInstance(ByVal sTargetURL As String, ByVal sServiceName As String) As SmartConnectionLib
        If FInstance Is Nothing Then
            FInstance = New SmartConnectionLib(sTargetURL, sServiceName)
        Else
            FInstance.ServerURL = sTargetURL
            FInstance.ServiceName = sServiceName
            FInstance.SmartRemoteService.ServiceName = sServiceName
            With FSmartClientChannel

                .TargetUrl = sTargetURL

            End With
        End If
        Return FInstance
    End Function

    ''' <summary>
    ''' Runs a query on the server, which returns the rows as a binary stream, and loads them into a
    ''' new table named sTableName through the shared streamer. iMaxRecords is passed straight
    ''' through. On any exception the message is added to eRsc and the empty table is still
    ''' returned, so callers must check eRsc rather than test for Nothing.
    ''' </summary>
    Public Function DBGetTableFromSQL(ByVal sTableName As String, ByVal sSQL As String, ByRef eRsc As EldeNixErrMsgList, Optional ByVal iMaxRecords As Integer = -1) As DataTable
        Dim dtResult As New DataTable(sTableName)
        Try

            Dim streamSqlResult As Binary = SmartDynamicSQL.CustomSQLGetData(sSQL, True, iMaxRecords)
            FSmartBinDataStreamer.ReadDataTable(streamSqlResult, "SQLResult", dtResult, True, True)

        Catch ex As Exception
            eRsc.Add("DBGetTableFromSQL Exception with message: " & ex.Message)
        End Try

        Return dtResult
    End Function

    ''' <summary>
    ''' Returns the service's result for the command. On an exception the message goes into eRsc,
    ''' and since no Return is reached, the function yields 0.
    ''' </summary>
    Public Function DBExecuteSQL(ByVal sSQL As String, ByRef eRsc As EldeNixErrMsgList) As Integer
        Try

            Return SmartDynamicSQL.CustomSQLExecuteCommand(sSQL)

        Catch ex As Exception
            eRsc.Add("DBExecuteSQL Exception with message: " & ex.Message)
        End Try


    End Function
End Class
