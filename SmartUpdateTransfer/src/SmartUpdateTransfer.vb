''' <summary>
''' Copies an update from a folder given on the command line over the installed program, then
''' restarts that program. When the form is shown, it reads the origin folder and the program's file
''' name as arguments. It takes the installed folder to be the parent of the folder the updater
''' starts from. Before copying, it zips the installed copies of the files found at the top level of
''' the origin folder. It then copies the whole origin tree over the installed folder, adds new
''' report files for three named programs, launches the program and exits. Any error shows a message
''' and exits without restarting.
''' </summary>
Public Class SmartUpdateTransfer


    ''' <summary>
    ''' Keeps everything up to and including the last directory separator, so "C:\app\bin\x.dll"
    ''' gives "C:\app\bin\". With no separator, LastIndexOfAny returns -1, pos becomes 0 and the
    ''' result is an empty string.
    ''' </summary>
    Public Function FolderFromFileName(ByVal FileFullPath As String) As String
        Dim pos As Integer = FileFullPath.LastIndexOfAny(System.IO.Path.DirectorySeparatorChar.ToString.ToCharArray)
        pos += 1
        Return FileFullPath.Substring(0, pos)
    End Function
    ''' <summary>
    ''' Returns only the name of the file's immediate parent folder, so "C:\app\bin\x.dll" gives
    ''' "bin".
    ''' </summary>
    Public Function LastFolderNameFromFileName(ByVal FileFullPath As String) As String
        FileFullPath = IO.Directory.GetParent(FileFullPath).ToString
        Dim pos As Integer = FileFullPath.LastIndexOfAny(System.IO.Path.DirectorySeparatorChar.ToString.ToCharArray)
        pos += 1
        Return FileFullPath.Substring(pos, FileFullPath.Length - pos)
    End Function

    Private Sub SmartUpdateTransfer_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            lblStatus.Text = "Starting Smart Update Transfer..."
            ' DoEvents lets the label repaint, since all of the work below runs on the UI thread
            ' inside this handler.
            Application.DoEvents()

            ' Argument 0 is the folder holding the new files and argument 1 is the executable name
            ' to relaunch; missing arguments throw and fall to the outer Catch.
            Dim origin_folder As String = My.Application.CommandLineArgs().Item(0)
            Dim running_file As String = My.Application.CommandLineArgs().Item(1)

            Dim app_path As String = IO.Directory.GetParent(Application.StartupPath).ToString
            Text = running_file
            If running_file.ToLower = "smartimsclientsocket.exe" Then
                TopMost = False
                WindowState = FormWindowState.Minimized
            End If
            ' The trailing separator matters later, because the Replace on each file path and the
            ' "New Reports" concatenation both assume it.
            If origin_folder(origin_folder.Length - 1).ToString <> IO.Path.DirectorySeparatorChar.ToString Then
                origin_folder = origin_folder & IO.Path.DirectorySeparatorChar.ToString
            End If

            Dim origin_dir As New IO.DirectoryInfo(IO.Path.GetDirectoryName(origin_folder))
            ' Lists only the top level of the origin folder; this list decides which installed
            ' files go into the backup.
            Dim running_files() As IO.FileInfo = origin_dir.GetFiles


            If origin_folder = String.Empty Then
                MessageBox.Show("Error updating program, please try again.", "Smart Update Transfer - " & running_file, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Application.Exit()
                Return
            End If


            ' Waits 6 seconds for these three programs and 3 seconds for any other before touching
            ' any files.
            If running_file.ToLower = "touchfnb.exe" Or running_file.ToLower = "touchpos.exe" Or running_file.ToLower = "touchnpos.exe" Then
                Threading.Thread.Sleep(6000)
            Else
                Threading.Thread.Sleep(3000)
            End If


            Try
                lblStatus.Text = "Backup target update files..."
                Application.DoEvents()
                Dim backup_filename As String = "Backup before upgrade to " & origin_dir.Name & "_" & Now.ToString("yyyyMMdd_HHmmss") & ".zip"
                ' With the trailing separator, the first GetParent only drops the separator, so
                ' the zip is written beside the origin folder, not inside it.
                Dim backup_filepath As String = IO.Directory.GetParent(IO.Directory.GetParent(origin_folder).ToString).ToString & IO.Path.DirectorySeparatorChar.ToString & backup_filename

                'Backup Current File
                Using zipFile As New NorraTix.Compression.Zip
                    zipFile.Create(backup_filepath)
                    For Each current_file As IO.FileInfo In running_files
                        ' Backs up only installed files whose names also appear at the top of the
                        ' origin folder; files found only in subfolders are not backed up.
                        If IO.File.Exists(app_path & IO.Path.DirectorySeparatorChar.ToString & current_file.Name) Then
                            zipFile.AddFile(app_path & IO.Path.DirectorySeparatorChar.ToString & current_file.Name)
                        End If
                    Next
                    zipFile.Close()
                End Using
            Catch ex As Exception
                ' A failed backup stops the update before any file is overwritten.
                MessageBox.Show("Error backup file, please try again." & vbNewLine & ex.ToString, "Smart Update Transfer - " & running_file, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Application.Exit()
                Return
            End Try

            lblStatus.Text = "Applying updates..."
            Application.DoEvents()
            For Each FilesFromOrigin In System.IO.Directory.GetFiles(origin_folder, "*.*", IO.SearchOption.AllDirectories)
                ' Maps each origin path to the same relative path under app_path, so
                ' "<origin>\sub\a.dll" becomes "<app_path>\sub\a.dll".
                Dim FilesToCopy As String = FilesFromOrigin.Replace(origin_folder, app_path & IO.Path.DirectorySeparatorChar.ToString)

                If Not System.IO.Directory.Exists(FolderFromFileName(FilesToCopy)) Then
                    System.IO.Directory.CreateDirectory(FolderFromFileName(FilesToCopy))
                End If
                ' Files whose immediate parent folder is named SmartUpdateTransfer, in any letter
                ' case, are not copied.
                If LastFolderNameFromFileName(FilesToCopy).ToLower <> "smartupdatetransfer" Then
                    IO.File.Copy(FilesFromOrigin, FilesToCopy, True)
                End If
            Next

            If running_file.ToLower = "touchfnb.exe" Or running_file.ToLower = "touchpos.exe" Or running_file.ToLower = "touchnpos.exe" Then

                If System.IO.Directory.Exists(origin_folder & "New Reports") Then
                    For Each FilesReport In System.IO.Directory.GetFiles(origin_folder & "New Reports", "*.*", IO.SearchOption.AllDirectories)
                        ' Report files are flattened to their file names and copied only when no
                        ' file of that name already exists, so installed reports are never
                        ' replaced.
                        If Not System.IO.File.Exists(app_path & System.IO.Path.DirectorySeparatorChar.ToString & "Report" & System.IO.Path.DirectorySeparatorChar.ToString & System.IO.Path.GetFileName(FilesReport)) Then
                            System.IO.File.Copy(FilesReport, app_path & System.IO.Path.DirectorySeparatorChar.ToString & "Report" & System.IO.Path.DirectorySeparatorChar.ToString & System.IO.Path.GetFileName(FilesReport), True)
                        End If
                    Next

                End If
            End If

            lblStatus.Text = "Restarting program..."
            Application.DoEvents()
            ' Relaunches the program from the installed folder before this updater closes.
            Process.Start(app_path & System.IO.Path.DirectorySeparatorChar.ToString & running_file)
            Application.Exit()

        Catch ex As Exception
            MessageBox.Show("Error updating program, please try again." & vbNewLine & ex.ToString, "Smart Update Transfer", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.Exit()
        End Try
    End Sub

    Private Sub DoKill_EKAG20NT_Process()
        Try
            DoKillProcessName("Ekag20nt")
            System.Threading.Thread.Sleep(3000)
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Kills every process with this name and waits for each to end before moving to the next.
    ''' </summary>
    Private Sub DoKillProcessName(ByVal paramProcessName As String)
        Dim foundProcess() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcessesByName(paramProcessName)
        Dim killProcess As New System.Diagnostics.Process

        For Each killProcess In foundProcess
            killProcess.Kill()
            killProcess.WaitForExit()
        Next killProcess

    End Sub

End Class
