Imports System.Diagnostics
Imports System.IO.Compression

' Runs SmartUpdateTransfer.exe as an installation's helper would: from a subfolder of the
' installation, with the update folder and the program to restart on its command line.
Public Class UpdateTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own uniquely named tree under the temp folder, which Dispose
    ''' removes again.
    ''' </summary>
    ReadOnly root As String = Path.Combine(Path.GetTempPath(), "sut-" & Guid.NewGuid().ToString("N"))
    ReadOnly install As String = Path.Combine(root, "install")
    ReadOnly update As String = Path.Combine(root, "updates", "v2")

    Public Sub New()
        ' The helper runs from a subfolder of the installation, with the two files it needs copied
        ' beside it.
        Dim helper = Path.Combine(install, "smartupdatetransfer")
        Directory.CreateDirectory(helper)
        Dim exe = GetType(Global.SmartUpdateTransfer.SmartUpdateTransfer).Assembly.Location
        For Each name In {"SmartUpdateTransfer.exe", "NorraTix.dll"}
            File.Copy(Path.Combine(Path.GetDirectoryName(exe), name), Path.Combine(helper, name))
        Next
        Write(install, "app.dll", "old app")
        Write(install, "notes.txt", "old notes")
        Write(Path.Combine(install, "Report"), "kept.rpt", "customised")
        Write(update, "app.dll", "new app")
        Write(update, "extra.txt", "extra")
        Write(Path.Combine(update, "Data"), "data.xml", "<data/>")
        ' A decoy helper inside the update lets the test check that the running helper's own file
        ' is not overwritten.
        Write(Path.Combine(update, "smartupdatetransfer"), "SmartUpdateTransfer.exe", "not a program")
        ' kept.rpt also exists in the installation's Report folder, which tests that a customised
        ' report wins over its template. sales.rpt is new.
        Write(Path.Combine(update, "New Reports"), "kept.rpt", "template")
        Write(Path.Combine(update, "New Reports"), "sales.rpt", "sales template")
    End Sub

    Private Shared Sub Write(folder As String, name As String, text As String)
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, name), text)
    End Sub

    Private Function Read(ParamArray parts As String()) As String
        Dim file = Path.Combine({install}.Concat(parts).ToArray())
        ' Returning Nothing for a missing file lets tests assert that a file was not created.
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), Nothing)
    End Function

    ' Starts the helper, waits for it to exit and for the restarted program to leave its mark.
    Private Function RunUpdate(program As String) As String
        Dim marker = Path.Combine(install, "started.txt")
        ' The restart target is a shell script that writes the path it was run under to the marker
        ' file.
        File.WriteAllText(Path.Combine(install, program), "#!/bin/sh" & vbLf & "echo ""$0"" > '" & marker & "'" & vbLf)
        Process.Start("chmod", "+x """ & Path.Combine(install, program) & """").WaitForExit()
        Dim info As New ProcessStartInfo("mono", "SmartUpdateTransfer.exe """ & update & """ " & program) With {
            .WorkingDirectory = Path.Combine(install, "smartupdatetransfer"), .UseShellExecute = False}
        ' MONO_IOMAP=all lets Mono resolve Windows-style paths without regard to case.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using helper = Process.Start(info)
            Assert.True(helper.WaitForExit(90000), "the update helper did not exit")
        End Using
        ' The restarted program may still be starting after the helper exits, so the marker is
        ' polled for up to 15 seconds.
        Dim waited = Stopwatch.StartNew()
        While Not File.Exists(marker) AndAlso waited.ElapsedMilliseconds < 15000
            Threading.Thread.Sleep(100)
        End While
        Return If(File.Exists(marker), File.ReadAllText(marker).Trim(), Nothing)
    End Function

    <Fact>
    Public Sub AppliesUpdateBacksUpAndRestartsPos()
        Dim started = RunUpdate("touchpos.exe")

        ' The full path shows that the program was restarted from the installation folder, not
        ' from the helper's folder.
        Assert.Equal(Path.Combine(install, "touchpos.exe"), started)
        ' Exactly one backup zip, named after the update folder, must sit in the updates folder
        ' rather than inside the installation.
        Dim backup = Directory.GetFiles(Path.Combine(root, "updates"), "Backup before upgrade to v2_*.zip").Single()
        Using zip = ZipFile.OpenRead(backup)
            ' Only app.dll is backed up, the one installed file the update replaces, and the
            ' archive holds its old content.
            Assert.Equal({"app.dll"}, zip.Entries.Select(Function(e) e.FullName).ToArray())
            Using reader As New StreamReader(zip.Entries(0).Open())
                Assert.Equal("old app", reader.ReadToEnd())
            End Using
        End Using
        Assert.Equal("new app", Read("app.dll"))
        Assert.Equal("extra", Read("extra.txt"))
        ' Files that are absent from the update are left alone.
        Assert.Equal("old notes", Read("notes.txt"))
        Assert.Equal("<data/>", Read("Data", "data.xml"))
        Assert.NotEqual("not a program", Read("smartupdatetransfer", "SmartUpdateTransfer.exe"))
        Assert.Equal("customised", Read("Report", "kept.rpt"))
        ' The existing report keeps its customised text, while the new template is added to
        ' Report.
        Assert.Equal("sales template", Read("Report", "sales.rpt"))
    End Sub

    <Fact>
    Public Sub OtherProgramsGetNoNewReports()
        Dim started = RunUpdate("smartims.exe")

        Assert.Equal(Path.Combine(install, "smartims.exe"), started)
        Assert.Equal("new app", Read("app.dll"))
        ' For a program other than touchpos.exe the update still applies, but no template reaches
        ' Report.
        Assert.Null(Read("Report", "sales.rpt"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(root, True)
    End Sub
End Class
