using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Linq.Expressions;
using System.Net.NetworkInformation;
using System.Windows.Forms;
using Microsoft.Win32;
using System.Diagnostics;
using System.Xml.Serialization;
using DevComponents.AdvTree;
using System.Threading;
using Quatezo;
using Quatezo.IO;
using Quatezo.Net;
using DevComponents.DotNetBar;

namespace PririTo
{
    public partial class MainForm : Office2007RibbonForm
    {
        /// <summary>
        /// Bounds the retries. Connect retries a failed ping while _connectionAttempts is at most
        /// 5, and sftp1_ConnectCompleted retries a failed connect while it is below 5. Both paths
        /// share the same counter.
        /// </summary>
        private const int MAX_CONNECTION_ATTEMPTS   = 5;

        #region Class Variables

        /// <summary>
        /// The entries to back up. An entry's index here is also its button's index in
        /// flowLayoutPanel1.Controls and the Tag on that button and its sub-items, because
        /// PopulatePathButtons builds the buttons in list order. LoadDatabase replaces the whole
        /// list.
        /// </summary>
        private List<PathEntry>                             _db                     = new List<PathEntry>();
        /// <summary>
        /// A window that collects every logged line. It stays hidden until the status bar label is
        /// clicked.
        /// </summary>
        private LogForm                                     _logForm                = new LogForm();
        /// <summary>
        /// Set to the current time each time a backup or restore of an entry begins.
        /// </summary>
        private DateTime                                        _operationStartTime     = DateTime.MinValue;
        /// <summary>
        /// The name of the file being transferred, taken from the Progress event. ParseProgress
        /// shows it trimmed to 35 characters.
        /// </summary>
        private string                                        _backupFileName         = "";
        /// <summary>
        /// Stays at MaxValue until SetSchedule computes a time. While it is MaxValue, timerSchedule
        /// never fires a backup, and every enabled entry passes the LastUpdate test in
        /// InitiateBackup.
        /// </summary>
        private DateTime                                 _nextBackupDate         = DateTime.MaxValue;
        /// <summary>
        /// Starts at 1. It is set back to 1 after a successful connect and whenever the retries
        /// give up.
        /// </summary>
        private int                                     _connectionAttempts     = 1;
        /// <summary>
        /// Gates the work. PerformDuties returns while a backup or restore runs, and InitiateBackup
        /// and InitiateRestore wait until the state is Ready or NotConnected.
        /// </summary>
        private ConnectionState                   _state;
        /// <summary>
        /// Set by timerRefresh every three seconds and by sftp1_SynchronizeCompleted. A wait loop
        /// redraws the current entry's button when it sees the flag and then clears it.
        /// </summary>
        private bool                                    _refreshButtons         = false;
        private DateTime                                    _disconnectTime         = DateTime.MinValue;
        private List<PathEntry>                             _removePile             = new List<PathEntry>();
        /// <summary>
        /// The last TransferState reported by the Progress event. ParseProgress uses it to pick
        /// which progress line to show.
        /// </summary>
        private TransferState                     _xferState;
        /// <summary>
        /// The total shown in "Comparing x of y" for folders. InitiateBackup counts the local
        /// entries, and InitiateRestore sets a fixed 10.
        /// </summary>
        private int                                     _backupFileCount        = 0;
        /// <summary>
        /// Incremented by sftp1_Progress each time a file starts. It is reset to 0 before each
        /// synchronize.
        /// </summary>
        private int                                     _backupFileIndex        = 0;
        /// <summary>
        /// The entry chosen for restore. It is kept in a field so that, after a connect and
        /// authenticate, PerformDuties can call InitiateRestore again for the same entry.
        /// </summary>
        private PathEntry                                   _restorePath            = null;
        /// <summary>
        /// True from the start of a restore until its wait loop ends. It routes PerformDuties to
        /// InitiateRestore, and it keeps the completion handlers from setting LastUpdate or
        /// clearing _backupSuccessful.
        /// </summary>
        private bool                                    _isRestoring           = false;
        /// <summary>
        /// Set to true at the start of each InitiateBackup and cleared by any failure. Its value
        /// decides how LastBackupDate moves afterwards.
        /// </summary>
        private bool                                    _backupSuccessful       = false;
        private bool                                    _exit                   = false;

        /// <summary>
        /// The last bounds and window state seen while the window was not minimized.
        /// MainForm_Resize and MainForm_LocationChanged capture them, and SaveFormLocation stores
        /// them.
        /// </summary>
        private Rectangle                               _formBounds;
        private FormWindowState                         _formState;

        #endregion Class Variables


        #region Constructor(s)

        public MainForm()
        {
            // With this set to false, WinForms does not throw InvalidOperationException when a
            // control is used from a thread other than the one that created it.
            CheckForIllegalCrossThreadCalls = false;
            InitializeComponent();
        }

        #endregion Constructor(s)


        #region Event Handlers

        /// <summary>
        /// Outputs a message to the log.
        /// </summary>
        /// <param name="msg"></param>
        private void Log(string msg)
        {
            // Messages sent this way also go to the status bar and the tray tooltip.
            Log(msg, true);
        }
        /// <summary>
        /// Outputs a message to the log.
        /// </summary>
        /// <param name="msg"></param>
        private void Log(string msg, bool showInStatusBar)
        {
            // The Sftp component raises its progress, sync and command events on its own thread;
            // their messages are written by the window's thread, which that thread waits for.
            if (InvokeRequired)
            {
                Invoke(new Action<string, bool>(Log), msg, showInStatusBar);
                return;
            }

            if (showInStatusBar)
            {
                // The tray tooltip is limited to 63 characters. The prefix is 22 characters, so a
                // 50-character message gives 72, and that becomes the first 60 characters plus
                // "...", which is 63.
                string text = "Simple Safe Storage - " + msg;
                if (text.Length > 63)
                    text = text.Substring(0, 60) + "...";

                notifyIcon1.Text = text;

                statusSpacerLeftLabel.Text = msg;
                statusSpacerLeftLabel.Refresh();
            }

            // The line is appended by reassigning the whole Text, with a 24-hour timestamp such as
            // "14:05:09.123 > ".
            _logForm.textBox1.Text += DateTime.Now.ToString("H:mm:ss.fff > ") + msg + "\r\n";

            // The log window scrolls to the newest line only while it is visible.
            if (_logForm.Visible)
            {
                _logForm.textBox1.SelectionStart = _logForm.textBox1.TextLength;
                _logForm.textBox1.ScrollToCaret();
            }
        }

        /// <summary>
        /// Loads the Safety Storage database into memory
        /// </summary>
        private void Main_Load(object sender, EventArgs e)
        {
            // The order matters: PopulatePathButtons needs the loaded _db. If any step throws, the
            // message box is shown and the later steps are skipped, so no schedule is set.
            try
            {
                SetFormLocation();
                LoadDatabase();
                PopulatePathButtons();
                SetSchedule();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message + "\nPlease restart application. If problem persists, re-install application.", "Error Loading Database", MessageBoxButtons.OK);
            }
        }

        /// <summary>
        /// A stored width of zero, as in settings never saved, leaves the designer's size and
        /// position.
        /// </summary>
        private void SetFormLocation()
        {
            if (Properties.Settings.Default.FormWidth == 0 && Properties.Settings.Default.FormWidth == 0)
                return;

            Left = Properties.Settings.Default.FormLeft;
            Top = Properties.Settings.Default.FormTop;
            Width = Properties.Settings.Default.FormWidth;
            Height = Properties.Settings.Default.FormHeight;
        }

        /// <summary>
        /// Writes the last captured normal bounds, and the window state as its enum name such as
        /// "Normal", then saves the settings.
        /// </summary>
        private void SaveFormLocation()
        {
            Properties.Settings.Default.FormWidth = _formBounds.Width;
            Properties.Settings.Default.FormHeight = _formBounds.Height;
            Properties.Settings.Default.FormLeft = _formBounds.Left;
            Properties.Settings.Default.FormTop = _formBounds.Top;
            Properties.Settings.Default.FormWindowState = _formState.ToString();
            Properties.Settings.Default.Save();
        }

        private void CheckQuota()
        {
            Log("Checking Quota...");
            Log("Not yet implemented.");
        }

        /// <summary>
        /// Shows the Settings form to customize the backup schedule
        /// </summary>
        private void menuSettingsButton_Click(object sender, EventArgs e)
        {
            // The dialog is modal. The schedule is recomputed afterwards because its settings may
            // have changed.
            var form = new SettingsForm();
            form.ShowDialog(this);
            form.Dispose();
            SetSchedule();
        }

        /// <summary>
        /// Determines the next backup date and time
        /// </summary>
        private void SetSchedule()
        {
            // The timer is stopped first so that an old deadline cannot fire during the
            // recalculation. It is started again only when a non-zero delay is found.
            timerSchedule.Stop();

            // A delay of zero means no timer. This happens for ONDEMAND, for any ScheduleType not
            // listed, or when an exception is thrown before a case sets the delay.
            TimeSpan diff = TimeSpan.Zero;
            try
            {
                Log("Determining backup schedule...", false);

                DateTime scheduleTime, scheduleDate;
                switch (Properties.Settings.Default.ScheduleType)
                {
                    case "REALTIME":
                        // The interval is in minutes. For example, 240 gives a four-hour TimeSpan
                        // and the text "240 mins".
                        diff = new TimeSpan(0, Properties.Settings.Default.ScheduleRealtimeInterval, 0);
                        statusScheduleButton.Text = Properties.Settings.Default.ScheduleRealtimeInterval + " mins";
                        break;

                    case "DAILY":
                        // Today's date plus the stored time. For example, with a time of 08:00 and
                        // the clock at 10:30, today's time has passed, so tomorrow at 08:00 is
                        // used, and the delay is 21.5 hours.
                        scheduleTime = DateTime.Parse(DateTime.Today.ToShortDateString() + " " + Properties.Settings.Default.ScheduleTime);
                        if (scheduleTime < DateTime.Now)
                            scheduleTime = scheduleTime.AddDays(1);

                        diff = scheduleTime - DateTime.Now;

                        statusScheduleButton.Text = scheduleTime.ToString("h:mm tt");

                        break;

                    case "WEEKLY":
                        //next backup is the day+time scheduled - current day.
                        int days = (Properties.Settings.Default.ScheduleDay - (int)DateTime.Now.DayOfWeek + 7) % 7;
                        // ScheduleDay is compared with DayOfWeek, where Sunday is 0. For example,
                        // with ScheduleDay 1 on a Thursday (4), (1 - 4 + 7) % 7 gives 4 days,
                        // which is the coming Monday. The same weekday gives 0 days, and if that
                        // time has already passed, a week is added.
                        DateTime nextweek = DateTime.Today.AddDays(days);

                        scheduleDate = DateTime.Parse(nextweek.ToShortDateString() + " " + Properties.Settings.Default.ScheduleTime);
                        if (scheduleDate < DateTime.Now)
                            scheduleDate = scheduleDate.AddDays(7);

                        diff = scheduleDate - DateTime.Now;

                        statusScheduleButton.Text = scheduleDate.ToString("ddd, h:mm tt");

                        break;

                    case "MONTHLY":
                        // This month's day and time, or next month's once it has passed. The date
                        // is written and parsed in the current culture's order, and a day that the
                        // month lacks is its last day.
                        DateTime month = DateTime.Today.AddDays(1 - DateTime.Today.Day);
                        // For example, on the 20th with ScheduleDate 15, the first pass gives the
                        // 15th of this month, which has passed, so a second pass gives the 15th of
                        // next month. With ScheduleDate 31 in a 28-day February, the 28th is used.
                        do
                        {
                            scheduleDate = DateTime.Parse(month.AddDays(Math.Min(Properties.Settings.Default.ScheduleDate, DateTime.DaysInMonth(month.Year, month.Month)) - 1).ToShortDateString() + " " + Properties.Settings.Default.ScheduleTime);
                            month = month.AddMonths(1);
                        } while (scheduleDate < DateTime.Now);

                        diff = scheduleDate - DateTime.Now;

                        statusScheduleButton.Text = scheduleDate.ToString("MMM d, ") + " " + Properties.Settings.Default.ScheduleTime;

                        break;

                    case "ONDEMAND":
                        // Leaves the delay at zero, so the timer stays stopped and only a manual
                        // backup runs.
                        timerSchedule.Stop();
                        statusScheduleButton.Text = "Unscheduled";
                        break;
                }
            }
            catch (Exception ex)
            {
                // A parse failure, for example of ScheduleTime, is only logged.
                Log("Error setting backup schedule: " + ex.Message, false);
            }

            if (diff != TimeSpan.Zero)
            {
                // The realtime interval runs from the last backup: with the last backup two hours
                // ago and a four-hour interval, the next backup is due two hours from now, and a
                // past result makes the schedule timer fire on its next tick. The daily, weekly and
                // monthly times were measured from now.
                _nextBackupDate = (Properties.Settings.Default.ScheduleType == "REALTIME" ? Properties.Settings.Default.LastBackupDate : DateTime.Now).Add(diff);
                Log("Next backup: " + _nextBackupDate.ToString(), false);

                timerSchedule.Start();
            }
        }

        /// <summary>
        /// Opens the BELLERO help page
        /// </summary>
        private void menuHelpButton_Click(object sender, EventArgs e)
        {
            // Hands the help URL from the settings to the shell, which opens it.
            Process.Start(Properties.Settings.Default.UrlHelp);
        }

        /// <summary>
        /// Adds a new backup path. Shows the options form.
        /// </summary>
        private void menuAddButton_Click(object sender, EventArgs e)
        {
            // Both the Add button and its Add Folder sub-item open this dialog. Passing null asks
            // it for a new entry, and its folder browser starts at the last directory used.
            var form = new FolderOptionsForm(null);
            if (Properties.Settings.Default.LastOpenDirectory != "")
                form.folderBrowserDialog1.SelectedPath = Properties.Settings.Default.LastOpenDirectory;

            // Only OK adds the dialog's entry. Entries added this way do not pass through the
            // duplicate check in AddPath(string).
            if (form.ShowDialog() == DialogResult.OK)
                AddPath(form.PathEntry);
            form.Dispose();
        }

        /// <summary>
        /// Adds a new backup path for a single file
        /// </summary>
        private void menuAddFileButton_Click(object sender, EventArgs e)
        {
            // The dialog allows multiple selection, and each chosen file passes through the
            // duplicate check.
            if (Properties.Settings.Default.LastOpenDirectory != "")
                openFileDialog1.InitialDirectory = Properties.Settings.Default.LastOpenDirectory;

            if (openFileDialog1.ShowDialog() == DialogResult.OK)
                foreach (string file in openFileDialog1.FileNames)
                    AddPath(file);
        }

        /// <summary>
        /// Creates a new PathEntry from a path and adds it to the list.
        /// </summary>
        /// <param name="path"></param>
        private void AddPath(string path)
        {
            //only allow file to be added once.
            bool found = false;
            // The comparison is ordinal and ignores case, so "c:\docs\A.TXT" matches an existing
            // "C:\Docs\a.txt".
            foreach (PathEntry existing in _db)
            {
                if (existing.FilePath.Equals(path, StringComparison.OrdinalIgnoreCase))
                {
                    found = true;
                    break;
                }
            }

            var entry = new PathEntry(path);

            if (!found)
                AddPath(entry);
        }

        /// <summary>
        /// Adds a new PathEntry to the list.
        /// </summary>
        /// <param name="entry"></param>
        private void AddPath(PathEntry entry)
        {
            // The entry is appended last. The folder remembered for the next dialog is the entry
            // itself when it is a directory, or else its parent folder.
            _db.Add(entry);
            if (entry.FileType == FileAttributes.Directory)
                Properties.Settings.Default.LastOpenDirectory = entry.FilePath;
            else
                Properties.Settings.Default.LastOpenDirectory = Path.GetDirectoryName(entry.FilePath);

            // The file is saved and the buttons rebuilt first. The new entry's button is then the
            // last control, and it is scrolled into view.
            SaveDatabase();
            PopulatePathButtons();

            //select the newly added item
            flowLayoutPanel1.ScrollControlIntoView(flowLayoutPanel1.Controls[flowLayoutPanel1.Controls.Count - 1]);
        }

        /// <summary>
        /// Gets the full path and file name to the database xml file.
        /// </summary>
        /// <returns></returns>
        private string GetDBPath()
        {
            // The folder under the user's Personal (Documents) folder is created if missing, and
            // the file name comes from the settings.
            string path = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\BELLERO";
            if (!Directory.Exists(path))
                Directory.CreateDirectory(path);

            return Path.Combine(path, Properties.Settings.Default.DbPath);
        }

        /// <summary>
        /// Gets the full path and file name to the remove pile xml file.
        /// </summary>
        /// <returns></returns>
        private string GetRemovePilePath()
        {
            string path = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\BELLERO";
            if (!Directory.Exists(path))
                Directory.CreateDirectory(path);

            return Path.Combine(path, Properties.Settings.Default.RemovePilePath);
        }

        /// <summary>
        /// Loads Safety Storage XML database into memory
        /// </summary>
        private void LoadDatabase()
        {
            // A missing file keeps the current empty list. Errors from reading or deserializing
            // propagate to Main_Load, which reports them.
            XmlSerializer serializer = new XmlSerializer(_db.GetType());
            if (File.Exists(GetDBPath()))
            {
                TextReader reader = new StreamReader(GetDBPath());
                _db = (List<PathEntry>)serializer.Deserialize(reader);
                reader.Close();
            }


            // The remove pile holds entries whose remote backups are deleted at the end of the
            // next InitiateBackup.
            serializer = new XmlSerializer(_removePile.GetType());
            if (File.Exists(GetRemovePilePath()))
            {
                TextReader reader = new StreamReader(GetRemovePilePath());
                _removePile = (List<PathEntry>)serializer.Deserialize(reader);
                reader.Close();
            }
        }

        /// <summary>
        /// Saves Safety Storage database from memory to XML file
        /// </summary>
        private void SaveDatabase()
        {
            // Rewrites the whole file. It runs after each change to an entry and after each
            // entry's backup or restore.
            XmlSerializer serializer = new XmlSerializer(_db.GetType());

            TextWriter writer = new StreamWriter(GetDBPath());
            serializer.Serialize(writer, _db);
            writer.Close();
        }

        /// <summary>
        /// Saves Safety Storage Remove Pile from memory to XML file
        /// </summary>
        private void SaveRemovePile()
        {
            XmlSerializer serializer = new XmlSerializer(_removePile.GetType());
            TextWriter writer = new StreamWriter(GetRemovePilePath());
            serializer.Serialize(writer, _removePile);
            writer.Close();
        }

        /// <summary>
        /// Loops through each PathEntry and adds a corrosponding Button to the flow panel
        /// </summary>
        private void PopulatePathButtons()
        {
            // Every button is discarded and rebuilt. Index i becomes the Tag on the button and on
            // each sub-item, and the click handlers use it to find _db[i].
            flowLayoutPanel1.SuspendLayout();

            flowLayoutPanel1.Controls.Clear();

            for (int i = 0; i < _db.Count; i++)
            {
                var path = _db[i];

                var button = new ButtonX();
                button.AntiAlias = true;
                button.AutoExpandOnClick = true;
                button.AutoSize = true;
                button.AutoSizeMode = AutoSizeMode.GrowAndShrink;
                button.BackColor = Color.Transparent;
                button.ColorTable = eButtonColor.OrangeWithBackground;
                button.FocusCuesEnabled = false;
                button.Location = new Point(1, 1);
                button.Margin = new Padding(1);
                // Fixed at 350 by 63 by making the minimum, maximum and size equal.
                button.MaximumSize = new Size(350, 63);
                button.MinimumSize = new Size(350, 63);
                button.Name = "button-path-" + i;
                button.PopupSide = ePopupSide.Bottom;
                button.Shape = new RoundRectangleShapeDescriptor(2);
                button.Size = new Size(350, 63);
                button.Style = eDotNetBarStyle.StyleManagerControlled;
                button.Tag = i;
                button.PulseSpeed = 8;
                // Restarts the pulse when the mouse leaves, because hovering a pulsing button can
                // stop the animation.
                button.MouseLeave += btn_MouseLeave;

                var subitem = new ButtonItem("btn-restore-" + i, "Restore");
                subitem.Image = Properties.Resources.Restore16;
                subitem.Tag = i;
                subitem.Click += btnRestore_Click;
                button.SubItems.Add(subitem);

                subitem = new ButtonItem("btn-pause-" + i);
                // The second sub-item toggles Enabled, so its text and icon show the action that
                // clicking would take.
                if (path.Enabled)
                {
                    subitem.Text = "Pause";
                    subitem.Image = Properties.Resources.Pause16;
                }
                else
                {
                    subitem.Text = "Resume";
                    subitem.Image = Properties.Resources.Play16;
                }
                subitem.Tag = i;
                subitem.Click += btnPause_Click;
                button.SubItems.Add(subitem);

                subitem = new ButtonItem("btn-remove-" + i, "Remove");
                subitem.Image = Properties.Resources.Delete16;
                subitem.Tag = i;
                subitem.Click += btnRemove_Click;
                button.SubItems.Add(subitem);

                // Options are offered only for folders, because FolderOptionsForm edits the mask,
                // recursion and hidden-file settings those use.
                if (path.FileType == FileAttributes.Directory)              //only directories have these optios
                {
                    subitem = new ButtonItem("btn-options-" + i, "Options");
                    subitem.Image = Properties.Resources.Settings16;
                    subitem.Tag = i;
                    subitem.Click += btnOptions_Click;
                    button.SubItems.Add(subitem);
                }

                subitem = new ButtonItem("btn-openfolder-" + i, "Open Containing Folder");
                subitem.Tag = i;
                subitem.Click += btnFolder_Click;
                subitem.BeginGroup = true;
                button.SubItems.Add(subitem);

                // Paused entries get a light grey background.
                if (!path.Enabled)
                    button.BackColor = Color.FromArgb(255, 245, 245, 245);

                button.SubItemsExpandWidth = 24;

                // The text uses DotNetBar's HTML-like markup, built by GetPathButtonText.
                button.Text = GetPathButtonText(path);

                button.TextAlignment = eButtonTextAlignment.Left;
                // Directory gets the folder icon and Normal the document icon. Anything else, such
                // as an Offline entry whose path is missing, gets the delete icon.
                if (path.FileType == FileAttributes.Directory)
                    button.Image = Properties.Resources.Folder48;
                else if (path.FileType == FileAttributes.Normal)
                    button.Image = Properties.Resources.Document48;
                else
                    button.Image = Properties.Resources.Delete48;

                flowLayoutPanel1.Controls.Add(button);
            }

            flowLayoutPanel1.ResumeLayout(false);
            // PerformLayout applies the layout that was suspended. Invalidate repaints the panel
            // so that the empty-list hint appears or disappears.
            flowLayoutPanel1.PerformLayout();
            flowLayoutPanel1.Invalidate();
        }

        private string GetPathButtonText(PathEntry path)
        {
            // The first line is the path trimmed to 38 characters in a larger bold font, and the
            // second line is the status from ParseProgress.
            return "<b><font size=\"+1\">" + ParsePathName(path.FilePath, 38) + "</font></b><br/>\r\n" + ParseProgress(path);
        }

        private void btn_MouseLeave(object sender, EventArgs e)
        {
            try
            {
                // The pulse is restarted only while this entry is the one backing up. Any
                // exception, such as a Tag that is no longer in range, is swallowed.
                var button = (ButtonX)sender;
                var path = _db[(int)button.Tag];
                if (path.IsBackingUp && _state == ConnectionState.BackingUp)
                    button.Pulse();
            }
            catch { }
        }

        /// <summary>
        /// Parses a path entries progress and/or error message into html format for the path button
        /// </summary>
        private string ParseProgress(PathEntry path)
        {
            // An error message takes precedence over an operation in progress, and an operation in
            // progress takes precedence over the idle status.
            string progress = "";

            if (path.ErrorMessage != null)
            {
                progress = "<font color=\"#FF0000\" size=\"-2\">" + path.ErrorMessage + "</font>";
            }
            else if (path.IsBackingUp)
            {
                if (_isRestoring)
                    progress = "<font color=\"#0000BB\" size=\"-2\">Restore in progress... ";
                else
                    progress = "<font color=\"#0000BB\" size=\"-2\">Backup in progress... ";

                // Comparing counts appear only for folders. Downloading replaces the whole text
                // with a restore line at normal size.
                if (_xferState == TransferState.Comparing)
                {
                    if (path.FileType == FileAttributes.Directory)
                        progress += "<br/><font size=\"-2\" color=\"#707070\">Comparing " + _backupFileIndex + " of " + _backupFileCount + "</font>";
                }
                else if (_xferState == TransferState.Uploading)
                    progress += "<br/><font color=\"#707070\">Uploading '" + ParseFileName(_backupFileName, 35) + "' - " + Math.Round(path.Progress, 0) + "%</font>";
                else if (_xferState == TransferState.Downloading)
                {
                    progress = "<font color=\"#0000BB\">Restore in progress... ";
                    progress += "<br/><font color=\"#707070\">Downloading '" + ParseFileName(_backupFileName, 35) + "' - " + Math.Round(path.Progress, 0) + "%</font>";
                }

                // Closes the font tag opened by the "in progress" line.
                progress += "</font>";
            }
            else
            {
                if (!path.Enabled)
                    progress = "<b><font color=\"#BB0000\">Paused.</font></b><br/>";

                // A LastUpdate of MinValue is taken to mean the entry has never been backed up.
                if (path.LastUpdate == DateTime.MinValue)
                {
                    progress += "<font color=\"#BB0000\" size=\"-2\">Never backed up.</font>";
                }
                else
                    progress += "<font color=\"#888888\" size=\"-2\">Backed up " + path.LastUpdate.ToString("dddd, MMM d h:mm tt") + "</font>";
            }

            return progress;
        }

        /// <summary>
        /// Trims from the end. For example, a 40-character name with a limit of 35 becomes its
        /// first 32 characters plus "...", which is 35.
        /// </summary>
        private string ParseFileName(string path, int maxChars)
        {
            if (path.Length <= maxChars)
                return path;

            return path.Substring(0, maxChars - 3) + "...";
        }

        private string ParsePathName(string path, int maxChars)
        {
            if (path.Length <= maxChars)
                return path;

            // The kept name includes its leading separator, '\' or '/'. For example, with a limit of
            // 38 and the name "\report.docx" (12 characters), the first 23 characters of the folder
            // are kept, followed by "..." and the name. A path without a separator is all name.
            string name = path.Substring(Math.Max(0, path.LastIndexOfAny(new[] { '\\', '/' })));
            // When the name alone is too long, only the trimmed name is returned, and the folder
            // part is dropped.
            if (name.Length > maxChars)
            {
                name = name.Substring(0, maxChars - 3) + "...";
                return name;
            }

            int folderLength = maxChars - name.Length - 3;
            // The result is always exactly maxChars long: the folder prefix, three dots, and the
            // name.
            return path.Substring(0, folderLength) + "..." + name;
        }

        /// <summary>
        /// Restores the path's backup to the local file system.
        /// </summary>
        private void btnRestore_Click(object sender, EventArgs e)
        {
            // The Tag index is valid only while _db matches the buttons last built by
            // PopulatePathButtons.
            var menu = (ButtonItem)sender;
            int index = (int)menu.Tag;
            var path = _db[index];

            // Stored in a field so that a restore that first has to connect can be resumed by
            // PerformDuties.
            _restorePath = path;
            Log("Restore requested for '" + _restorePath.FileName + "'");
            InitiateRestore();
        }

        /// <summary>
        /// Pauses or Resumes a path depending on its last state.
        /// </summary>
        private void btnPause_Click(object sender, EventArgs e)
        {
            var menu = (ButtonItem)sender;
            int index = (int)menu.Tag;
            var path = _db[index];

            // The change is saved and the buttons rebuilt. InitiateBackup skips any entry whose
            // Enabled is false.
            path.Enabled = !path.Enabled;
            SaveDatabase();
            PopulatePathButtons();
        }

        /// <summary>
        /// Removes a path from the database. Prompts for file removal on the remote server
        /// </summary>
        private void btnRemove_Click(object sender, EventArgs e)
        {
            var menu = (ButtonItem)sender;
            int index = (int)menu.Tag;
            var path = _db[index];

            var form = new RemoveConfirmForm();
            // The confirmation form shows the path trimmed to 45 characters.
            form.FilePath = ParsePathName(path.FilePath, 45);

            if (form.ShowDialog() == DialogResult.Yes)
            {
                // The entry leaves the list at once. Deleting its remote copy, if chosen, waits
                // for the end of the next InitiateBackup.
                _db.Remove(path);
                SaveDatabase();
                PopulatePathButtons();

                if (form.RemoveBackup)
                {
                    _removePile.Add(path);
                    SaveRemovePile();
                }
            }
            form.Dispose();
        }

        /// <summary>
        /// Opens the path's options form.
        /// </summary>
        private void btnOptions_Click(object sender, EventArgs e)
        {
            var menu = (ButtonItem)sender;
            int index = (int)menu.Tag;
            var path = _db[index];

            // The form edits the entry in place, and the change is saved and the buttons rebuilt
            // only on OK.
            var form = new FolderOptionsForm(path);
            if (form.ShowDialog() == DialogResult.OK)
            {
                SaveDatabase();
                PopulatePathButtons();
            }
            form.Dispose();
        }

        /// <summary>
        /// Opens a path's containing folder.
        /// </summary>
        private void btnFolder_Click(object sender, EventArgs e)
        {
            var menu = (ButtonItem)sender;
            int index = (int)menu.Tag;
            var path = _db[index];

            // A folder is opened directly. A file opens Explorer on its folder with the file
            // selected, using the /select switch.
            if (path.FileType == FileAttributes.Directory)
                Process.Start(path.FilePath);
            else
                Process.Start("explorer.exe", "/select," + path.FilePath);
        }

        /// <summary>
        /// Resets the disconnect timer in seconds.
        /// </summary>
        private void ResetDisconnectTimer()
        {
            // timerDisconnect disconnects once this deadline passes. It is pushed back on each
            // connect, authenticate, connect call and progress event.
            _disconnectTime = DateTime.Now.AddSeconds(Properties.Settings.Default.AutoDisconnectSeconds);
        }

        /// <summary>
        /// Initiates backup at the users request.
        /// </summary>
        private void menuBackupNowButton_Click(object sender, EventArgs e)
        {
            // When a connection is already open, Connect goes straight to PerformDuties.
            Connect();
        }

        /// <summary>
        /// Attempts to connect to the users BELLERO server.
        /// </summary>
        private void Connect()
        {
            ResetDisconnectTimer();

            // An open session is reused without authenticating again.
            if (sftp1.IsConnected)
            {
                PerformDuties();
                return;
            }

            Log("Connecting...");
            _state = ConnectionState.Connecting;
            statusConnectionButton.Enabled = true;
            statusConnectionButton.Refresh();

            // The settings dialog is shown when the server or user name is empty. Its result is
            // not checked, and connecting goes on with whatever values it left.
            if (Properties.Settings.Default.AccountServer == "" || Properties.Settings.Default.AccountUsername == "")
            {
                var settings = new SettingsForm();
                settings.ShowDialog();
                settings.Dispose();
            }

            // A ping with a one-second timeout decides whether to try at all. Any exception, such
            // as an unknown host, leaves the status Unknown and counts as a failure.
            var status = IPStatus.Unknown;
            try
            {
                var ping = new Ping();
                var reply = ping.Send(Properties.Settings.Default.AccountServer, 1000);
                status = reply.Status;
            }
            catch { }

            try
            {
                // Connects asynchronously, and the result arrives in sftp1_ConnectCompleted.
                if (status == IPStatus.Success)
                    sftp1.BeginConnect(Properties.Settings.Default.AccountServer, Properties.Settings.Default.AccountPort);
                else
                {
                    // Each failure waits 60 seconds while pumping messages, then calls Connect
                    // again. With the counter at 1, attempts 1 through 5 each wait, so six pings
                    // run before the message appears.
                    if (_connectionAttempts <= MAX_CONNECTION_ATTEMPTS)
                    {
                        _connectionAttempts += 1;
                        Log("Waiting for Internet connection...");

                        var future = DateTime.Now.AddSeconds(60);
                        while (DateTime.Now < future)
                        {
                            Application.DoEvents();
                            System.Threading.Thread.Sleep(1);
                        }

                        Connect();
                    }
                    else
                    {
                        // Giving up resets the counter and reschedules, so the next scheduled time
                        // tries again.
                        MessageBox.Show("Unable to connect to the Internet. Please ensure you are connected to the Internet and try again.");
                        _connectionAttempts = 1;
                        SetSchedule();
                    }
                }
            }
            catch (Exception ex)
            {
                Log("Connection failed: " + ex.Message, false);
            }
        }

        /// <summary>
        /// Called by compontent after completed connect background operation.
        /// </summary>
        private void sftp1_ConnectCompleted(object sender, AsyncMethodCompletedEventArgs e)
        {
            // The idle timer starts even when the connect failed. Disconnect stops it on that
            // path.
            timerDisconnect.Start();
            ResetDisconnectTimer();

            try
            {
                // EndConnect throws the connect's failure, which the catch handles.
                sftp1.EndConnect(e.AsyncResult);
                _connectionAttempts = 1;                                                                                    //successful connections so reset counter.
            }
            catch (Exception ex)
            {
                Log("Connection failed: " + (ex.InnerException == null ? ex.Message : ex.InnerException.Message));
                // After disconnecting, it retries every 10 seconds while the shared counter is
                // below 5. From 1 that allows four retries, and fewer if ping retries already
                // raised the counter.
                Disconnect();

                if (_connectionAttempts < MAX_CONNECTION_ATTEMPTS)
                {
                    _connectionAttempts += 1;
                    Log("Attempting Connection #" + _connectionAttempts + "...");

                    var future = DateTime.Now.AddSeconds(10);
                    while (DateTime.Now < future)
                    {
                        Application.DoEvents();
                        System.Threading.Thread.Sleep(1);
                    }

                    Connect();
                }
                else
                {
                    MessageBox.Show("Unable to connect to backup server:\n\"" + (ex.InnerException == null ? ex.Message : ex.InnerException.Message) + "\"\n\nPlease try again later.", "Error Connecting", MessageBoxButtons.OK);
                    _connectionAttempts = 1;
                    SetSchedule();
                }
                return;
            }

            if (_state == ConnectionState.Disconnecting)                                //if user requested disconnect and received here after connection was completed
            {
                Disconnect();
                return;
            }

            Log("Authenticating...");
            // Only password authentication is performed, and its result arrives in
            // sftp1_AuthenticateCompleted. When a private key is set, only a message is shown, and
            // the chain stops.
            if (string.IsNullOrEmpty(Properties.Settings.Default.AccountPrivateKey))
                sftp1.BeginAuthenticate(Properties.Settings.Default.AccountUsername, Properties.Settings.Default.AccountPassword);
            else
                MessageBox.Show("Private Key not yet implemented.");
        }

        /// <summary>
        /// Disconnects from the remote server.
        /// </summary>
        private void Disconnect()
        {
            // While the call runs, _state is Disconnecting, which ends the wait loops and is
            // checked by sftp1_ConnectCompleted. NotConnected is set only if the call returns
            // without throwing.
            menuStopButton.Enabled = false;

            try
            {
                Log("Disconnecting...");
                _state = ConnectionState.Disconnecting;
                sftp1.Disconnect();
                // Logging an empty message clears the status bar text and leaves only the prefix
                // in the tray tooltip.
                Log("");
                _state = ConnectionState.NotConnected;
            }
            catch (Exception ex)
            {
                Log("Disconnect failed: " + ex.Message);
            }
            finally
            {
                // Runs whatever the outcome: it hides the stop button and greys the connection
                // icon.
                menuStopButton.Visible = false;
                statusConnectionButton.Enabled = false;
                bar1.Invalidate();
            }


            timerDisconnect.Stop();
        }

        /// <summary>
        /// Initiates the backup or restore operation after connecting and authenticating.
        /// </summary>
        private void PerformDuties()
        {
            // A backup or restore already running goes on alone: a second one would share its state.
            if (_state == ConnectionState.BackingUp || _state == ConnectionState.Restoring)
                return;

            // Ready lets the wait checks at the start of InitiateBackup and InitiateRestore pass.
            _state = ConnectionState.Ready;

            // The stop button is shown while an operation runs. Disconnect and the end of
            // InitiateBackup hide it.
            menuStopButton.Enabled = true;
            menuStopButton.Visible = true;
            bar1.Invalidate();

            // _isRestoring was set by InitiateRestore before it called Connect, so after
            // authentication the restore resumes here.
            if (_isRestoring)
                InitiateRestore();
            else
                InitiateBackup();
        }

        /// <summary>
        /// Performs initialization duties after authentiation has completed.
        /// </summary>
        private void sftp1_AuthenticateCompleted(object sender, AsyncMethodCompletedEventArgs e)
        {
            ResetDisconnectTimer();

            try
            {
                // A failed authentication is not retried: it disconnects, logs and shows a
                // message.
                sftp1.EndAuthenticate(e.AsyncResult);
                PerformDuties();
            }
            catch (Exception ex)
            {
                Disconnect();
                Log("Error in sftp1_AuthenticateCompleted(): " + (ex.InnerException == null ? ex.Message : ex.InnerException.Message), false);

                MessageBox.Show("Unable to authenticate to remote server:\n\"" + (ex.InnerException == null ? ex.Message : ex.InnerException.Message) + "\"\n\nPlease check your settings and try again.", "Error Authenticating", MessageBoxButtons.OK);
            }
        }

        /// <summary>
        /// Restores files from the remote server to the local file system.
        /// </summary>
        private void InitiateRestore()
        {
            // While another operation runs, the entry shows a waiting message, and this loop pumps
            // messages until the state is Ready or NotConnected.
            if (_state != ConnectionState.Ready && _state != ConnectionState.NotConnected)
            {
                _restorePath.ErrorMessage = "Operation in progress, waiting to restore.";
                PopulatePathButtons();

                while (_state != ConnectionState.Ready && _state != ConnectionState.NotConnected)
                {
                    System.Threading.Thread.Sleep(1);
                    Application.DoEvents();
                }
            }

            // Set before any connect, so that PerformDuties knows to come back here.
            _isRestoring = true;

            if (!sftp1.IsConnected)
            {
                Connect();
                return;
            }

            // The Restoring state makes PerformDuties refuse to start another operation.
            _state = ConnectionState.Restoring;
            timerRefresh.Start();

            try
            {
                _restorePath.ErrorMessage = null;
                _restorePath.IsBackingUp = true;
                _operationStartTime = DateTime.Now;

                // sftp1_Progress and sftp1_SyncApplyingChange read the current entry from here.
                sftp1.StateObject = _restorePath;

                // The button is found by the entry's index in _db, which matches the control
                // order.
                var button = (ButtonX)flowLayoutPanel1.Controls[_db.IndexOf(_restorePath)];
                button.Text = GetPathButtonText(_restorePath);
                Log("Restoring  '" + _restorePath.FileName + "'...");
                var options = new SyncOptions();
                options.Comparer = Quatezo.IO.FileSystem.FileSizeComparerWithResumabilityCheck;
                options.Recursive = _restorePath.Recursive;
                options.SearchConditions = new NameSearchCondition(_restorePath.FileMask);

                // The remote side is not enumerated, so the total is a fixed 10.
                _backupFileIndex = 0;
                _backupFileCount = 10;
                // The final true argument reverses the direction, so the remote folder is
                // synchronized into the local one: a folder's own backup, as the backup made it,
                // into the folder, made again if it was deleted; or a file's folder.
                if (sftp1.DirectoryExists(_restorePath.RemoteFilePath))
                {
                    Directory.CreateDirectory(_restorePath.FilePath);
                    sftp1.BeginSynchronize(_restorePath.RemoteFilePath, _restorePath.FilePath, true, options, _restorePath);
                }
                else
                    sftp1.BeginSynchronize(_restorePath.RemoteFileFolder, _restorePath.LocalFileFolder, true, options, _restorePath);
                // Pumps messages until sftp1_SynchronizeCompleted clears IsBackingUp, or until the
                // state turns to Disconnecting. The button is redrawn and pulsed on each refresh
                // flag.
                while (_restorePath.IsBackingUp && _state != ConnectionState.Disconnecting)
                {
                    if (_refreshButtons)
                    {
                        button.Text = GetPathButtonText(_restorePath);
                        button.Pulse();

                        _refreshButtons = false;
                    }
                    Application.DoEvents();
                }
                button.StopPulse();
                button.Text = GetPathButtonText(_restorePath);
                button.Refresh();
                // Cleared here, so that a later PerformDuties runs a backup instead.
                _isRestoring = false;

                sftp1.StateObject = null;
            }
            catch (Exception ex)
            {
                Log("Error in InitiateRestore():  " + ex.Message + "\r\n" + ex.StackTrace, false);
                _restorePath.ErrorMessage = ex.Message;
                _refreshButtons = true;
            }
            finally
            {
                // Saved even on failure, so the error message and any progress persist.
                SaveDatabase();
            }

            PopulatePathButtons();

            timerRefresh.Stop();
            // Ready lets a waiting backup or restore proceed.
            _state = ConnectionState.Ready;
        }

        /// <summary>
        /// Backs-up all queued files and folders
        /// </summary>
        private void InitiateBackup()
        {
            // Assumed successful until a failure clears it. With an empty list, nothing clears it,
            // the log shows "Ready." and LastBackupDate becomes now.
            _backupSuccessful = true;

            if (_db.Count > 0)
            {
                _isRestoring = false;

                // Waits, pumping messages, for another backup or restore to finish.
                if (_state != ConnectionState.Ready && _state != ConnectionState.NotConnected)
                {
                    Log("Operation in progress, waiting to backup...");
                    while (_state != ConnectionState.Ready && _state != ConnectionState.NotConnected)
                    {
                        Application.DoEvents();
                    }
                }

                // When not connected, it only connects and returns. The backup runs again through
                // PerformDuties after authentication, and the schedule and remove-pile steps
                // happen in that later call.
                if (!sftp1.IsConnected)
                {
                    Connect();
                    return;
                }

                // The BackingUp state keeps PerformDuties from starting a second operation, and
                // btn_MouseLeave pulses only in this state.
                _state = ConnectionState.BackingUp;
                timerRefresh.Start();

                // The loop works on a copy so that changes to _db during DoEvents do not disturb
                // it. Controls[i] is still assumed to be entry i's button.
                PathEntry[] pathsCopy = new PathEntry[_db.Count];
                _db.CopyTo(pathsCopy);

                for (int i = 0; i < pathsCopy.Length; i++)
                {
                    var path = pathsCopy[i];
                    path.ErrorMessage = null;
                    // An entry is backed up only if it is enabled and its LastUpdate is at least
                    // BackupRetryInterval seconds before _nextBackupDate. For example, with the
                    // next backup at 12:00 and 300 seconds, an entry last updated at 11:55 is
                    // backed up, while one updated at 11:58 is skipped.
                    if (path.Enabled && path.LastUpdate <= _nextBackupDate.AddSeconds(-1 * Properties.Settings.Default.BackupRetryInterval))
                    {
                        // An Offline entry gets an error and no transfer, and this does not mark
                        // the run as failed.
                        if (path.FileType == FileAttributes.Offline)
                        {
                            path.ErrorMessage = "File or Directory does not exist. ";
                            // The hint to restore is added only when an earlier backup exists.
                            if (path.LastUpdate > DateTime.MinValue)
                                path.ErrorMessage += "Use <strong>'Restore'</strong> to retrieve from backup.";
                            path.IsBackingUp = false;
                            SaveDatabase();
                            PopulatePathButtons();
                        }
                        else
                        {
                            try
                            {
                                path.IsBackingUp = true;
                                _operationStartTime = DateTime.Now;
                                sftp1.StateObject = path;

                                var button = (ButtonX)flowLayoutPanel1.Controls[i];
                                button.Text = GetPathButtonText(path);

                                sftp1.CheckDirectoryPathOnCreation = true;
                                if (path.FileType == FileAttributes.Directory)
                                {
                                    Log("Backing up folder '" + path.FileName + "'...");

                                    var options = new SyncOptions();
                                    options.Comparer = Quatezo.IO.FileSystem.FileSizeComparerWithResumabilityCheck;
                                    options.Recursive = path.Recursive;
                                    options.SearchConditions = new NameSearchCondition(path.FileMask);

                                    // Hidden directories are removed from the search by
                                    // subtracting an attribute condition. Hidden files are dropped
                                    // later, in sftp1_SyncApplyingChange.
                                    if (path.IgnoreHidden)
                                        options.SearchConditions = new NameSearchCondition(path.FileMask) - new AttributeSearchCondition(FileAttributes.Hidden, SearchConditionFileTypes.Directory);
                                    else
                                        options.SearchConditions = new NameSearchCondition(path.FileMask);

                                    _backupFileIndex = 0;
                                    // Counts the local files and folders that match the mask,
                                    // going into subfolders when the entry is recursive, for the
                                    // "Comparing x of y" text.
                                    _backupFileCount = Directory.EnumerateFileSystemEntries(path.FilePath, path.FileMask, path.Recursive ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly).Count();

                                    if (!sftp1.DirectoryExists(path.RemoteFilePath))
                                        sftp1.CreateDirectory(path.RemoteFilePath);                             //need to create directory first, otherwise IncrementalUpload will upload "files" instead of folders

                                    // False keeps the normal direction, so the local folder is
                                    // synchronized into the remote one.
                                    sftp1.BeginSynchronize(path.RemoteFilePath, path.FilePath, false, options, path);
                                }
                                else
                                {
                                    Log("Backing up file '" + path.FileName + "'...");

                                    // A single file is uploaded from its local folder into its
                                    // remote folder, with the search limited to its own name.
                                    var options = new TransferOptions();
                                    options.Recursive = false;
                                    options.BuildDirectoryTreeBeforeTransfer = true;
                                    options.Comparer = Quatezo.IO.FileSystem.FileSizeComparerWithResumabilityCheck;
                                    options.FileExistsResolveAction = FileExistsResolveAction.Ignore;
                                    options.CreateEmptyDirectories = true;
                                    options.SearchCondition = new NameSearchCondition(path.FileName);

                                    if (!sftp1.DirectoryExists(path.RemoteFileFolder))
                                        sftp1.CreateDirectory(path.RemoteFileFolder);

                                    sftp1.BeginUploadFiles(path.LocalFileFolder, path.RemoteFileFolder, options, path);
                                }

                                // Pumps messages until sftp1_UploadFilesCompleted or
                                // sftp1_SynchronizeCompleted clears IsBackingUp.
                                while (path.IsBackingUp && _state != ConnectionState.Disconnecting)
                                {
                                    if (_refreshButtons)
                                    {
                                        // The button is fetched again from the panel each time
                                        // before it is redrawn.
                                        button = (ButtonX)flowLayoutPanel1.Controls[i];
                                        button.Text = GetPathButtonText(path);
                                        button.Text = GetPathButtonText(path);
                                        button.Pulse();

                                        _refreshButtons = false;
                                    }
                                    Application.DoEvents();
                                };
                                button.StopPulse();

                                button.Text = GetPathButtonText(path);
                                button.Refresh();

                                sftp1.StateObject = null;
                            }
                            catch (Exception ex)
                            {
                                // Any exception marks the whole run as failed, which moves
                                // LastBackupDate by the retry interval below.
                                _backupSuccessful = false;
                                Log("Error in InitiateBackup():  " + ex.Message + "\r\n" + ex.StackTrace, false);
                                path.ErrorMessage = ex.Message;
                                _refreshButtons = true;
                            }
                            finally
                            {
                                // Saved after each entry, so entries finished earlier keep their
                                // LastUpdate even if a later one fails.
                                SaveDatabase();
                            }
                        }
                    }
                }

                // A full rebuild, so that every button shows its final status.
                PopulatePathButtons();

                timerRefresh.Stop();
                _state = ConnectionState.Ready;
            }

            // On failure, LastBackupDate moves forward by BackupRetryInterval seconds. For
            // example, 10:00 with 300 seconds becomes 10:05, and a REALTIME schedule counts its
            // interval from that time.
            if (!_backupSuccessful)
            {
                Log("Backup incomplete. Will retry in a few minutes.");
                Properties.Settings.Default.LastBackupDate = Properties.Settings.Default.LastBackupDate.AddSeconds(Properties.Settings.Default.BackupRetryInterval);
            }
            else
            {
                if (_db.Count > 0)
                    Log("Backup complete.");
                else Log("Ready.");

                // On success, the realtime interval runs from now.
                Properties.Settings.Default.LastBackupDate = DateTime.Now;
            }

            Properties.Settings.Default.Save();
            // The schedule is recomputed after every run and restarts timerSchedule, which
            // timerSchedule_Tick stopped.
            SetSchedule();

            //do the remove pile!
            if (_removePile.Count > 0)
            {
                // Works on a copy because entries are removed from the pile inside the loop.
                PathEntry[] pileCopy = new PathEntry[_removePile.Count];
                _removePile.CopyTo(pileCopy);

                foreach (var path in pileCopy)
                {
                    try
                    {
                        //delete the remote folder with recursive enabled
                        if (path.FileType == FileAttributes.Directory)
                        {
                            Log("Removing folder '" + path.FileName + "', please wait...");
                            // A folder entry's remote folder is deleted with true as the second
                            // argument. A file entry calls DeleteDirectory on its remote folder
                            // with false and the file's name.
                            sftp1.DeleteDirectory(path.RemoteFilePath, true);
                        }
                        //delete the remote file
                        else
                        {
                            Log("Removing file '" + path.FileName + "', please wait...");
                            sftp1.DeleteDirectory(path.RemoteFileFolder, false, path.FileName);
                        }

                        Log("Removed.");
                        // Only successful deletions leave the pile. Failed ones stay and are tried
                        // again after the next backup.
                        _removePile.Remove(path);
                    }
                    catch (Exception ex)
                    {
                        Log("Error while removing backup location:  " + ex.Message + "\r\n" + ex.StackTrace, false);
                    }
                    finally
                    {
                        // Saved after each entry, so every deletion that succeeded is kept even if
                        // a later one fails.
                        SaveRemovePile();
                    }
                }
            }


            // Hides the stop button that PerformDuties showed.
            menuStopButton.Visible = false;
            bar1.Invalidate();
        }


        private void sftp1_Progress(object sender, FileSystemProgressEventArgs e)
        {
            // Progress counts as activity, so the idle disconnect does not end a long transfer.
            ResetDisconnectTimer();
            _xferState = e.State;
            // When no operation has set StateObject, path is null. The property sets then throw,
            // the catch logs it, and the null check skips the error message.
            var path = (PathEntry)sftp1.StateObject;

            try
            {
                Log("[" + e.State.ToString() + "]", false);
                switch (e.State)
                {
                    case TransferState.CreatingDirectory:
                    case TransferState.PreparingForUpload:
                    case TransferState.StartComparingFile:
                        // Each file that starts advances the "Comparing x of y" index, records its
                        // name, and resets the percentage.
                        _backupFileIndex += 1;
                        _backupFileName = e.SourceFileInfo.Name;
                        path.Progress = 0;
                        break;

                    case TransferState.Downloading:
                    case TransferState.Uploading:
                    case TransferState.Comparing:
                        path.Progress = e.Percentage;
                        break;

                    case TransferState.UploadedDirectory:
                        path.Progress = 100;
                        break;

                    case TransferState.Cancelling:

                        break;

                    case TransferState.Canceled:

                        break;
                }
            }
            catch (Exception ex)
            {
                Log("Error in sftp_Progress(): " + ex.Message, false);
                if (path != null)
                    path.ErrorMessage = ex.Message;
            }
        }


        /// <summary>
        /// Method that is called by the Sftp component after a successful upload
        /// </summary>
        private void sftp1_UploadFilesCompleted(object sender, AsyncMethodCompletedEventArgs e)
        {
            // The entry passed as the last argument to BeginUploadFiles comes back as the
            // AsyncState.
            var path = (PathEntry)e.AsyncResult.AsyncState;
            try
            {
                // EndUploadFiles throws the upload's failure, which the catch handles.
                sftp1.EndUploadFiles(e.AsyncResult);

                //complete our XML data
                path.Progress = 100;
                // Only a backup sets LastUpdate, which feeds the "Backed up" text and the test in
                // InitiateBackup.
                if (!_isRestoring)
                    path.LastUpdate = DateTime.Now;

                Log("Upload completed.");
            }
            catch (Exception ex)
            {
                if (!_isRestoring)
                    _backupSuccessful = false;

                Log("Error in sftp1_UploadFilesCompleted(): " + (ex.InnerException == null ? ex.Message : ex.InnerException.Message), false);
            }
            finally
            {
                // Runs on both success and failure, and ends the wait loop in InitiateBackup.
                path.IsBackingUp = false;
            }
        }

        /// <summary>
        /// Event that is fired by the background application when messages are sent and received.
        /// </summary>
        private void sftp1_CommandResponse(object sender, CommandResponseEventArgs e)
        {
            // Commands and responses go only to the log, not to the status bar.
            if (e.Command != null)
            {
                Log("COMMAND:  " + e.Command, false);
            }
            else if (e.Response != null)
            {
                Log("RESPONSE: " + e.Response, false);
            }
        }


        private void sftp1_SyncApplyingChange(object sender, SyncApplyingChangeEventArgs e)
        {
            // Reads the current entry that InitiateBackup or InitiateRestore stored.
            var path = (PathEntry)sftp1.StateObject;

            switch (e.ChangeType)
            {
                case SyncChangeType.NewFile:
                    // A hidden new file is skipped when the entry ignores hidden files. This
                    // handles the hidden files that the directory-only attribute condition does
                    // not exclude.
                    if (e.NewFile.Attributes.HasFlag(FileAttributes.Hidden))
                    {
                        if (path.IgnoreHidden)
                        {
                            e.SkipChange = true;
                            return;
                        }
                    }
                    Log("New file detected: '" + e.NewFile.Name + "'.");
                    break;

                case SyncChangeType.NewerFile:
                    // During a restore, changes of this type are skipped.
                    if (_isRestoring)
                    {
                        e.SkipChange = true;
                        return;
                    }

                    if (e.CurrentFile.Attributes.HasFlag(FileAttributes.Hidden))
                    {
                        if (path.IgnoreHidden)
                        {
                            e.SkipChange = true;
                            return;
                        }
                    }

                    Log("File deleted: '" + e.CurrentFile.Name + "'.");
                    break;

                case SyncChangeType.Overwrite:
                    // During a restore, a file is replaced without asking unless CurrentFile was
                    // written after NewFile. In that case, any answer other than Yes, including
                    // Cancel, skips only this one file.
                    if (_isRestoring)
                    {
                        if (e.CurrentFile.LastWriteTime > e.NewFile.LastWriteTime)
                        {
                            var msg = "Changes have been made to this file since your last backup.\n\nOverwrite '" + e.CurrentFile.Name + "'?";
                            if (MessageBox.Show(msg, "Confirm Restore", MessageBoxButtons.YesNoCancel) != DialogResult.Yes)
                            {
                                e.SkipChange = true;
                                return;
                            }
                        }
                    }

                    break;

                default:
                    Log("Change required: " + e.ChangeType.ToString());
                    break;
            }
        }

        /// <summary>
        /// Only logs skipped new and newer files; skipped overwrites are not logged.
        /// </summary>
        private void sftp1_SyncSkippedChange(object sender, SyncSkippedChangeEventArgs e)
        {
            switch (e.ChangeType)
            {
                case SyncChangeType.NewFile:
                    Log("Skipping '" + e.NewFile.Name + "'...");
                    break;
                case SyncChangeType.NewerFile:
                    Log("Skipping '" + e.CurrentFile.Name + "'...");
                    break;
                case SyncChangeType.Overwrite:
                    break;
            }
        }

        private void sftp1_SyncAppliedChange(object sender, SyncAppliedChangeEventArgs e)
        {
        }


        private void sftp1_SynchronizeCompleted(object sender, AsyncMethodCompletedEventArgs e)
        {
            // The entry passed to BeginSynchronize comes back as the AsyncState.
            var path = (PathEntry)e.AsyncResult.AsyncState;
            try
            {
                sftp1.EndSynchronize(e.AsyncResult);

                //complete our XML data
                path.Progress = 100;
                // As with uploads, only a backup sets LastUpdate.
                if (!_isRestoring)
                    path.LastUpdate = DateTime.Now;

                Log("Synchronize completed.");

                // Asks the wait loop to redraw the button right away instead of waiting for the
                // next timerRefresh tick.
                _refreshButtons = true;
            }
            catch (Exception ex)
            {
                if (!_isRestoring)
                    _backupSuccessful = false;

                Log("Error in sftp1_SynchronizeCompleted(): " + (ex.InnerException == null ? ex.Message : ex.InnerException.Message), false);
            }
            finally
            {
                // Runs on both success and failure, and ends the wait loop in InitiateBackup or
                // InitiateRestore.
                path.IsBackingUp = false;
            }
        }

        private void sftp1_ResumeUploadFileCompleted(object sender, AsyncMethodCompletedEventArgs e)
        {
            Log("sftp1_ResumeUploadFileCompleted()");
        }

        private void sftp1_StateChanged(object sender, RemoteFileSystemStateChangedEventArgs e)
        {

        }



        /// <summary>
        /// Cancels the current backup or restore operation
        /// </summary>
        private void menuStopButton_Click(object sender, EventArgs e)
        {
            Log("Cancelling Operations...");
            // Cancel is called before Disconnect; the disconnect then hides the stop button and
            // stops the idle timer.
            sftp1.Cancel();
            Disconnect();
        }

        private void buttonItem3_Click(object sender, EventArgs e)
        {
            Disconnect();
        }

        private void sftp1_TransferConfirm(object sender, TransferConfirmEventArgs e)
        {
            Log("[TransferConfirm]");
        }

        private void buttonItem4_Click(object sender, EventArgs e)
        {
            CheckQuota();
        }

        private void MainForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Closing the window only minimizes it to the tray. The application ends through the
            // tray menu's Exit item, or when Windows shuts down or the user logs off.
            if (e.CloseReason == CloseReason.UserClosing)
            {
                e.Cancel = true;
                WindowState = FormWindowState.Minimized;
            }
        }

        /// <summary>
        /// Upon timer tick, starts backing up all queued files and folders.
        /// </summary>
        private void timerSchedule_Tick(object sender, EventArgs e)
        {
            // Checked every second. The timer is stopped before the backup starts, and SetSchedule
            // starts it again at the end of InitiateBackup.
            if (DateTime.Now > _nextBackupDate)
            {
                statusScheduleButton.Text = "In Progress...";
                timerSchedule.Stop();
                Log("Scheduled backup initiated...");
                InitiateBackup();
            }
        }

        /// <summary>
        /// Refreshes the UI to reflect real-time progress
        /// </summary>
        private void timerRefresh_Tick(object sender, EventArgs e)
        {
            // Only sets the flag; the wait loops do the redrawing on the window's thread.
            _refreshButtons = true;
        }

        /// <summary>
        /// Allows files and folders to be dropped onto the window.
        /// </summary>
        private void flowLayoutPanel1_DragEnter(object sender, DragEventArgs e)
        {
            // Only dropped files and folders are accepted. Any other data leaves the effect at
            // None, which refuses the drop.
            if (e.Data.GetDataPresent(DataFormats.FileDrop, false) == true)
            {
                e.Effect = DragDropEffects.All;
            }
        }

        /// <summary>
        /// Adds any dropped files and folders to the list.
        /// </summary>
        private void flowLayoutPanel1_DragDrop(object sender, DragEventArgs e)
        {
            // Each dropped path goes through AddPath's duplicate check.
            string[] files = (string[])e.Data.GetData(DataFormats.FileDrop);

            for (int i = 0; i < files.Length; i++)
                AddPath(files[i]);
        }

        /// <summary>
        /// Called after a path has been restored to the local file system.
        /// </summary>
        private void sftp1_DownloadFilesCompleted(object sender, AsyncMethodCompletedEventArgs e)
        {
            // The entry passed to the download comes back as the AsyncState, and a download never
            // changes its LastUpdate.
            var path = (PathEntry)e.AsyncResult.AsyncState;
            try
            {
                sftp1.EndDownloadFiles(e.AsyncResult);
                // EndDownloadFiles throws the download's failure, which the catch handles.
                path.Progress = 100;

                Log("Download completed.");
            }
            catch (Exception ex)
            {
                Log("Error in sftp1_DownloadFileCompleted(): " + (ex.InnerException == null ? ex.Message : ex.InnerException.Message), false);
            }
            finally
            {
                path.IsBackingUp = false;
            }
        }

        private void timerDisconnect_Tick(object sender, EventArgs e)
        {
            // Disconnects once the idle deadline set by ResetDisconnectTimer has passed.
            if ((_disconnectTime - DateTime.Now).TotalSeconds <= 0)
            {
                timerDisconnect.Stop();
                Disconnect();
            }
        }

        private void sftp1_DisconnectCompleted(object sender, AsyncMethodCompletedEventArgs e)
        {
        }



        private void notifyIcon1_MouseDown(object sender, MouseEventArgs e)
        {
        }

        private void MainForm_Resize(object sender, EventArgs e)
        {
            // Minimizing hides the window, leaving only the tray icon, and shows the balloon tip.
            // The bounds are captured only when not minimized, so the minimized position is never
            // stored.
            if (FormWindowState.Minimized == WindowState)
            {
                Hide();
                notifyIcon1.ShowBalloonTip(300);
                return;
            }

            _formBounds = Bounds;
            _formState = WindowState;
        }

        private void MainForm_LocationChanged(object sender, EventArgs e)
        {
            // Moves are recorded unless minimized, so the saved bounds are the last normal ones.
            if (WindowState != FormWindowState.Minimized)
                _formBounds = Bounds;
        }

        private void notifyIcon1_MouseUp(object sender, MouseEventArgs e)
        {
            if (e.Button == System.Windows.Forms.MouseButtons.Left)
            {
                if (WindowState == FormWindowState.Minimized)
                {
                    // Mono raises Resize while it shows a minimized window, and MainForm_Resize
                    // would hide it again; so that handler is left out until the window is back.
                    Resize -= MainForm_Resize;
                    Show();
                    WindowState = FormWindowState.Normal;
                    Resize += MainForm_Resize;

                    // Puts the window back on screen. A negative left or top becomes 0, and a top
                    // below the primary screen's bottom becomes 0.
                    if (Left < 0)
                        Left = 0;
                    if (Top < 0)
                        Top = 0;
                    if (Top > Screen.PrimaryScreen.Bounds.Bottom)
                        Top = 0;
                }
                else
                {
                    Activate();
                }
            }
        }

        private void flowLayoutPanel1_Paint(object sender, PaintEventArgs e)
        {
            // The hint is drawn only while the list is empty. The offsets roughly center it: a 474
            // by 240 panel gives a start point of 117, 105.
            if (_db.Count == 0)
            {
                var font = new Font("Arial", 14f);
                var brush = new SolidBrush(Color.LightGray);
                var point = new PointF(flowLayoutPanel1.Width / 2 - 120, flowLayoutPanel1.Height / 2 - 15);
                e.Graphics.DrawString("Drop files and folders here.", font, brush, point);
                brush.Dispose();
                font.Dispose();
            }
        }

        private void flowLayoutPanel1_Resize(object sender, EventArgs e)
        {
            // A resize repaints the empty panel so that the hint is centered again.
            if (_db.Count == 0)
                flowLayoutPanel1.Invalidate();
        }

        private void exitToolStripMenuItem_Click(object sender, EventArgs e)
        {
            Log("Exiting...");
            sftp1.Cancel();
            Disconnect();
            // The tray icon goes first: left to Mono's finalizer at Environment.Exit, it hangs or
            // crashes the exit. The process exits directly because FormClosing cancels the user's
            // close.
            notifyIcon1.Dispose();
            Environment.Exit(0);
        }

        private void statusScheduleButton_Click(object sender, EventArgs e)
        {
            // The argument opens the settings on its backup tab, and the schedule is recomputed
            // afterwards.
            var form = new SettingsForm(1);                         //backup tab
            form.ShowDialog(this);
            form.Dispose();
            SetSchedule();
        }

        private void notifyIcon1_BalloonTipClicked(object sender, EventArgs e)
        {
            // Does the same as a left click on the tray icon in notifyIcon1_MouseUp, including
            // removing the Resize handler while the window is shown.
            if (WindowState == FormWindowState.Minimized)
            {
                Resize -= MainForm_Resize;
                Show();
                WindowState = FormWindowState.Normal;
                Resize += MainForm_Resize;

                if (Left < 0)
                    Left = 0;
                if (Top < 0)
                    Top = 0;
                if (Top > Screen.PrimaryScreen.Bounds.Bottom)
                    Top = 0;
            }
            else
            {
                Activate();
            }
        }

        private void MenuBackupSecondaryLinkLabel_Click(object sender, EventArgs e)
        {
        }

        private void statusSpacerLeftLabel_Click(object sender, EventArgs e)
        {
            // Clicking the status text shows or hides the log window.
            this._logForm.Visible = !this._logForm.Visible;
        }

        #endregion Event Handlers
    }
}
