''' <summary>
''' Describes this program to the external updater and runs the SQL update scripts it tracks. A
''' lazily created shared instance records the executable path when it is built. getProgramCommand
''' packs the name, version, build and that path into one argument string, and OpenSmartUpdater
''' stops any running updater before starting it with that string. CreateSmartUpdaterTableToDB
''' creates the AcSmartUpdater tracking table if it is absent, and it must exist before
''' RunUpdateScript, which reads the pending rows, runs each script file found next to the
''' executable batch by batch, and records the outcome in the same table.
''' </summary>
Public Class SmartUpdaterInfo
    Private Shared FInstance As SmartUpdaterInfo

#Region "Constant Defination"

#Region "Parameter"
    ' Constant Defination

    ' Parameter
    Public Const ParamProgramName As String = "ProgramName"
    ''' <summary>
    ''' The Param constants are the keys in getProgramCommand's output. The key for the build number
    ''' is "ProgramBuild", not the property name.
    ''' </summary>
    Public Const ParamProgramVersion As String = "ProgramVersion"
    Public Const ParamProgramBuildNo As String = "ProgramBuild"
    Public Const ParamProgramPath As String = "ProgramPath"


#End Region

#Region "Actual System Value"
    ' Actual System Value
    Public Const SmartUpdaterPath As String = "C:\SmartUpdater\SmartUpdater.exe"
    Public Const DEBUG_SmartUpdaterPath As String = "E:\Working Directory\SmartUpdater\SmartUpdater\bin\Debug\SmartUpdater.exe"
    Public Const ProductName As String = "SmartIMS Socket"
    Public Const ProductVersion As String = "2012.1"
    Public Const ProductBuild As String = "0000"
#End Region

#End Region

    Public ReadOnly Property ProgramName() As String
        Get
            Return "SmartIMSSocket"
        End Get
    End Property
    Public ReadOnly Property ProgramVersion() As String
        Get
            Return ProductVersion
        End Get
    End Property
    ''' <summary>
    ''' Returns its own literal; the ProductBuild constant is not used here.
    ''' </summary>
    Public ReadOnly Property ProgramBuildNo() As String
        Get
            Return "0001"
        End Get
    End Property

    Private FProgramPath As String
    Public Property ProgramPath() As String
        Get
            Return FProgramPath
        End Get
        Set(ByVal value As String)
            FProgramPath = value
        End Set
    End Property

    ''' <summary>
    ''' Being Protected, the constructor is reached only through Instance. It captures the
    ''' executable path once, and RunUpdateScript later takes the script folder from it.
    ''' </summary>
    Protected Sub New()
        ProgramPath = System.Windows.Forms.Application.ExecutablePath
    End Sub

    ''' <summary>
    ''' Created on the first call; later calls return the same object.
    ''' </summary>
    Public Shared Function Instance() As SmartUpdaterInfo
        If FInstance Is Nothing Then
            FInstance = New SmartUpdaterInfo()
        End If
        Return FInstance
    End Function

    ''' <summary>
    ''' Gives key=value pairs joined by semicolons, for example
    ''' "ProgramName=SmartIMSSocket;ProgramVersion=&lt;ProductVersion&gt;;ProgramBuild=0001;ProgramPath=&lt;executable
    ''' path&gt;".
    ''' </summary>
    Public Function getProgramCommand() As String
        Return String.Format("{0}={1};{2}={3};{4}={5};{6}={7}", ParamProgramName, ProgramName, ParamProgramVersion, ProgramVersion, _
                             ParamProgramBuildNo, ProgramBuildNo, ParamProgramPath, ProgramPath)
    End Function


    ''' <summary>
    ''' Kills every process named SmartUpdater and waits for each one to exit, so none is left
    ''' running when the next one starts.
    ''' </summary>
    Public Shared Sub KillSmartUpdater()
        Dim updaterProcesses As Process() = System.Diagnostics.Process.GetProcessesByName("SmartUpdater")
        Dim p As New Process()
        For Each p In updaterProcesses
            p.Kill()
            p.WaitForExit()

        Next
    End Sub
    ''' <summary>
    ''' Any failure to start, not only a missing file, is shown in a message box and not rethrown.
    ''' </summary>
    Public Shared Sub OpenSmartUpdater()
        KillSmartUpdater()
        Try
            Diagnostics.Process.Start(SmartUpdaterInfo.SmartUpdaterPath, Instance.getProgramCommand)
        Catch ex As Exception
            MessageBox.Show(ex.Message(), "SmartUpdater.exe Not Found", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The IF NOT EXISTS guard makes repeat calls harmless. The column defaults IsScriptRun 'N' and
    ''' ScriptRunCount 0 mean a newly inserted row is picked up by RunUpdateScript. The key is
    ''' product name, version, build and script sequence.
    ''' </summary>
    Public Shared Sub CreateSmartUpdaterTableToDB()
        Dim lErrMsgList As New EldeNixErrMsgList
        Try
            Dim lSQL As New System.Text.StringBuilder()
            lSQL.AppendLine("IF not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[AcSmartUpdater]') and OBJECTPROPERTY(id, N'IsUserTable') = 1)")
            lSQL.AppendLine("BEGIN")
            lSQL.AppendLine("CREATE TABLE [dbo].[AcSmartUpdater](")
            lSQL.AppendLine("[ProductName] [nvarchar](50) NOT NULL,")
            lSQL.AppendLine("[ProductVersion] [nvarchar](20) NOT NULL,")
            lSQL.AppendLine("[ProductBuild] [nvarchar](10) NOT NULL,")
            lSQL.AppendLine("[ScriptSeq] [int] NOT NULL DEFAULT ((1)),")
            lSQL.AppendLine("[ScriptFileName] [nvarchar](50) NOT NULL,")
            lSQL.AppendLine("[IsScriptRun] [nvarchar](1) NOT NULL DEFAULT (N'N'),")
            lSQL.AppendLine("[ScriptRunCount] [int] NOT NULL DEFAULT ((0)),")
            lSQL.AppendLine("[IsScriptRunHasError] [nvarchar](1) NOT NULL DEFAULT (N'N'),")
            lSQL.AppendLine("[ScriptRunDate] [datetime] NULL,")
            lSQL.AppendLine("[ErrorLog] [nvarchar](4000) NULL,")
            lSQL.AppendLine("CONSTRAINT [PK_AcSmartUpdater] PRIMARY KEY CLUSTERED")
            lSQL.AppendLine("(")
            lSQL.AppendLine("[ProductName] ASC,")
            lSQL.AppendLine("[ProductVersion] ASC,")
            lSQL.AppendLine("[ProductBuild] ASC,")
            lSQL.AppendLine("[ScriptSeq] ASC")
            lSQL.AppendLine(")")
            lSQL.AppendLine(") ON [PRIMARY]")
            lSQL.AppendLine("END")
            Dim lCmd As New SmartCommand(lSQL.ToString())
            lCmd.ExecuteNonQueryCommand(lErrMsgList)
            ' Errors the command reports through the list are shown here; thrown exceptions are
            ' shown by the Catch below.
            If lErrMsgList.Count > 0 Then
                MessageBox.Show(lErrMsgList.Text(), "Error on CreateSmartUpdaterTableToDB", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("Failed to execute CreateSmartUpdaterTableToDB.{0}{0}{1}", vbCrLf, ex.ToString()), "Error on CreateSmartUpdaterTableToDB", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Public Shared Sub RegisterScript()
    End Sub
    Public Shared Sub RunUpdateScript()
        Dim lErrMsgList As New EldeNixErrMsgList
        Try
            ' Only rows not yet run and with at most 3 runs recorded are chosen, ordered by
            ' ScriptSeq alone. A script that fails every time goes from count 0 to 4 over four
            ' runs and is then no longer selected.
            Dim lCmd As New SmartCommand("Select ProductName, ProductVersion, ProductBuild, ScriptSeq, ScriptFileName From AcSmartUpdater Where IsScriptRun = 'N' and ScriptRunCount <=3 ORDER BY ScriptSeq")
            Dim lDT As DataTable
            lDT = lCmd.ExecuteDataTable(lErrMsgList)
            Dim lHasError As Boolean
            For Each lDR As DataRow In lDT.Rows
                ' Script files are looked up in the folder of ProgramPath.
                Dim lFilePath As String = IO.Path.GetDirectoryName(SmartUpdaterInfo.Instance.ProgramPath) & "\" & lDR("ScriptFileName").ToString()
                ' A missing file leaves its row untouched, so it stays pending for the next run.
                If IO.File.Exists(lFilePath) Then
                    ' Splits the file at every line that holds only GO, in any case, so each
                    ' batch is sent on its own. "a" & vbLf & "GO" & vbLf & "b" becomes "a" &
                    ' vbLf and vbLf & "b".
                    Dim lSQLRegex As New System.Text.RegularExpressions.Regex("^GO(?=[ \t]*\r?$)", Text.RegularExpressions.RegexOptions.Multiline Or System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                    Dim lBatches As String() = lSQLRegex.Split(IO.File.ReadAllText(lFilePath))

                    ' A fresh list per script keeps one script's errors out of the next script's
                    ' outcome.
                    Dim lErrMsg As New EldeNixErrMsgList
                    For Each lBatch As String In lBatches
                        lCmd.SQL = lBatch
                        Try
                            ' A thrown exception stops the remaining batches of this script.
                            ' Errors reported only through the list let later batches still run.
                            lCmd.ExecuteNonQueryCommand(lErrMsg)
                        Catch ex As Exception
                            ' Command Error
                            lErrMsg.Add(ex.ToString())
                            lHasError = True
                            Exit For
                        End Try
                    Next
                    ' The script counts as successful only if no batch added any error.
                    If lErrMsg.Count = 0 Then
                        ' Run Script 成功
                        lCmd.SQL = "UPDATE AcSmartUpdater SET IsScriptRun = @IsScriptRun#s, ScriptRunCount = ScriptRunCount + 1, IsScriptRunHasError = @IsScriptRunHasError#s, ScriptRunDate=GetDate() WHERE ProductName = @ProductName#s AND ProductVersion = @ProductVersion#s AND ProductBuild = @ProductBuild#s AND ScriptSeq = @ScriptSeq#s "
                        lCmd.SetParameter("IsScriptRun", "Y")
                        lCmd.SetParameter("IsScriptRunHasError", "N")
                        lCmd.SetParameter("ProductName", lDR("ProductName").ToString())
                        lCmd.SetParameter("ProductVersion", lDR("ProductVersion").ToString())
                        lCmd.SetParameter("ProductBuild", lDR("ProductBuild").ToString())
                        lCmd.SetParameter("ScriptSeq", lDR("ScriptSeq").ToString())
                        ' Errors from this UPDATE are appended to lErrMsg but not shown.
                        lCmd.ExecuteNonQueryCommand(lErrMsg)
                    Else
                        ' 更新 Script Run Count
                        lCmd.SQL = "UPDATE AcSmartUpdater SET ScriptRunCount = ScriptRunCount + 1, IsScriptRunHasError = @IsScriptRunHasError#s, ErrorLog = @ErrorLog#s, ScriptRunDate=GetDate() WHERE ProductName = @ProductName#s AND ProductVersion = @ProductVersion#s AND ProductBuild = @ProductBuild#s AND ScriptSeq = @ScriptSeq#s "
                        ' On failure IsScriptRun stays 'N', so the row is retried on later runs
                        ' while its count allows. The collected error text is stored in ErrorLog.
                        lCmd.SetParameter("IsScriptRunHasError", "Y")
                        lCmd.SetParameter("ErrorLog", lErrMsg.Text)
                        lCmd.SetParameter("ProductName", lDR("ProductName").ToString())
                        lCmd.SetParameter("ProductVersion", lDR("ProductVersion").ToString())
                        lCmd.SetParameter("ProductBuild", lDR("ProductBuild").ToString())
                        lCmd.SetParameter("ScriptSeq", lDR("ScriptSeq").ToString())
                        lCmd.ExecuteNonQueryCommand(lErrMsg)
                    End If
                End If
            Next
        Catch ex As Exception
            ' An exception outside the per-batch handling, for example while reading the pending
            ' rows, ends the whole run and is shown together with any errors already listed.
            lErrMsgList.Add(ex.ToString())
            MessageBox.Show(lErrMsgList.Text(), "Failed to execute RunUpdateScript", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
