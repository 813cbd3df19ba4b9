''' <summary>
''' Single shared entry point for reaching the server. InitSocketInstance resets SmartConnectionLib
''' to an endpoint using the fixed service name, and Login and Logout then act on whatever
''' SmartConnectionLib.Instance holds. GetServerConnectionList reads saved server entries from the
''' embedded XML dataset file.
''' </summary>
Public Class SmartIMSSocket
    Const STR_SmartIMSService As String = "SmartBELDEMEXService"


    Private Shared FInstance As SmartIMSSocket

    Protected Sub New()
    End Sub

    Public Shared Function Instance() As SmartIMSSocket
        If FInstance Is Nothing Then
            FInstance = New SmartIMSSocket()
        End If
        Return FInstance
    End Function
    Public Function GetServerConnectionList() As DataRow()
        Dim ldsServerList As New DataSet()
        ldsServerList.Clear()
        ldsServerList.ReadXml(SmartClientEmbeddedDB.Instance.DatasetFile)
        ' An empty filter keeps every row, sorted by sequence number and then by name.
        Return ldsServerList.Tables("AcServerConnection").Select("", "AcServerSequenceNo, AcServerConnectionName")
    End Function
    Public Function Login(ByVal UserID As String, ByVal Password As String, ByVal DatabaseName As String) As Boolean
        Dim lSecurity As EldeNix.Security.EldeNixSecurity = New EldeNix.Security.EldeNixSecurity(EldeNixSecureKey.SmartTripleDesKey, EldeNixSecureKey.SmartTripleDesIV)
        ' The password is lower-cased before encryption, so passwords that differ only in letter
        ' case log in alike.
        Return SmartConnectionLib.Instance.SmartLoginService.Login(UserID, lSecurity.Encrypt(Password.ToLower), DatabaseName, SmartConnectionLib.Instance.SmartUserInfo)
    End Function

    Public Function LoginWithEncryptPassword(ByVal UserID As String, ByVal EncryptedPassword As String, ByVal DatabaseName As String) As Boolean
        Return SmartConnectionLib.Instance.SmartLoginService.Login(UserID, EncryptedPassword, DatabaseName, SmartConnectionLib.Instance.SmartUserInfo)
    End Function

    Public Sub Logout()
        SmartConnectionLib.Instance.SmartLoginService.Logout()
    End Sub

    Public Sub InitSocketInstance(ByVal Protocol As String, ByVal IPHost As String, ByVal PortNo As String)
        SmartConnectionLib.ResetInstance(String.Format("{0}://{1}:{2}/bin", Protocol, IPHost, PortNo), STR_SmartIMSService)
    End Sub

    Public Sub InitSocketInstance(ByVal URL As String)
        SmartConnectionLib.ResetInstance(String.Format("{0}", URL), STR_SmartIMSService)
    End Sub

End Class
