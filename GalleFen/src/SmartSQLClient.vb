' Keeps one shared SQL Server connection behind a process-wide instance and runs statements,
' queries and scalar lookups over it. ReInitInstance must run first, with an explicit connection
' string or one from SmartClientEmbeddedDB. Instance alone creates an object without a connection.
' Re-initialising disposes the previous connection, then builds and opens a new one, and shows a
' message box if opening fails. The non-query methods collect exceptions into an
' EldeNixErrMsgList, while the table and scalar readers let exceptions propagate. The company
' lookup uses the upload counter as the key of a parameterised SmartCommand query.
Imports System.Data.SqlClient
Imports System.Windows.Forms

Public Class SmartSQLClient
    ' The Variables
    Private Shared FInstance As SmartSQLClient
    ''' <summary>
    ''' Setting this property later does not rebuild the connection. Only the string constructor
    ''' turns it into a connection.
    ''' </summary>
    Private FSmartSQLClientConnectionString As String
    Private FSmartSQLClientConnection As SqlClient.SqlConnection
    Private FSmartSQLClientCommand As SqlClient.SqlCommand
    Private FSmartSQLClientTransaction As SqlClient.SqlTransaction
    Private FSmartSQLClientDataAdapter As SqlClient.SqlDataAdapter
    ' The Properties
    Public Property SmartSQLClientConnectionString() As String
        Get
            Return FSmartSQLClientConnectionString
        End Get
        Set(ByVal Value As String)
            FSmartSQLClientConnectionString = Value
        End Set
    End Property

    ''' <summary>
    ''' Every query method reads the connection through this property, so a connection assigned here
    ''' is used by all later calls.
    ''' </summary>
    Public Property SmartSQLClientConnection() As SqlClient.SqlConnection
        Get
            Return FSmartSQLClientConnection
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            FSmartSQLClientConnection = Value
        End Set
    End Property

    ''' <summary>
    ''' The private constructors stop outside code from creating instances. This one leaves the
    ''' connection as Nothing.
    ''' </summary>
    Private Sub New()
        FSmartSQLClientTransaction = Nothing
    End Sub
    ' Give a connection string to establish the connection with the database
    Private Sub New(ByVal strConnectionString As String)
        FSmartSQLClientTransaction = Nothing
        FSmartSQLClientConnectionString = strConnectionString
        ' TestConnection opens the new connection right away. A failure is reported in a message
        ' box rather than thrown, so construction still completes.
        FSmartSQLClientConnection = New SqlClient.SqlConnection(Me.SmartSQLClientConnectionString)
        TestConnection()
    End Sub
    ' Give instance and its used to make sure its used as singleton
    Public Shared Function Instance() As SmartSQLClient
        ' When no instance exists yet, this creates one through the parameterless constructor,
        ' which has no connection.
        If FInstance Is Nothing Then FInstance = New SmartSQLClient
        Return FInstance
    End Function

    Public Shared Sub ReInitInstance(ByVal strConnectionString As String)
        ' The old connection is disposed before it is replaced. Any reference to the previous
        ' instance still held elsewhere keeps that disposed connection.
        If FInstance IsNot Nothing AndAlso FInstance.FSmartSQLClientConnection IsNot Nothing Then FInstance.FSmartSQLClientConnection.Dispose()
        FInstance = New SmartSQLClient(strConnectionString)
    End Sub

    Public Shared Sub ReInitInstance()
        ReInitInstance(SmartClientEmbeddedDB.Instance.retrievePOSConnectionString)
    End Sub

    ' Test the connection to make sure you are connected to the DB
    Public Function TestConnection() As Boolean
        TestConnection = False
        Try
            ' Open throws on a connection that is already open, so closing first lets this method
            ' be called again to reopen it.
            SmartSQLClientConnection.Close()
            SmartSQLClientConnection.Open()
            TestConnection = True
        Catch exp As System.Exception
            TestConnection = False
            ' The full exception text becomes the message body under a fixed title, and the method
            ' returns False.
            MessageBox.Show(exp.ToString, _
            "Failed to connect to Database. Please ensure the input information is correct.", _
            MessageBoxButtons.OK, _
            MessageBoxIcon.Exclamation)
        Finally
        End Try
    End Function
    ' Run other execute none queries
    Public Function ExecuteNonQuery(ByVal SQL As String) As EldeNixErrMsgList
        ' Errors are returned rather than thrown, so an empty list means the statement ran.
        ExecuteNonQuery = New EldeNixErrMsgList
        Try
            Using cmd As New SqlCommand() With {.Connection = SmartSQLClientConnection}
                With cmd
                    .CommandText = SQL
                    .ExecuteNonQuery()
                End With
            End Using
        Catch execp As System.Exception
            ExecuteNonQuery.Add(execp.ToString)
        Finally
        End Try
    End Function
    ' Run other execute none queries
    Public Function ExecuteNonQuery(ByVal cmd As SqlCommand) As EldeNixErrMsgList
        ExecuteNonQuery = New EldeNixErrMsgList
        Try
            ' Any connection already on the caller's command is replaced. The command is not
            ' disposed here, so the caller still owns it.
            cmd.Connection = SmartSQLClientConnection
            cmd.ExecuteNonQuery()
        Catch execp As System.Exception
            ExecuteNonQuery.Add(execp.ToString)
        Finally
        End Try
    End Function
    ' Run other execute data table
    Public Function ExecuteDataTable(ByVal strSQL As String) As DataTable
        Using ds As New DataSet
            Using cmd As New SqlCommand With {.Connection = SmartSQLClientConnection}
                With cmd
                    .CommandText = strSQL
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(ds)
                    End Using
                End With
            End Using
            ' Only the first result set is returned. A statement that produces no result set makes
            ' Tables(0) throw.
            Return ds.Tables(0)
        End Using
    End Function

    Public Function GetPOSCounterDownload() As String
        Using cmd As New SqlClient.SqlCommand() With {.Connection = SmartSQLClientConnection}
            With cmd
                .CommandText = "Select DownCounter From SysSetting NOLOCK"
                ' If no row exists, ExecuteScalar gives Nothing and CStr returns Nothing. A NULL
                ' column value is DBNull, which CStr cannot convert, so that case throws.
                Return CStr(.ExecuteScalar)
            End With
        End Using
    End Function

    Public Function GetPOSCounterUpload() As String
        Using cmd As New SqlClient.SqlCommand() With {.Connection = SmartSQLClientConnection}
            With cmd
                .CommandText = "Select UpCounter From SysSetting WITH (NOLOCK)"
                Return CStr(.ExecuteScalar)
            End With
        End Using
    End Function

    Public Function GetPOSCounterCompanyUpload() As String
        Dim strError As New EldeNixErrMsgList
        Dim cmd As SmartCommand
        Dim dt As DataTable

        cmd = New SmartCommand("Select AcCompanyID From AcLocation WITH (NOLOCK) WHERE AcLocationID = @AcLocationID#s")
        ' The download and upload counters are read the same way. Here the upload counter's value
        ' is used as the location ID to look up.
        cmd.SetParameter("AcLocationID", GetPOSCounterUpload)
        dt = cmd.ExecuteDataTable(strError)

        ' A clear exception, with the query's errors, is raised when it fails or no AcLocation row matches.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            Throw New InvalidOperationException("No company could be read for the upload location. " & strError.Text)
        End If
        ' If several locations match, only the first row's company is returned.
        Return dt.Rows(0)(0).ToString
    End Function

End Class
