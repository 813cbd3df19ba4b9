/*
 * Drives PririTo's MainForm end to end through App, as a user would, against the test sshd. Local
 * files are written under app.Local, and entries are added by simulated drag-and-drop or through
 * dialogs. Results are checked on the server side through App.Remote. A dialog is answered by a
 * timer that is armed before the click that opens it, so the dialog is filled in and closed while
 * the click is still running. Waits use App.Until or BackUp, which pump messages until a log line
 * or state appears and fail on a timeout or an unexpected message box. Two tests start helper
 * processes and kill them in finally blocks.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Quatezo.IO;
using Xunit;

namespace PririTo.Tests
{
    // The jobs of the window, each as a user does it, against the test sshd.
    public class JobTests
    {
        /// <summary>
        /// Simulates dragging paths onto the entry panel by invoking Control's protected
        /// OnDragEnter and OnDragDrop on it. The enter must set Effect to All, showing the panel
        /// accepts a file drop, before the drop is raised with the same data.
        /// </summary>
        static void Drop(App app, params string[] paths)
        {
            var panel = app.Field<FlowLayoutPanel>("flowLayoutPanel1");
            var data = new DataObject(DataFormats.FileDrop, paths);
            // The effect starts at None, so the assertion below passes only if the panel's
            // DragEnter handler sets it.
            var enter = new DragEventArgs(data, 0, 0, 0, DragDropEffects.All, DragDropEffects.None);
            typeof(Control).GetMethod("OnDragEnter", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(panel, new object[] { enter });
            Assert.Equal(DragDropEffects.All, enter.Effect);
            typeof(Control).GetMethod("OnDragDrop", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(panel, new object[] { new DragEventArgs(data, 0, 0, 0, DragDropEffects.All, DragDropEffects.All) });
        }

        /// <summary>
        /// Fills a FolderOptionsForm and presses OK. A null path leaves the path box as the dialog
        /// opened it, which is what editing an existing entry's options needs.
        /// </summary>
        static void FolderOptions(Form form, string path, string mask, bool recursive)
        {
            if (path != null)
                App.Control<TextBox>(form, "textPath").Text = path;
            App.Control<TextBox>(form, "textFileMask").Text = mask;
            App.Control<CheckBox>(form, "checkRecursive").Checked = recursive;
            App.Control<Button>(form, "buttonOK").PerformClick();
        }

        [Fact]
        public void AddedFolderAndFilesSurviveARestart()
        {
            using (var app = new App())
            {
                string folder = Path.GetDirectoryName(app.Write("docs/a.txt", "alpha"));
                string one = app.Write("files/one.txt", "one"), two = app.Write("files/two.txt", "two");

                App.Answer<FolderOptionsForm>(form => FolderOptions(form, folder, "*.txt", true));
                app.Click("menuAddFolderButton");
                // Any visible Form other than MainForm matches, so this catches the open-file
                // dialog that menuAddFileButton shows.
                App.Answer<Form>(dialog =>
                {
                    // Mono's file dialog: both files typed in as quoted paths, then Open.
                    dialog.Controls.OfType<ComboBox>().Single(c => c.DropDownStyle == ComboBoxStyle.DropDown).Text = "\"" + one + "\" \"" + two + "\"";
                    dialog.Controls.OfType<Button>().Single(b => b.Text == "Open").PerformClick();
                });
                app.Click("menuAddFileButton");

                // Entries keep the order they were added: the folder first, then both files from
                // the one dialog.
                Assert.Equal(new[] { folder, one, two }, app.List.Select(e => e.FilePath));
                Assert.Equal(3, app.Field<FlowLayoutPanel>("flowLayoutPanel1").Controls.Count);
                // PathButton(1) is the first file's button; the buttons follow the list order.
                Assert.Contains("Never backed up.", app.PathButton(1).Text);

                // Restart disposes the window and opens a new one on the same DbPath, so the
                // checks below see what was saved to list.xml.
                app.Restart();
                var folderEntry = app.List[0];
                Assert.Equal(new[] { folder, one, two }, app.List.Select(e => e.FilePath));
                Assert.Equal("*.txt", folderEntry.FileMask);
                Assert.True(folderEntry.Recursive);
                Assert.Equal(3, app.Field<FlowLayoutPanel>("flowLayoutPanel1").Controls.Count);
            }
        }

        [Fact]
        public void DroppedPathsAreAddedOnce()
        {
            using (var app = new App())
            {
                string one = app.Write("one.txt", "one"), folder = Path.GetDirectoryName(app.Write("docs/a.txt", "a"));
                Drop(app, one, folder);
                // Dropping a path already listed must not add a second entry.
                Drop(app, one);

                Assert.Equal(new[] { one, folder }, app.List.Select(e => e.FilePath));
                // The folder's entry is marked by FileType Directory.
                Assert.Equal(FileAttributes.Directory, app.List[1].FileType);
                // Adding entries writes the list to the DbPath that App set.
                Assert.Contains(Path.Combine(app.Local, "list.xml"), Directory.GetFiles(app.Local));
            }
        }

        [Fact]
        public void BackupNowSynchronizesFoldersAndUploadsFilesShowingProgress()
        {
            using (var app = new App())
            {
                string folder = Path.GetDirectoryName(app.Write("docs/a.txt", "alpha"));
                app.Write("docs/sub/b.txt", "beta");
                // The test expects this dot-file not to be uploaded, even under a *.* mask.
                app.Write("docs/.hidden", "hidden");
                string one = app.Write("one.txt", "one");
                Drop(app, folder, one);
                // The options dialog keeps the folder's path and sets a recursive *.* mask.
                App.Answer<FolderOptionsForm>(form => FolderOptions(form, null, "*.*", true));
                app.Click(0, "options");

                var shown = new List<string>();
                // Records every text the first button shows during the run, so the passing "Backup
                // in progress..." can be checked after it has gone.
                app.PathButton(0).TextChanged += (s, e) => shown.Add(((Control)s).Text);
                bool stopShown = false;
                // stopShown latches true if the Stop item was visible at any progress event; the
                // check after the run expects it hidden again.
                app.Field<Quatezo.Net.Sftp>("sftp1").Progress += (s, e) => stopShown |= app.Field<DevComponents.DotNetBar.BaseItem>("menuStopButton").Visible;
                app.BackUp();

                Assert.Equal("alpha", File.ReadAllText(App.Remote(folder) + "/a.txt"));
                Assert.Equal("beta", File.ReadAllText(App.Remote(folder) + "/sub/b.txt"));
                Assert.False(File.Exists(App.Remote(folder) + "/.hidden"));
                Assert.Equal("one", File.ReadAllText(App.Remote(one)));
                Assert.Contains(shown, t => t.Contains("Backup in progress..."));
                Assert.True(stopShown);
                Assert.False(app.Field<DevComponents.DotNetBar.BaseItem>("menuStopButton").Visible);
                // The first button shows today's date in dddd, MMM d form after a successful run.
                Assert.Contains("Backed up " + DateTime.Now.ToString("dddd, MMM d"), app.PathButton(0).Text);
                Assert.Contains("Backed up", app.PathButton(1).Text);
                Assert.Contains("Backup complete.", app.Log);
            }
        }

        [Fact]
        public void ScheduledBackupFiresOnItsOwn()
        {
            using (var app = new App())
            {
                string one = app.Write("one.txt", "one");
                Drop(app, one);

                // Every minute from the last backup, which has never been: due at once.
                App.Answer<SettingsForm>(form =>
                {
                    App.Control<ComboBox>(form, "comboScheduleType").SelectedIndex = 0;
                    App.Control<NumericUpDown>(form, "numericInterval").Value = 1;
                    App.Control<Button>(form, "buttonOK").PerformClick();
                });
                app.Click("statusScheduleButton");

                App.Until(() => app.Log.Contains("Backup complete."));
                Assert.Contains("Scheduled backup initiated...", app.Log);
                Assert.Equal("one", File.ReadAllText(App.Remote(one)));
                // The status button shows the interval set in the dialog.
                Assert.Equal("1 mins", app.Field<DevComponents.DotNetBar.BaseItem>("statusScheduleButton").Text);
                // The schedule timer stays on after the run, so the next backup is still due.
                Assert.True(app.Field<Timer>("timerSchedule").Enabled);
            }
        }

        [Fact]
        public void RestoreBringsDeletedFilesAndFoldersBack()
        {
            using (var app = new App())
            {
                string folder = Path.GetDirectoryName(app.Write("docs/a.txt", "alpha"));
                app.Write("docs/b.txt", "beta");
                string one = app.Write("files/one.txt", "one");
                Drop(app, folder, one);
                // The folder's mask is non-recursive *.txt; both files match it.
                App.Answer<FolderOptionsForm>(form => FolderOptions(form, null, "*.txt", false));
                app.Click(0, "options");
                app.BackUp();

                Directory.Delete(folder, true);
                File.Delete(one);
                // The folder's restore runs to completion before the file's is started.
                app.Click(0, "restore");
                App.Until(() => app.State == "Ready");
                app.Click(1, "restore");
                // The wait is also on the file, so a Ready read before the second restore has
                // begun does not end it.
                App.Until(() => app.State == "Ready" && File.Exists(one));

                Assert.Equal("alpha", File.ReadAllText(folder + "/a.txt"));
                Assert.Equal("beta", File.ReadAllText(folder + "/b.txt"));
                Assert.Equal("one", File.ReadAllText(one));
            }
        }

        [Fact]
        public void PausedEntriesAreLeftOutUntilResumed()
        {
            using (var app = new App())
            {
                string one = app.Write("one.txt", "one");
                Drop(app, one);
                // The pause item toggles: this click pauses, and the same click below resumes.
                app.Click(0, "pause");
                Assert.False(app.List[0].Enabled);
                Assert.Contains("Paused.", app.PathButton(0).Text);
                // SubItems[1] is the pause item, whose text becomes Resume while the entry is
                // paused.
                Assert.Equal("Resume", app.PathButton(0).SubItems[1].Text);

                app.BackUp();
                // A backup with the only entry paused leaves nothing on the server.
                Assert.False(File.Exists(App.Remote(one)));

                app.Click(0, "pause");
                app.BackUp();
                Assert.True(app.List[0].Enabled);
                Assert.Equal("one", File.ReadAllText(App.Remote(one)));
            }
        }

        [Fact]
        public void RemovingWithItsBackupDeletesTheRemoteCopyAfterTheNextBackup()
        {
            using (var app = new App())
            {
                string folder = Path.GetDirectoryName(app.Write("docs/a.txt", "alpha"));
                string one = app.Write("one.txt", "one"), two = app.Write("two.txt", "two");
                Drop(app, folder, one, two);
                app.BackUp();

                // Entry 1 goes before entry 0 because item names carry the index. With [folder,
                // one, two], removing 1 takes one and leaves [folder, two]; removing 0 then takes
                // folder and leaves [two]. Taking 0 first would have moved one to index 0.
                foreach (int entry in new[] { 1, 0 })
                {
                    App.Answer<RemoveConfirmForm>(form =>
                    {
                        App.Control<CheckBox>(form, "checkRemoveBackup").Checked = true;
                        App.Control<Button>(form, "buttonRemove").PerformClick();
                    });
                    app.Click(entry, "remove");
                }
                Assert.Equal(new[] { two }, app.List.Select(e => e.FilePath));
                // Removing does not delete the remote copy at once; it waits in the remove pile.
                Assert.True(File.Exists(App.Remote(one)));

                // The restart shows the pile outlives the window through pile.xml; the next backup
                // empties it and deletes both remote copies.
                app.Restart();
                app.BackUp();
                Assert.False(File.Exists(App.Remote(one)));
                Assert.False(Directory.Exists(App.Remote(folder)));
                Assert.True(File.Exists(App.Remote(two)));
                Assert.Empty(app.Field<List<PathEntry>>("_removePile"));
                Assert.DoesNotContain("one.txt", File.ReadAllText(Path.Combine(app.Local, "pile.xml")));
            }
        }

        [Fact]
        public void FolderOptionsChangeWhatIsBackedUp()
        {
            using (var app = new App())
            {
                string folder = Path.GetDirectoryName(app.Write("docs/a.txt", "alpha"));
                app.Write("docs/b.log", "log");
                app.Write("docs/sub/c.txt", "gamma");
                Drop(app, folder);
                App.Answer<FolderOptionsForm>(form => FolderOptions(form, null, "*.txt", false));
                app.Click(0, "options");
                Assert.Equal("*.txt", app.List[0].FileMask);
                // Changing options rewrites list.xml at once, not only at the next backup.
                Assert.Contains("*.txt", File.ReadAllText(Path.Combine(app.Local, "list.xml")));

                app.BackUp();

                Assert.True(File.Exists(App.Remote(folder) + "/a.txt"));
                Assert.False(File.Exists(App.Remote(folder) + "/b.log"));
                // Non-recursive, so the sub folder is never created on the server.
                Assert.False(Directory.Exists(App.Remote(folder) + "/sub"));
            }
        }

        // OK on an empty path shows a message owned by the dialog; once it is closed, the folder is
        // typed in and OK pressed.
        static void AnswerAfterTheMessage(string folder, List<Form> answered)
        {
            // Ticks every 50 ms. It waits while a message box is visible, so it acts only on a
            // FolderOptionsForm that is free to use.
            var timer = new Timer { Interval = 50 };
            timer.Tick += (s, e) =>
            {
                var form = Application.OpenForms.OfType<FolderOptionsForm>().FirstOrDefault(f => f.Visible);
                if (form == null || Application.OpenForms.Cast<Form>().Any(f => f.Visible && f.GetType().Name == "MessageBoxForm"))
                    return;
                // A dialog met before has already had its empty OK and the message that follows;
                // now it gets the real folder, and the timer stops.
                if (answered.Contains(form))
                {
                    timer.Stop();
                    FolderOptions(form, folder, "*.*", true);
                    return;
                }
                answered.Add(form);
                // The empty-path OK is posted with BeginInvoke, so the tick returns before OK
                // shows its message box. The dialog is recorded in answered, which both calls
                // share so the test can count the dialogs.
                form.BeginInvoke((Action)(() => FolderOptions(form, "", "*.*", true)));
            };
            timer.Start();
        }

        [Fact]
        public void FolderOptionsDialogsAreDisposedAfterTheirMessage()
        {
            using (var app = new App())
            {
                string folder = Path.GetDirectoryName(app.Write("docs/a.txt", "alpha"));
                var dialogs = new List<Form>();
                // The first dialog comes from Add Folder; the second, armed below, from the new
                // entry's Options.
                AnswerAfterTheMessage(folder, dialogs);
                app.Click("menuAddFolderButton");
                AnswerAfterTheMessage(folder, dialogs);
                app.Click(0, "options");

                // Only one entry, so the options dialog edited it rather than adding one.
                Assert.Equal(new[] { folder }, app.List.Select(e => e.FilePath));
                // Left undisposed, a dialog was disposed later by Mono's finalizer thread, through
                // the message box it owned, and that ended the program.
                Assert.Equal(2, dialogs.Count(f => f.IsDisposed));
            }
        }

        [Fact]
        public void SettingsDialogSavesTheAccount()
        {
            using (var app = new App())
            {
                // The server is cleared first, so the saved value below can only come from the
                // dialog.
                App.Setting("AccountServer", "");
                App.Answer<SettingsForm>(form =>
                {
                    App.Control<TextBox>(form, "textServer").Text = "127.0.0.1";
                    App.Control<NumericUpDown>(form, "numericPort").Value = Server.Port;
                    App.Control<TextBox>(form, "textUsername").Text = Server.User;
                    App.Control<TextBox>(form, "textPassword").Text = Server.Password;
                    // Index 4 of the schedule combo is the one stored as ONDEMAND, as the
                    // assertions below show.
                    App.Control<ComboBox>(form, "comboScheduleType").SelectedIndex = 4;
                    App.Control<Button>(form, "buttonOK").PerformClick();
                });
                app.Click("menuSettingsButton");

                // Reload rereads the settings file, so the assertions see what the dialog saved
                // rather than only the values in memory.
                App.Settings.GetType().GetMethod("Reload").Invoke(App.Settings, null);
                Assert.Equal("127.0.0.1", App.Setting("AccountServer"));
                Assert.Equal(Server.Port, App.Setting("AccountPort"));
                Assert.Equal(Server.Password, App.Setting("AccountPassword"));
                Assert.Equal("ONDEMAND", App.Setting("ScheduleType"));
                Assert.Equal("Unscheduled", app.Field<DevComponents.DotNetBar.BaseItem>("statusScheduleButton").Text);
            }
        }

        [Fact]
        public void LogWindowShowsTheLogWhileABackupRuns()
        {
            using (var app = new App())
            {
                Drop(app, app.Write("one.txt", "one"));
                // Clicking the left status label shows the log window, which already holds the
                // startup lines.
                app.Click("statusSpacerLeftLabel");
                var log = app.Field<LogForm>("_logForm");
                Assert.True(log.Visible);
                Assert.Contains("Determining backup schedule...", log.textBox1.Text);

                app.BackUp();
                // The log carries the SFTP protocol trace as well as the program's own messages.
                Assert.Contains("COMMAND:  SSH_FXP_INIT", log.textBox1.Text);
                Assert.Contains("Upload completed.", log.textBox1.Text);

                // Closing the log window hides it but keeps the same form, which the next click
                // shows again.
                log.Close();
                Assert.False(log.Visible);
                Assert.False(log.IsDisposed);
                app.Click("statusSpacerLeftLabel");
                Assert.True(log.Visible);
            }
        }

        // Lists a 30 MB file and, once its upload has begun, clicks the item; tells whether it has.
        static Func<bool> ClickWhileABigFileUploads(App app, string item, out string big)
        {
            // 30,000,000 zero bytes, enough that the upload is still running when the queued click
            // is handled.
            string file = big = Path.Combine(app.Local, "big.bin");
            File.WriteAllBytes(file, new byte[30000000]);
            Drop(app, file);
            bool clicked = false;
            // Only the first Uploading event clicks. BeginInvoke runs the click on the window's
            // thread after the current progress event returns.
            app.Field<Quatezo.Net.Sftp>("sftp1").Progress += (s, e) =>
            {
                if (e.State == TransferState.Uploading && !clicked)
                {
                    clicked = true;
                    app.Form.BeginInvoke(new Action(() => app.Click(item)));
                }
            };
            // The caller gets a check of whether the click has happened yet.
            return () => clicked;
        }

        [Fact]
        public void StopCancelsARunningBackup()
        {
            using (var app = new App())
            {
                string big;
                ClickWhileABigFileUploads(app, "menuStopButton", out big);
                var sftp = app.Field<Quatezo.Net.Sftp>("sftp1");
                app.Click("menuBackupNowButton");
                App.Until(() => app.Log.Contains("Backup incomplete."));

                Assert.Contains("Cancelling Operations...", app.Log);
                Assert.False(sftp.IsConnected);
                // A remote copy shorter than the 30,000,000 bytes written shows the upload was cut
                // off.
                Assert.True(new FileInfo(App.Remote(big)).Length < 30000000);
                Assert.False(app.Field<DevComponents.DotNetBar.BaseItem>("menuStopButton").Visible);
            }
        }

        [Fact]
        public void BackupNowDuringABackupLetsItRunAlone()
        {
            using (var app = new App())
            {
                string big;
                Func<bool> clicked = ClickWhileABigFileUploads(app, "menuBackupNowButton", out big);
                app.BackUp();

                Assert.True(clicked());
                // A single "Backing up file" line shows the second Backup Now did not start
                // another run.
                Assert.Single(app.Log.Split('\n'), line => line.Contains("Backing up file"));
                Assert.Contains("Backup complete.", app.Log);
                // The whole file arrived, so the first run was not disturbed by the click.
                Assert.Equal(30000000, new FileInfo(App.Remote(big)).Length);
            }
        }

        [Fact]
        public void AScheduledBackupThatCannotConnectIsScheduledAgain()
        {
            using (var app = new App())
            {
                Drop(app, app.Write("one.txt", "one"));
                // Port 0 lets the system choose a free port. Stopping the listener leaves nothing
                // on it, so each connection attempt fails.
                var unused = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
                unused.Start();
                App.Setting("AccountPort", ((System.Net.IPEndPoint)unused.LocalEndpoint).Port);
                unused.Stop();
                App.Setting("ScheduleType", "REALTIME");
                App.Setting("ScheduleRealtimeInterval", 1);
                App.Setting("LastBackupDate", DateTime.Now);
                // SetSchedule is called by reflection to apply the REALTIME settings just written.
                app.Call("SetSchedule");
                // Due now, and at the last connection attempt: the message box comes at once.
                typeof(MainForm).GetField("_nextBackupDate", BindingFlags.Instance | BindingFlags.NonPublic).SetValue(app.Form, DateTime.MinValue);
                typeof(MainForm).GetField("_connectionAttempts", BindingFlags.Instance | BindingFlags.NonPublic).SetValue(app.Form, 5);

                var timer = app.Field<Timer>("timerSchedule");
                DateTime end = DateTime.Now.AddSeconds(60);
                // A plain loop, not App.Until, because Until fails on any message box and a
                // connection failure brings one here. It gives up after 60 s and leaves the
                // outcome to the assertions below.
                while (!(app.Log.Contains("Connection failed") && timer.Enabled) && DateTime.Now < end)
                    App.Pump(1);

                Assert.Contains("Scheduled backup initiated...", app.Log);
                Assert.True(timer.Enabled);
                // The failed run pushed the next backup date into the future instead of leaving it
                // due.
                Assert.True(app.Field<DateTime>("_nextBackupDate") > DateTime.Now);
            }
        }

        [Fact]
        public void IdleConnectionDisconnectsByItself()
        {
            using (var app = new App())
            {
                // Set before the backup, so the connection left open after it closes on its own
                // within seconds.
                App.Setting("AutoDisconnectSeconds", 2);
                Drop(app, app.Write("one.txt", "one"));
                app.BackUp();
                var sftp = app.Field<Quatezo.Net.Sftp>("sftp1");
                Assert.True(sftp.IsConnected);

                // Waits up to 20 s for the idle disconnect, which must log no failure.
                App.Until(() => !sftp.IsConnected, 20);
                Assert.Contains("Disconnecting...", app.Log);
                Assert.DoesNotContain("Disconnect failed", app.Log);
            }
        }

        [Fact]
        public void WindowGoesToTheTrayAndComesBack()
        {
            // Minimizing needs a window manager on the display: openbox, for this test only.
            var start = new ProcessStartInfo("openbox") { UseShellExecute = false };
            // Points openbox's cache folder at the temp folder.
            start.EnvironmentVariables["XDG_CACHE_HOME"] = Path.GetTempPath();
            using (var windowManager = Process.Start(start))
            using (var app = new App())
            {
                try
                {
                    // GetProcessById throws if openbox has already exited, which fails the wait at
                    // once.
                    App.Until(() => app.Form.WindowState == FormWindowState.Normal && Process.GetProcessById(windowManager.Id) != null);
                    App.Pump(200);
                    // Closing the window hides and minimizes it to the tray instead of disposing
                    // it.
                    app.Form.Close();
                    App.Until(() => !app.Form.Visible, 20);
                    Assert.False(app.Form.IsDisposed);
                    Assert.Equal(FormWindowState.Minimized, app.Form.WindowState);
                    Assert.True(app.Field<NotifyIcon>("notifyIcon1").Visible);

                    // Calls the tray icon's handler directly, with a null sender and a left click,
                    // to bring the window back.
                    app.Call("notifyIcon1_MouseUp", null, new MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0));
                    App.Until(() => app.Form.Visible && app.Form.WindowState == FormWindowState.Normal, 20);
                    App.Pump(50);
                    Assert.True(app.Form.Visible);
                    Assert.True(app.Field<DevComponents.DotNetBar.Bar>("bar1").Visible);

                    // A shutdown close must not be cancelled, unlike the user's close above.
                    var shutdown = new FormClosingEventArgs(CloseReason.WindowsShutDown, false);
                    app.Call("MainForm_FormClosing", null, shutdown);
                    Assert.False(shutdown.Cancel);
                }
                finally
                {
                    windowManager.Kill();
                }
            }
        }

        [Fact]
        public void ExitFromTheTrayMenuEndsTheProgram()
        {
            // The program in a process of its own, which clicks Exit in the tray menu at once.
            string folder = Path.GetDirectoryName(typeof(MainForm).Assembly.Location), home = Path.Combine(Path.GetTempPath(), "pririto-exit-" + Guid.NewGuid().ToString("N"));
            // The executable is written next to PririTo.exe and DevComponents.DotNetBar.dll, the
            // assemblies it references.
            string exe = Path.Combine(folder, Path.GetFileName(home) + ".exe");
            // Exit(1) runs only if the Exit click did not end the process, so the exit-code check
            // tells the two apart.
            const string source = @"using System.Reflection; using System.Windows.Forms;
                static class Exit { static void Main() {
                    var form = new PririTo.MainForm(); form.Show(); Application.DoEvents();
                    ((ToolStripMenuItem)typeof(PririTo.MainForm).GetField(""exitToolStripMenuItem"", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(form)).PerformClick();
                    System.Environment.Exit(1); } }";
            var options = new System.CodeDom.Compiler.CompilerParameters(new[] { "System.dll", "System.Windows.Forms.dll", Path.Combine(folder, "PririTo.exe"), Path.Combine(folder, "DevComponents.DotNetBar.dll") }, exe) { GenerateExecutable = true };
            var compiled = new Microsoft.CSharp.CSharpCodeProvider().CompileAssemblyFromSource(options, source);
            // Only errors fail the build; warnings are ignored.
            Assert.Empty(compiled.Errors.Cast<System.CodeDom.Compiler.CompilerError>().Where(e => !e.IsWarning));
            var start = new ProcessStartInfo("mono", exe) { UseShellExecute = false };
            Directory.CreateDirectory(home);
            // HOME and XDG_DATA_HOME point at a new folder, so the child's settings and its
            // BELLERO folder go there instead of the user's.
            start.EnvironmentVariables["HOME"] = home;
            start.EnvironmentVariables["XDG_DATA_HOME"] = home;
            // Its tray icon docks in a tray: trayer's, for this test only.
            var tray = Process.Start(new ProcessStartInfo("trayer") { UseShellExecute = false });
            try
            {
                // 200 pumps of about 5 ms give trayer time to start before the program's icon
                // looks for a tray.
                App.Pump(200);
                using (var program = Process.Start(start))
                {
                    // The program is killed if it has not ended within 60 s, so the assertion can
                    // report instead of hanging.
                    bool ended = program.WaitForExit(60000);
                    if (!ended)
                        program.Kill();
                    Assert.True(ended, "the program is still running");
                    Assert.Equal(0, program.ExitCode);
                }
            }
            finally
            {
                // Cleanup runs whether or not the program ended: trayer is killed, and the
                // executable and home folder are deleted.
                tray.Kill();
                File.Delete(exe);
                Directory.Delete(home, true);
            }
        }
    }
}
