Imports System.Windows.Forms

Public Class SmartClientEmbeddedDB

#Region "FindLocationDatabase"

    ''' <summary>
    ''' Holds the single shared object handed out by Instance. It stays Nothing until the first call
    ''' to Instance creates it.
    ''' </summary>
    Private Shared FInstance As SmartClientEmbeddedDB

    Private FDatabaseFile As String = String.Format("{0}\{1}{2}", My.Application.Info.DirectoryPath, "SmartIMSClientSocket", ".s3db")
    ''' <summary>
    ''' Default location of the XML settings file: the executable's folder, a backslash, then
    ''' "SmartIMSClientSocket.dat". An application running from folder X therefore uses
    ''' X\SmartIMSClientSocket.dat unless DatasetFile is changed.
    ''' </summary>
    Private FDatasetFile As String = String.Format("{0}\{1}{2}", My.Application.Info.DirectoryPath, "SmartIMSClientSocket", ".dat")
    ''' <summary>
    ''' Setting this on the shared object redirects every later read and write, because each method
    ''' fetches the path through Instance().DatasetFile rather than its own field. The new path must
    ''' already hold XML with the AcApplication table, and AcServerConnection for the
    ''' retrieve-by-name methods, before any getter is called.
    ''' </summary>
    Public Property DatasetFile() As String
        Get
            Return FDatasetFile
        End Get
        Set(ByVal value As String)
            FDatasetFile = value
        End Set
    End Property

    ''' <summary>
    ''' Scratch DataSet reused by every method. Each call clears it, reloads the whole file and, for
    ''' updates, writes the whole thing back, so nothing carries over between calls except what is
    ''' on disk.
    ''' </summary>
    Private FEmbeddedDataset As New DataSet

    ''' <summary>
    ''' Protected, so outside code cannot create instances and must obtain the object through
    ''' Instance.
    ''' </summary>
    Protected Sub New()
        ' nothing really happens here.
    End Sub

    ''' <summary>
    ''' Lazily creates the shared object on the first call and returns that same object on every
    ''' later call.
    ''' </summary>
    Public Shared Function Instance() As SmartClientEmbeddedDB
        If FInstance Is Nothing Then
            FInstance = New SmartClientEmbeddedDB()
        End If
        Return FInstance
    End Function

#End Region


#Region "CheckFunction"

    ' Check Remember Last Login
    Public Function IsRememberLastLogin() As Boolean
        Dim strRemember As String = String.Empty
        Try
            ' Clear empties the rows of every table but keeps the tables themselves. Without it,
            ' ReadXml would append the file's rows after the rows loaded by an earlier call, and
            ' Rows(0) could return stale values.
            FEmbeddedDataset.Clear()
            ' Any failure while loading, such as a missing file or malformed XML, jumps straight
            ' to the Catch block.
            FEmbeddedDataset.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)
            ' All application settings live in the first row of the AcApplication table. A missing
            ' table or column, or a table with no rows, throws and ends up in the error dialog.
            strRemember = FEmbeddedDataset.Tables("AcApplication").Rows(0)("RememberLastLogin").ToString()
        Catch ex As Exception
            ' Errors are shown to the user in a dialog instead of being rethrown, so callers only
            ' ever receive the default result. The number in the caption identifies which method
            ' failed.
            MessageBox.Show(ex.ToString, "Error 3", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' Only the exact text "Y" counts as true. "y", "Yes", an empty value or any read failure
        ' all yield False.
        Return strRemember.Equals("Y")

    End Function

    ' Get The Last User Used For Login.
    Public Function LastUserName() As String
        Dim strLastUserName As String = String.Empty
        Try
            FEmbeddedDataset.Clear()
            FEmbeddedDataset.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)
            strLastUserName = FEmbeddedDataset.Tables("AcApplication").Rows(0)("LastUserName").ToString()
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "Error 4", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' String.Empty is returned both when the read fails and when the stored name is blank, so
        ' callers cannot tell the two apart.
        Return strLastUserName
    End Function

    ' Get The Last Password Used For Login.
    Public Function LastPassword() As String
        Dim strLastPwd As String = String.Empty
        Try
            FEmbeddedDataset.Clear()
            FEmbeddedDataset.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)
            strLastPwd = FEmbeddedDataset.Tables("AcApplication").Rows(0)("LastPassword").ToString()
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "Error 5", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return strLastPwd
    End Function

    ' Get The Last AC Server Connection Name
    Public Function LastConnectServerConnectionName() As String
        Dim strLastServerConnectionName As String = String.Empty
        Try
            FEmbeddedDataset.Clear()
            FEmbeddedDataset.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)
            ' Reads the value saved by UpdateLastServerConnectionName. It comes back empty if the
            ' column or row is absent.
            strLastServerConnectionName = FEmbeddedDataset.Tables("AcApplication").Rows(0)("LastAcServerConnectionName").ToString()
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "Error 6", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return strLastServerConnectionName
    End Function

    ' Get The Last Database Name Used For Login.
    Public Function LastDatabaseName() As String
        Dim strLastDatabaseName As String = String.Empty
        Try
            FEmbeddedDataset.Clear()
            FEmbeddedDataset.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)
            ' Counterpart of UpdateLastDatabaseName, reading the same column of the first
            ' AcApplication row.
            strLastDatabaseName = FEmbeddedDataset.Tables("AcApplication").Rows(0)("LastDatabaseName").ToString()
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "Error 7", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return strLastDatabaseName
    End Function

    ' Get The Pref Protocol Used For Key In.
    Public Function retrieveProtocol(ByVal strServerConnectionName As String) As String
        Dim strProtocol As String = String.Empty
        Try
            FEmbeddedDataset.Clear()
            FEmbeddedDataset.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)
            ' Select filters AcServerConnection by exact name. Each single quote in the name is
            ' doubled so it stays inside the quoted literal of the filter expression; for example,
            ' Main's Server becomes AcServerConnectionName='Main''s Server'.
            Dim dRow() As DataRow = FEmbeddedDataset.Tables("AcServerConnection").Select(String.Format("AcServerConnectionName='{0}'", Replace(strServerConnectionName, "'", "''")))
            ' When no row matches, Select returns an empty array and dRow(0) throws. An unknown
            ' name therefore shows the error dialog and returns String.Empty. If several rows
            ' match, only the first is used.
            strProtocol = dRow(0).Item("AcServerProtocol").ToString()
        Catch ex As Exception
            MessageBox.Show(ex.ToString(), "Error on retrieve protocol.", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return strProtocol
    End Function

    ' Get IP Host Used For Key In.
    Public Function retrieveIPHost(ByVal strServerConnectionName As String) As String
        Dim strIPHost As String = String.Empty
        Try
            FEmbeddedDataset.Clear()
            FEmbeddedDataset.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)
            ' Same lookup as retrieveProtocol; only the column read from the matched row differs.
            Dim dRow() As DataRow = FEmbeddedDataset.Tables("AcServerConnection").Select(String.Format("AcServerConnectionName='{0}'", Replace(strServerConnectionName, "'", "''")))
            strIPHost = dRow(0).Item("AcServerIPHost").ToString()
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "Error 8", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return strIPHost
    End Function

    ' Get The Port Used For Key In.
    Public Function retrievePort(ByVal strServerConnectionName As String) As String
        Dim strPort As String = String.Empty
        Try
            FEmbeddedDataset.Clear()
            FEmbeddedDataset.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)
            ' Same lookup as retrieveProtocol. The name must match exactly as stored, including
            ' case and spacing, for a row to be found.
            Dim dRow() As DataRow = FEmbeddedDataset.Tables("AcServerConnection").Select(String.Format("AcServerConnectionName='{0}'", Replace(strServerConnectionName, "'", "''")))
            ' The port comes back as text, so callers must convert it themselves. An empty string
            ' signals that the read or lookup failed.
            strPort = dRow(0).Item("AcServerPort").ToString()
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "Error 9", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return strPort
    End Function

#End Region

#Region "CheckUpdate"

    ' Check And Update 
    Public Sub UpdateLastServerConnectionName(ByVal strLastConnectAcServerConnectionName As String)
        Try
            FEmbeddedDataset.Clear()
            FEmbeddedDataset.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)
            ' Writes to the first row only, so the file must already contain at least one
            ' AcApplication row. Updates never create one, and an empty table ends in the error
            ' dialog.
            FEmbeddedDataset.Tables("AcApplication").Rows(0)("LastAcServerConnectionName") = strLastConnectAcServerConnectionName
            ' Commits the edit, so the row's current and original values agree before the file is
            ' overwritten.
            FEmbeddedDataset.AcceptChanges()
            ' WriteXml replaces the entire file with the in-memory DataSet, including tables this
            ' method did not touch. This is why the file is reloaded immediately before each
            ' change: a stale DataSet would overwrite other settings.
            FEmbeddedDataset.WriteXml(SmartClientEmbeddedDB.Instance().DatasetFile)
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "Error 10", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Get The Terminal ID
    Public Function RetrieveTerminalID() As String
        Dim strTerminalID As String = String.Empty
        Try
            FEmbeddedDataset.Clear()
            FEmbeddedDataset.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)
            ' Reads the value saved by UpdateTerminal. It returns String.Empty on failure.
            strTerminalID = FEmbeddedDataset.Tables("AcApplication").Rows(0)("TerminalID").ToString()
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "Error 11", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return strTerminalID
    End Function

    ' Get The Client Socket Description
    Public Function RetrieveAcClientSocketDescription() As String
        Dim strAcClientSocketDescription As String = String.Empty
        Try
            FEmbeddedDataset.Clear()
            FEmbeddedDataset.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)
            ' Counterpart of UpdateClientSocketDescription.
            strAcClientSocketDescription = FEmbeddedDataset.Tables("AcApplication").Rows(0)("AcClientSocketDescription").ToString()
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "Error 12", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return strAcClientSocketDescription
    End Function

    ' Check And Update 
    Public Sub UpdateLastDatabaseName(ByVal strLastDatabaseName As String)
        Try
            FEmbeddedDataset.Clear()
            FEmbeddedDataset.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)
            ' Like the other updates, this changes only this column and rewrites everything else
            ' in the file exactly as it was just read.
            FEmbeddedDataset.Tables("AcApplication").Rows(0)("LastDatabaseName") = strLastDatabaseName
            FEmbeddedDataset.AcceptChanges()
            FEmbeddedDataset.WriteXml(SmartClientEmbeddedDB.Instance().DatasetFile)
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "Error 13", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Check Remember Last Login
    Public Sub UpdateRememberLastLogin(ByVal strRememberLastLogin As String, ByVal strUserName As String, ByVal strPassword As String)
        Try
            FEmbeddedDataset.Clear()
            FEmbeddedDataset.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)
            ' The flag and both credentials are set together, so a single write stores all three.
            ' IsRememberLastLogin later treats only "Y" as enabled, so passing any other text
            ' turns remembering off.
            FEmbeddedDataset.Tables("AcApplication").Rows(0)("RememberLastLogin") = strRememberLastLogin
            FEmbeddedDataset.Tables("AcApplication").Rows(0)("LastUserName") = strUserName
            FEmbeddedDataset.Tables("AcApplication").Rows(0)("LastPassword") = strPassword

            FEmbeddedDataset.AcceptChanges()
            ' If any assignment above throws, execution skips this write and the file keeps its
            ' previous contents.
            FEmbeddedDataset.WriteXml(SmartClientEmbeddedDB.Instance().DatasetFile)
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "Error 14", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Update Client Socket Info
    Public Sub UpdateClientSocketID(ByVal strAcClientSocketID As String)
        Try
            FEmbeddedDataset.Clear()
            FEmbeddedDataset.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)
            ' The value is stored exactly as passed. retrieveAcClientSocketID reads the same
            ' column back.
            FEmbeddedDataset.Tables("AcApplication").Rows(0)("AcClientSocketID") = strAcClientSocketID

            FEmbeddedDataset.AcceptChanges()
            FEmbeddedDataset.WriteXml(SmartClientEmbeddedDB.Instance().DatasetFile)
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "Error 15", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Update Client Socket Description
    Public Sub UpdateClientSocketDescription(ByVal strAcClientSocketDescription As String)
        Try
            FEmbeddedDataset.Clear()
            FEmbeddedDataset.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)
            ' The description is stored as given, with no trimming or length check.
            FEmbeddedDataset.Tables("AcApplication").Rows(0)("AcClientSocketDescription") = strAcClientSocketDescription
            FEmbeddedDataset.AcceptChanges()
            FEmbeddedDataset.WriteXml(SmartClientEmbeddedDB.Instance().DatasetFile)
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "Error 16", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Update TerminalCode
    Public Sub UpdateTerminal(ByVal strTerminalID As String)
        Try
            FEmbeddedDataset.Clear()
            FEmbeddedDataset.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)
            ' UpdateTerminal and RetrieveTerminalID share the TerminalID column of the first
            ' AcApplication row.
            FEmbeddedDataset.Tables("AcApplication").Rows(0)("TerminalID") = strTerminalID
            FEmbeddedDataset.AcceptChanges()
            FEmbeddedDataset.WriteXml(SmartClientEmbeddedDB.Instance().DatasetFile)
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "Error 17", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Public Function retrieveAcClientSocketID() As String
        Dim strClientSocketID As String = String.Empty

        Try
            FEmbeddedDataset.Clear()
            FEmbeddedDataset.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)
            ' Reads the value saved by UpdateClientSocketID. It returns String.Empty if the file,
            ' table, row or column is missing.
            strClientSocketID = FEmbeddedDataset.Tables("AcApplication").Rows(0)("AcClientSocketID").ToString()
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "Error 18", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return strClientSocketID
    End Function

    ''' <summary>
    ''' Stores all six connection fields in one read-modify-write pass. They land in the file
    ''' together or, if anything throws before the write, not at all.
    ''' </summary>
    Public Sub UpdatePOSConnectionInfo(ByVal strDatabaseInstanceName As String, _
                                        ByVal strDatabaseName As String, _
                                        ByVal strUserName As String, _
                                        ByVal strPassword As String, _
                                        ByVal strIsIntegratedSecurity As String, _
                                        ByVal strConnectionString As String)
        Try
            FEmbeddedDataset.Clear()
            FEmbeddedDataset.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)

            FEmbeddedDataset.Tables("AcApplication").Rows(0)("POSDatabaseInstance") = strDatabaseInstanceName
            FEmbeddedDataset.Tables("AcApplication").Rows(0)("POSDatabaseName") = strDatabaseName
            FEmbeddedDataset.Tables("AcApplication").Rows(0)("POSDatabaseUserName") = strUserName
            FEmbeddedDataset.Tables("AcApplication").Rows(0)("POSDatabasePassword") = strPassword
            FEmbeddedDataset.Tables("AcApplication").Rows(0)("POSDatabaseIsIntegratedSecurity") = strIsIntegratedSecurity
            ' The connection string is stored separately from the instance, name and credential
            ' fields above. Nothing here rebuilds it from them, so callers must keep them
            ' consistent.
            FEmbeddedDataset.Tables("AcApplication").Rows(0)("POSDatabaseConnectionString") = strConnectionString

            FEmbeddedDataset.AcceptChanges()
            FEmbeddedDataset.WriteXml(SmartClientEmbeddedDB.Instance().DatasetFile)

        Catch ex As Exception
            MessageBox.Show(ex.ToString, "Error 19", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Public Sub UpdatePOSSynchronizeInfo(ByVal strFreshDownloadAll As String,
                                     ByVal strAutoResync As String,
                                     ByVal fSyncInMinute As Double)
        Try
            FEmbeddedDataset.Clear()
            FEmbeddedDataset.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)

            ' The download-all and auto-sync flags are saved as the text passed in. Their retrieve
            ' methods return that text unchanged.
            FEmbeddedDataset.Tables("AcApplication").Rows(0)("POSDatabaseDownloadAll") = strFreshDownloadAll
            FEmbeddedDataset.Tables("AcApplication").Rows(0)("POSDatabaseAutoSync") = strAutoResync
            ' retrievePOSDatabaseAutoSyncInMinute converts this column back with CDbl, so the
            ' stored value must remain readable as a number.
            FEmbeddedDataset.Tables("AcApplication").Rows(0)("POSDatabaseAutoSyncInMinute") = fSyncInMinute

            FEmbeddedDataset.AcceptChanges()
            FEmbeddedDataset.WriteXml(SmartClientEmbeddedDB.Instance().DatasetFile)

        Catch ex As Exception
            MessageBox.Show(ex.ToString, "Error 20", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Public Function retrievePOSConnectionDatabaseInstanceName() As String
        Dim strDatabaseInstanceName As String = String.Empty
        Try
            FEmbeddedDataset.Clear()
            FEmbeddedDataset.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)
            ' The six POS connection getters below each reload the file separately, so reading all
            ' six costs six full file loads.
            strDatabaseInstanceName = FEmbeddedDataset.Tables("AcApplication").Rows(0)("POSDatabaseInstance").ToString()
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "Error 21", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return strDatabaseInstanceName
    End Function

    Public Function retrievePOSConnectionDatabaseName() As String
        Dim strDatabaseName As String = String.Empty
        Try
            FEmbeddedDataset.Clear()
            FEmbeddedDataset.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)
            strDatabaseName = FEmbeddedDataset.Tables("AcApplication").Rows(0)("POSDatabaseName").ToString()
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "Error 22", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return strDatabaseName
    End Function

    Public Function retrievePOSConnectionUserName() As String
        Dim strUserName As String = String.Empty
        Try
            FEmbeddedDataset.Clear()
            FEmbeddedDataset.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)
            strUserName = FEmbeddedDataset.Tables("AcApplication").Rows(0)("POSDatabaseUserName").ToString()
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "Error 23", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return strUserName
    End Function

    Public Function retrievePOSConnectionPassword() As String
        Dim strPassword As String = String.Empty
        Try
            FEmbeddedDataset.Clear()
            FEmbeddedDataset.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)
            strPassword = FEmbeddedDataset.Tables("AcApplication").Rows(0)("POSDatabasePassword").ToString()
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "Error 24", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return strPassword
    End Function

    Public Function retrievePOSConnectionIsIntegratedSecurity() As String
        Dim strIsIntegratedSecurity As String = String.Empty
        Try
            FEmbeddedDataset.Clear()
            FEmbeddedDataset.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)
            strIsIntegratedSecurity = FEmbeddedDataset.Tables("AcApplication").Rows(0)("POSDatabaseIsIntegratedSecurity").ToString()
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "Error 25", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return strIsIntegratedSecurity
    End Function

    ''' <summary>
    ''' Returns the stored connection string verbatim, or String.Empty if it cannot be read.
    ''' </summary>
    Public Function retrievePOSConnectionString() As String
        Dim strConnectionString As String = String.Empty
        Try
            FEmbeddedDataset.Clear()
            FEmbeddedDataset.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)
            strConnectionString = FEmbeddedDataset.Tables("AcApplication").Rows(0)("POSDatabaseConnectionString").ToString()
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "Error 26", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return strConnectionString
    End Function

    Public Function retrievePOSDatabaseDownloadAll() As String
        Dim strDownloadAll As String = String.Empty

        Try
            FEmbeddedDataset.Clear()
            FEmbeddedDataset.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)
            strDownloadAll = FEmbeddedDataset.Tables("AcApplication").Rows(0)("POSDatabaseDownloadAll").ToString()
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "Error 27", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return strDownloadAll
    End Function

    Public Function retrievePOSDatabaseAutoSync() As String
        Dim strAutoSync As String = String.Empty

        Try
            FEmbeddedDataset.Clear()
            FEmbeddedDataset.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)
            strAutoSync = FEmbeddedDataset.Tables("AcApplication").Rows(0)("POSDatabaseAutoSync").ToString()
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "Error 28", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return strAutoSync
    End Function

    Public Function retrievePOSDatabaseAutoSyncInMinute() As Double
        ' 30 is the fallback returned whenever reading or converting the stored interval fails.
        Dim fSyncInMinute As Double = 30
        Try
            FEmbeddedDataset.Clear()
            FEmbeddedDataset.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)
            ' CDbl converts the stored value using the current culture, so "15" yields 15. An
            ' empty or DBNull value throws, which leaves the fallback of 30 in place after the
            ' error dialog.
            fSyncInMinute = CDbl(FEmbeddedDataset.Tables("AcApplication").Rows(0)("POSDatabaseAutoSyncInMinute"))
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "Error 29", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return fSyncInMinute
    End Function

#End Region

End Class
