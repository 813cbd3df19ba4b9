' Builds and holds a RemObjects SDK client connection: an HTTP channel, a compressed binary
' message, a remote service and a data adapter, plus two service proxies that share the message
' and channel. Both constructors wire these in the same order: the target URL goes onto the
' channel, then the message limits are set, then the remote service and the adapter, and last the
' proxies, which receive the configured message and channel. Instance and ResetInstance keep one
' shared object. DoUploadSales builds a separate object for a single login-and-upload call. The
' channel field is shared, so each construction replaces what SmartClientChannel returns for every
' instance.
Imports RemObjects.SDK
Imports RemObjects.DataAbstract
Imports Microsoft.VisualBasic
Imports SmartIMSClientSocketConLib.SmartIMSClientSocketLibrary


Public Class SmartClientSocketConLib

#Region " Private Fields  "

  ''' <summary>
  ''' Backing field for the single object handed out by Instance and ResetInstance; it stays Nothing
  ''' until one of them is first called.
  ''' </summary>
  Shared FInstance As SmartClientSocketConLib
  Private FServerURL As String
  Private FServiceName As String
  Private FSmartRemoteService As RemObjects.SDK.RemoteService
  ''' <summary>
  ''' This field is shared rather than per instance, and each constructor overwrites it. After
  ''' DoUploadSales builds its own object, this holds that object's channel, while earlier remote
  ''' services keep the channel they were given.
  ''' </summary>
  Private Shared FSmartClientChannel As IpHttpClientChannel
  Private FSmartMessage As RemObjects.SDK.BinMessage
  Private FSmartBinDataStreamer As RemObjects.DataAbstract.Bin2DataStreamer
  Private FSmartRemoteAdapter As RemObjects.DataAbstract.RemoteDataAdapter
  Private FSmartDynamicSQL As SmartIMSClientSocketLibrary.ISmartIMSClientSocketService
  Private FSmartLoginService As SmartIMSClientSocketLibrary.ISmartMultiDBLoginService
  ''' <summary>
  ''' Never set inside this class; DoUploadSales passes it to Login as it stands.
  ''' </summary>
  Private FSmartUserInfo As RemObjects.DataAbstract.Server.UserInfo

#End Region

#Region " Public Properties "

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

  Public Property SmartLoginService() As SmartIMSClientSocketConLib.SmartIMSClientSocketLibrary.ISmartMultiDBLoginService
    Get
      Return FSmartLoginService
    End Get
    Set(ByVal value As SmartIMSClientSocketConLib.SmartIMSClientSocketLibrary.ISmartMultiDBLoginService)
      FSmartLoginService = value
    End Set
  End Property

  Public Property SmartUserInfo() As RemObjects.DataAbstract.Server.UserInfo
    Get
      Return FSmartUserInfo
    End Get
    Set(ByVal value As RemObjects.DataAbstract.Server.UserInfo)
      FSmartUserInfo = value
    End Set
  End Property

  Public Property SmartRemoteService() As RemObjects.SDK.RemoteService
    Get
      Return FSmartRemoteService
    End Get
    Set(ByVal value As RemObjects.SDK.RemoteService)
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

  Public Property SmartBinDataStreamer() As RemObjects.DataAbstract.Bin2DataStreamer
    Get
      Return FSmartBinDataStreamer
    End Get
    Set(ByVal value As RemObjects.DataAbstract.Bin2DataStreamer)
      FSmartBinDataStreamer = value
    End Set
  End Property

  Public Property SmartMessage() As RemObjects.SDK.BinMessage
    Get
      Return FSmartMessage
    End Get
    Set(ByVal value As RemObjects.SDK.BinMessage)
      FSmartMessage = value
    End Set
  End Property

  Public Property SmartRemoteDataAdapter() As RemObjects.DataAbstract.RemoteDataAdapter
    Get
      Return FSmartRemoteAdapter
    End Get
    Set(ByVal value As RemObjects.DataAbstract.RemoteDataAdapter)
      FSmartRemoteAdapter = value
    End Set
  End Property

  Public Property SmartDynamicSQL() As SmartIMSClientSocketLibrary.ISmartIMSClientSocketService
    Get
      Return FSmartDynamicSQL
    End Get
    Set(ByVal value As SmartIMSClientSocketLibrary.ISmartIMSClientSocketService)
      FSmartDynamicSQL = value
    End Set
  End Property

#End Region


#Region " Constructors "

  Public Sub New()
    MyBase.New()

    ' VB string comparison treats Nothing as equal to String.Empty, and on a fresh object these
    ' fields are still Nothing, so both defaults always apply here.
    If ServerURL = String.Empty Then
        ServerURL = "http://127.0.0.1:18099/bin" 
    End If
    If ServiceName = String.Empty Then
      ServiceName = "SmartIMSClientSocketService"
    End If

    ' Every component is newly created per object; only the channel reference is also published
    ' through the shared field.
    FSmartRemoteService = New RemoteService
    FSmartClientChannel = New IpHttpClientChannel
    FSmartMessage = New BinMessage
    FSmartBinDataStreamer = New Bin2DataStreamer
    FSmartRemoteAdapter = New RemoteDataAdapter

    ' The URL is read once here. Later changes to ServerURL alone do not reach the channel, which
    ' is why ResetInstance also sets TargetUrl.
    With FSmartClientChannel
      .TargetUrl = ServerURL
    End With

    With FSmartMessage
      .UseCompression = True
      .EnforceMaxMessageSize = False
      ' 524288000 equals 500 × 1024 × 1024 and is used for both the compressed and the
      ' decompressed limit.
      .MaxMessageSize = 524288000
      .MaxDecompressedMessageSize = 524288000
    End With

    With FSmartRemoteService
      .ServiceName = ServiceName
      .Channel = FSmartClientChannel
      .Message = FSmartMessage
    End With

    ' The adapter reaches the server through the remote service configured just above, so it
    ' shares that service's channel, message and service name.
    With FSmartRemoteAdapter
      .RemoteService = FSmartRemoteService
      .DataStreamer = FSmartBinDataStreamer
      .DynamicSelect = True
    End With

    ' SmartClientChannel here returns the shared field set a few lines earlier, so both proxies
    ' use this object's own channel and message, the same pair as the remote service.
    FSmartDynamicSQL = CoSmartIMSClientSocketService.Create(FSmartMessage, SmartClientChannel)
    FSmartLoginService = CoSmartMultiDBLoginService.Create(SmartMessage, SmartClientChannel)
  End Sub

    ''' <summary>
    ''' Unlike the parameterless constructor, this one applies no defaults: an empty or Nothing URL
    ''' or service name is used as given.
    ''' </summary>
    Public Sub New(ByVal sTargetURL As String, ByVal sServiceName As String)
        ' Calls the constructor of the base class.
        MyBase.New()
        ' ServerURL is set first because the channel block below reads it.
        ServerURL = sTargetURL
        ServiceName = sServiceName
        FSmartRemoteService = New RemoteService
        FSmartClientChannel = New IpHttpClientChannel
        FSmartMessage = New BinMessage
        FSmartBinDataStreamer = New Bin2DataStreamer
        FSmartRemoteAdapter = New RemoteDataAdapter

        With FSmartClientChannel
            .TargetUrl = ServerURL
        End With

        With FSmartMessage
            .UseCompression = True
            .EnforceMaxMessageSize = False
            .MaxMessageSize = 524288000
            .MaxDecompressedMessageSize = 524288000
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

        FSmartDynamicSQL = CoSmartIMSClientSocketService.Create(FSmartMessage, SmartClientChannel)
        FSmartLoginService = CoSmartMultiDBLoginService.Create(SmartMessage, SmartClientChannel)
    End Sub

#End Region


#Region " Public Functions "

  ''' <summary>
  ''' Lazily creates the shared object with the default URL and service name; later calls return
  ''' that same object even if ResetInstance has retargeted it.
  ''' </summary>
  Public Shared Function Instance() As SmartClientSocketConLib
      ' Uses the instance or creates a new instance when no instance exists.
      If FInstance Is Nothing Then
        FInstance = New SmartClientSocketConLib
      End If
      Return FInstance
  End Function

  ''' <summary>
  ''' On the first call the arguments build the instance. Later calls retarget the existing
  ''' instance: its channel, ServerURL and ServiceName.
  ''' </summary>
  Public Shared Function ResetInstance(ByVal sTargetURL As String, ByVal sServiceName As String) As SmartClientSocketConLib
      ' Uses the instance or creates a new instance when no instance exists.
      If FInstance Is Nothing Then
        FInstance = New SmartClientSocketConLib(sTargetURL, sServiceName)
      Else
        FInstance.ServerURL = sTargetURL
        FInstance.ServiceName = sServiceName
        ' The remote service took the service name at construction, so it has to be updated along
        ' with the property.
        FInstance.FSmartRemoteService.ServiceName = sServiceName
        ' The channel is reached through the remote service rather than the shared field, which a
        ' later construction may have replaced; the cast assumes that channel is an
        ' IpHttpClientChannel.
        With CType(FInstance.FSmartRemoteService.Channel, IpHttpClientChannel)
          .TargetUrl = sTargetURL
        End With
      End If
      Return FInstance
  End Function

  ''' <summary>
  ''' Works on a new, separate connection object built from this object's current URL and service
  ''' name, so the shared instance's proxies are not used; that construction also replaces the
  ''' shared channel field.
  ''' </summary>
  Public Sub DoUploadSales()
    Dim oSmartClientSocket As SmartClientSocketConLib

    oSmartClientSocket = New SmartClientSocketConLib(ServerURL, ServiceName)
    Dim Logged As Boolean = False
    ' The upload runs only when Login returns True; a False result ends the method without raising
    ' an error.
    Logged = oSmartClientSocket.SmartLoginService.Login("SMART", "<password>", "TouchPOS", oSmartClientSocket.SmartUserInfo)
    If Logged Then
      oSmartClientSocket.SmartDynamicSQL.UploadDataToServer()
    End If
  End Sub

#End Region

End Class
