Imports System.Data.SqlClient
Imports System.Windows.Forms

''' <summary>
''' Keeps one shared instance holding one SqlConnection that every query method below runs on.
''' </summary>
Public Class SmartSQLClientStock

    Private Shared FInstance As SmartSQLClientStock

    Private FSmartSQLClientConnectionString As String
    Public Property SmartSQLClientConnectionString() As String
        Get
            Return FSmartSQLClientConnectionString
        End Get
        Set(ByVal value As String)
            FSmartSQLClientConnectionString = value
        End Set
    End Property

    Private FSmartSQLClientConnection As SqlConnection
    Public Property SmartSQLClientConnection() As SqlConnection
        Get
            Return FSmartSQLClientConnection
        End Get
        Set(ByVal value As SqlConnection)
            FSmartSQLClientConnection = value
        End Set
    End Property

    Private FSmartSQLClientCommand As SqlCommand

    Private FSmartSQLClientTransaction As SqlTransaction = Nothing

    Private FSmartSQLClientDataAdapter As SqlDataAdapter

    Private Sub New()

    End Sub

    Private Sub New(ByVal strConnectionString As String)
        FSmartSQLClientConnectionString = strConnectionString
        FSmartSQLClientConnection = New SqlConnection(SmartSQLClientConnectionString)

        ' The result is ignored: a failed connection only shows a warning, and the instance is
        ' still created.
        TestConnection()
    End Sub

    ''' <summary>
    ''' Lazily builds the instance with the parameterless constructor, which leaves the connection
    ''' Nothing, so ReInitInstance has to run first for the query methods to have a connection.
    ''' </summary>
    Public Shared Function Instance() As SmartSQLClientStock
        If FInstance Is Nothing Then
            FInstance = New SmartSQLClientStock()
        End If

        Return FInstance
    End Function

    ''' <summary>
    ''' Disposes the old connection before replacing the instance; anyone still holding the old
    ''' instance keeps a disposed connection, so fetch it again through Instance.
    ''' </summary>
    Public Shared Sub ReInitInstance(ByVal strConnectionString As String)
        If FInstance IsNot Nothing AndAlso FInstance.FSmartSQLClientConnection IsNot Nothing Then
            FInstance.FSmartSQLClientConnection.Dispose()
        End If
        FInstance = New SmartSQLClientStock(strConnectionString)
    End Sub

    Public Shared Sub ReInitInstance()
        ' Takes the connection string from
        ' SmartClientEmbeddedDB.Instance.retrievePOSConnectionString.
        ReInitInstance(SmartClientEmbeddedDB.Instance.retrievePOSConnectionString)
    End Sub

    Public Function TestConnection() As Boolean
        Dim connected As Boolean = False
        Try
            ' Closing first keeps Open from failing on an already open connection; Close on a
            ' closed SqlConnection does nothing.
            SmartSQLClientConnection.Close()
            SmartSQLClientConnection.Open()
            connected = True
        Catch ex As Exception
            connected = False
            MessageBox.Show(ex.ToString, _
                               "Failed to connect to Database. Please ensure the input information is correct.", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        Return (connected)
    End Function

    ''' <summary>
    ''' Returns a list of errors that is empty on success; an exception is recorded as its full
    ''' ToString text instead of being thrown.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal SQL As String) As EldeNixErrMsgList
        Dim eRsc As EldeNixErrMsgList = New EldeNixErrMsgList()
        Try
            Using cmd As SqlCommand = New SqlCommand()
                cmd.Connection = SmartSQLClientConnection
                cmd.CommandText = SQL
                cmd.ExecuteNonQuery()
            End Using

        Catch ex As Exception
            eRsc.Add(ex.ToString())
        End Try

        Return eRsc
    End Function


    ''' <summary>
    ''' The caller's command is switched to the shared connection and is not disposed here.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal cmd As SqlCommand) As EldeNixErrMsgList
        Dim eRsc As EldeNixErrMsgList = New EldeNixErrMsgList()
        Try
            cmd.Connection = SmartSQLClientConnection
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            eRsc.Add(ex.ToString())
        End Try

        Return eRsc
    End Function

    ''' <summary>
    ''' No exception handling here, so query errors reach the caller; the ExecuteScalar result is
    ''' cast to String.
    ''' </summary>
    Public Function GetPOSCounterDownload() As String
        Dim Download As String

        Using cmd As SqlCommand = New SqlCommand()
            cmd.Connection = SmartSQLClientConnection

            cmd.CommandText = "Select DownCounter From SysSetting NOLOCK"

            Download = CType(cmd.ExecuteScalar, String)
        End Using

        Return Download
    End Function

    Public Function GetPOSCounterUpload() As String
        Dim Upload As String

        Using cmd As SqlCommand = New SqlCommand()
            cmd.Connection = SmartSQLClientConnection

            cmd.CommandText = "Select UpCounter From SysSetting NOLOCK"

            Upload = CType(cmd.ExecuteScalar, String)
        End Using

        Return Upload
    End Function

End Class
