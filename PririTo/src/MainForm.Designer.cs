using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.IO.Compression;
using System.Linq.Expressions;
using System.Net.NetworkInformation;
using System.Windows.Forms;
using Microsoft.Win32;
using System.Xml.Serialization;
using DevComponents.AdvTree;
using System.Threading;
using Quatezo;
using Quatezo.IO;
using Quatezo.Net;
using DevComponents.DotNetBar;

namespace PririTo
{
    /// <summary>
    /// The main User Interface
    /// </summary>
    public partial class MainForm : Office2007RibbonForm
    {
        #region Generated Code

        private System.ComponentModel.IContainer components;
        private DevComponents.DotNetBar.StyleManager styleManager1;
        private DevComponents.DotNetBar.RibbonControl ribbonControl1;
        private DevComponents.DotNetBar.Bar bar1;
        private DevComponents.DotNetBar.ButtonItem menuAddButton;
        private DevComponents.DotNetBar.Bar bar2;
        private DevComponents.DotNetBar.LabelItem statusSpacerLeftLabel;
        private System.Windows.Forms.FlowLayoutPanel flowLayoutPanel1;
        private DevComponents.DotNetBar.ButtonItem menuBackupNowButton;
        private System.Windows.Forms.OpenFileDialog openFileDialog1;
        private DevComponents.DotNetBar.ButtonItem menuAddFileButton;
        private DevComponents.DotNetBar.ButtonItem menuAddFolderButton;
        private Sftp sftp1;
        private DevComponents.DotNetBar.ButtonItem statusConnectionButton;
        private DevComponents.DotNetBar.ButtonItem menuSettingsButton;
        private DevComponents.DotNetBar.ButtonItem menuStopButton;
        private DevComponents.DotNetBar.ButtonItem buttonItem1;
        private System.Windows.Forms.Timer timerSchedule;
        private System.Windows.Forms.Timer timerRefresh;
        private System.Windows.Forms.Timer timerDisconnect;
        private System.Windows.Forms.NotifyIcon notifyIcon1;
        private System.Windows.Forms.ContextMenuStrip trayIconMenu;
        private System.Windows.Forms.ToolStripMenuItem exitToolStripMenuItem;
        private ButtonItem statusScheduleButton;
        private DevComponents.DotNetBar.CheckBoxItem checkBoxItem1;
        private DevComponents.DotNetBar.LabelItem menuStretchLabel;
        private WebBrowser webBrowswerControl1 = new System.Windows.Forms.WebBrowser();
        private WebBrowser webBrowser1;
        #endregion

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MainForm));
            this.styleManager1 = new DevComponents.DotNetBar.StyleManager(this.components);
            this.ribbonControl1 = new DevComponents.DotNetBar.RibbonControl();
            this.bar1 = new DevComponents.DotNetBar.Bar();
            this.menuAddButton = new DevComponents.DotNetBar.ButtonItem();
            this.menuAddFolderButton = new DevComponents.DotNetBar.ButtonItem();
            this.menuAddFileButton = new DevComponents.DotNetBar.ButtonItem();
            this.menuBackupNowButton = new DevComponents.DotNetBar.ButtonItem();
            this.menuStopButton = new DevComponents.DotNetBar.ButtonItem();
            this.menuStretchLabel = new DevComponents.DotNetBar.LabelItem();
            this.menuSettingsButton = new DevComponents.DotNetBar.ButtonItem();
            this.bar2 = new DevComponents.DotNetBar.Bar();
            this.statusConnectionButton = new DevComponents.DotNetBar.ButtonItem();
            this.statusSpacerLeftLabel = new DevComponents.DotNetBar.LabelItem();
            this.statusScheduleButton = new DevComponents.DotNetBar.ButtonItem();
            this.flowLayoutPanel1 = new System.Windows.Forms.FlowLayoutPanel();
            this.openFileDialog1 = new System.Windows.Forms.OpenFileDialog();
            this.sftp1 = new Quatezo.Net.Sftp(this.components);
            this.buttonItem1 = new DevComponents.DotNetBar.ButtonItem();
            this.timerSchedule = new System.Windows.Forms.Timer(this.components);
            this.timerRefresh = new System.Windows.Forms.Timer(this.components);
            this.timerDisconnect = new System.Windows.Forms.Timer(this.components);
            this.notifyIcon1 = new System.Windows.Forms.NotifyIcon(this.components);
            this.trayIconMenu = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.exitToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.checkBoxItem1 = new DevComponents.DotNetBar.CheckBoxItem();
            this.webBrowser1 = new System.Windows.Forms.WebBrowser();
            ((System.ComponentModel.ISupportInitialize)(this.bar1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.bar2)).BeginInit();
            this.trayIconMenu.SuspendLayout();
            this.SuspendLayout();
            // 
            // styleManager1
            // 
            this.styleManager1.ManagerStyle = DevComponents.DotNetBar.eStyle.Office2010Silver;
            // 
            // ribbonControl1
            // 
            this.ribbonControl1.BackgroundStyle.Class = "";
            this.ribbonControl1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.ribbonControl1.CaptionFont = new System.Drawing.Font("Tahoma", 9.75F, System.Drawing.FontStyle.Bold);
            this.ribbonControl1.CaptionVisible = true;
            this.ribbonControl1.Dock = System.Windows.Forms.DockStyle.Top;
            this.ribbonControl1.Font = new System.Drawing.Font("Segoe UI", 9F);
            this.ribbonControl1.KeyTipsFont = new System.Drawing.Font("Tahoma", 7F);
            this.ribbonControl1.Location = new System.Drawing.Point(5, 1);
            this.ribbonControl1.Name = "ribbonControl1";
            this.ribbonControl1.Padding = new System.Windows.Forms.Padding(0, 0, 0, 2);
            this.ribbonControl1.Size = new System.Drawing.Size(474, 27);
            this.ribbonControl1.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.ribbonControl1.TabGroupHeight = 14;
            this.ribbonControl1.TabIndex = 0;
            this.ribbonControl1.Text = "ribbonControl1";
            // 
            // bar1
            // 
            this.bar1.AntiAlias = true;
            this.bar1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(243)))), ((int)(((byte)(243)))), ((int)(((byte)(243)))));
            this.bar1.Dock = System.Windows.Forms.DockStyle.Top;
            this.bar1.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.menuAddButton,
            this.menuBackupNowButton,
            this.menuStopButton,
            this.menuStretchLabel,
            this.menuSettingsButton});
            this.bar1.Location = new System.Drawing.Point(5, 28);
            this.bar1.Name = "bar1";
            this.bar1.SingleLineColor = System.Drawing.SystemColors.ActiveBorder;
            this.bar1.Size = new System.Drawing.Size(474, 44);
            this.bar1.Stretch = true;
            this.bar1.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007;
            this.bar1.TabIndex = 1;
            this.bar1.TabStop = false;
            this.bar1.Text = "bar1";
            this.bar1.ThemeAware = true;
            // 
            // menuAddButton
            // 
            this.menuAddButton.Image = global::PririTo.Properties.Resources.Add32;
            this.menuAddButton.Name = "menuAddButton";
            this.menuAddButton.SubItems.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.menuAddFolderButton,
            this.menuAddFileButton});
            this.menuAddButton.ThemeAware = true;
            this.menuAddButton.Tooltip = "Add new File or Folder to Backup Queue";
            this.menuAddButton.Click += new System.EventHandler(this.menuAddButton_Click);
            // 
            // menuAddFolderButton
            // 
            this.menuAddFolderButton.Image = global::PririTo.Properties.Resources.FolderAdd16;
            this.menuAddFolderButton.Name = "menuAddFolderButton";
            this.menuAddFolderButton.Text = "Add Folder";
            this.menuAddFolderButton.ThemeAware = true;
            this.menuAddFolderButton.Click += new System.EventHandler(this.menuAddButton_Click);
            // 
            // menuAddFileButton
            // 
            this.menuAddFileButton.Image = global::PririTo.Properties.Resources.DocumentAdd16;
            this.menuAddFileButton.Name = "menuAddFileButton";
            this.menuAddFileButton.Text = "Add File(s)";
            this.menuAddFileButton.ThemeAware = true;
            this.menuAddFileButton.Click += new System.EventHandler(this.menuAddFileButton_Click);
            // 
            // menuBackupNowButton
            // 
            this.menuBackupNowButton.Image = global::PririTo.Properties.Resources.Refresh32;
            this.menuBackupNowButton.Name = "menuBackupNowButton";
            this.menuBackupNowButton.ThemeAware = true;
            this.menuBackupNowButton.Tooltip = "Initiate Backup Now";
            this.menuBackupNowButton.Click += new System.EventHandler(this.menuBackupNowButton_Click);
            // 
            // menuStopButton
            // 
            this.menuStopButton.Image = global::PririTo.Properties.Resources.Stop32;
            this.menuStopButton.Name = "menuStopButton";
            this.menuStopButton.ThemeAware = true;
            this.menuStopButton.Tooltip = "Cancel Backup";
            this.menuStopButton.Visible = false;
            this.menuStopButton.Click += new System.EventHandler(this.menuStopButton_Click);
            // 
            // menuStretchLabel
            // 
            this.menuStretchLabel.Name = "menuStretchLabel";
            this.menuStretchLabel.Stretch = true;
            this.menuStretchLabel.ThemeAware = true;
            // 
            // menuSettingsButton
            // 
            this.menuSettingsButton.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.menuSettingsButton.Image = global::PririTo.Properties.Resources.Configuration32;
            this.menuSettingsButton.Name = "menuSettingsButton";
            this.menuSettingsButton.RibbonWordWrap = false;
            this.menuSettingsButton.ThemeAware = true;
            this.menuSettingsButton.Tooltip = "Account Settings && Backup Schedule";
            this.menuSettingsButton.Click += new System.EventHandler(this.menuSettingsButton_Click);
            // 
            // bar2
            // 
            this.bar2.AccessibleDescription =  "DotNetBar Bar (bar2)";
            this.bar2.AccessibleName =  "DotNetBar Bar";
            this.bar2.AccessibleRole =  System.Windows.Forms.AccessibleRole.StatusBar;
            this.bar2.AntiAlias = true;
            this.bar2.BarType = DevComponents.DotNetBar.eBarType.StatusBar;
            this.bar2.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.bar2.Font = new System.Drawing.Font("Segoe UI", 6.75F);
            this.bar2.GrabHandleStyle = DevComponents.DotNetBar.eGrabHandleStyle.ResizeHandle;
            this.bar2.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] {
            this.statusConnectionButton,
            this.statusSpacerLeftLabel,
            this.statusScheduleButton});
            this.bar2.Location = new System.Drawing.Point(5, 312);
            this.bar2.Name = "bar2";
            this.bar2.PaddingBottom = 0;
            this.bar2.PaddingTop = 2;
            this.bar2.Size = new System.Drawing.Size(474, 25);
            this.bar2.Stretch = true;
            this.bar2.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
            this.bar2.TabIndex = 4;
            this.bar2.TabStop = false;
            this.bar2.Text = "bar2";
            // 
            // statusConnectionButton
            // 
            this.statusConnectionButton.Enabled = false;
            this.statusConnectionButton.Image = global::PririTo.Properties.Resources.Network16;
            this.statusConnectionButton.Name = "statusConnectionButton";
            this.statusConnectionButton.Tooltip = "Connection Status";
            // 
            // statusSpacerLeftLabel
            // 
            this.statusSpacerLeftLabel.Name = "statusSpacerLeftLabel";
            this.statusSpacerLeftLabel.Stretch = true;
            this.statusSpacerLeftLabel.Click += new System.EventHandler(this.statusSpacerLeftLabel_Click);
            // 
            // statusScheduleButton
            // 
            this.statusScheduleButton.ButtonStyle = DevComponents.DotNetBar.eButtonStyle.ImageAndText;
            this.statusScheduleButton.Image = global::PririTo.Properties.Resources.Schedule16;
            this.statusScheduleButton.Name = "statusScheduleButton";
            this.statusScheduleButton.Tooltip = "Next Backup - Click to Edit";
            this.statusScheduleButton.Click += new System.EventHandler(this.statusScheduleButton_Click);
            // 
            // flowLayoutPanel1
            // 
            this.flowLayoutPanel1.AllowDrop = true;
            this.flowLayoutPanel1.AutoScroll = true;
            this.flowLayoutPanel1.BackColor = System.Drawing.Color.White;
            this.flowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.flowLayoutPanel1.Location = new System.Drawing.Point(5, 72);
            this.flowLayoutPanel1.Name = "flowLayoutPanel1";
            this.flowLayoutPanel1.Padding = new System.Windows.Forms.Padding(5);
            this.flowLayoutPanel1.Size = new System.Drawing.Size(474, 240);
            this.flowLayoutPanel1.TabIndex = 5;
            this.flowLayoutPanel1.DragDrop += new System.Windows.Forms.DragEventHandler(this.flowLayoutPanel1_DragDrop);
            this.flowLayoutPanel1.DragEnter += new System.Windows.Forms.DragEventHandler(this.flowLayoutPanel1_DragEnter);
            this.flowLayoutPanel1.Paint += new System.Windows.Forms.PaintEventHandler(this.flowLayoutPanel1_Paint);
            this.flowLayoutPanel1.Resize += new System.EventHandler(this.flowLayoutPanel1_Resize);
            // 
            // openFileDialog1
            // 
            this.openFileDialog1.Multiselect = true;
            // 
            // sftp1
            // 
            this.sftp1.SynchronizingObject = this;
            this.sftp1.Timeout = 10000;
            this.sftp1.ConnectCompleted += new System.EventHandler<Quatezo.AsyncMethodCompletedEventArgs>(this.sftp1_ConnectCompleted);
            this.sftp1.UploadFilesCompleted += new System.EventHandler<Quatezo.AsyncMethodCompletedEventArgs>(this.sftp1_UploadFilesCompleted);
            this.sftp1.DownloadFilesCompleted += new System.EventHandler<Quatezo.AsyncMethodCompletedEventArgs>(this.sftp1_DownloadFilesCompleted);
            this.sftp1.ResumeUploadFileCompleted += new System.EventHandler<Quatezo.AsyncMethodCompletedEventArgs>(this.sftp1_ResumeUploadFileCompleted);
            this.sftp1.CommandResponse += new Quatezo.Net.CommandResponseEventHandler(this.sftp1_CommandResponse);
            this.sftp1.StateChanged += new Quatezo.IO.RemoteFileSystemStateChangedEventHandler(this.sftp1_StateChanged);
            this.sftp1.DisconnectCompleted += new System.EventHandler<Quatezo.AsyncMethodCompletedEventArgs>(this.sftp1_DisconnectCompleted);
            this.sftp1.AuthenticateCompleted += new System.EventHandler<Quatezo.AsyncMethodCompletedEventArgs>(this.sftp1_AuthenticateCompleted);
            this.sftp1.TransferConfirm += new Quatezo.IO.TransferConfirmEventHandler(this.sftp1_TransferConfirm);
            this.sftp1.SyncApplyingChange += new Quatezo.IO.SyncApplyingChangeEventHandler(this.sftp1_SyncApplyingChange);
            this.sftp1.SyncSkippedChange += new Quatezo.IO.SyncSkippedChangeEventHandler(this.sftp1_SyncSkippedChange);
            this.sftp1.SyncAppliedChange += new Quatezo.IO.SyncAppliedChangeEventHandler(this.sftp1_SyncAppliedChange);
            this.sftp1.SynchronizeCompleted += new System.EventHandler<Quatezo.AsyncMethodCompletedEventArgs>(this.sftp1_SynchronizeCompleted);
            this.sftp1.Progress += new Quatezo.IO.FileSystemProgressEventHandler(this.sftp1_Progress);
            // 
            // buttonItem1
            // 
            this.buttonItem1.Name = "buttonItem1";
            this.buttonItem1.ThemeAware = true;
            // 
            // timerSchedule
            // 
            this.timerSchedule.Interval = 1000;
            this.timerSchedule.Tick += new System.EventHandler(this.timerSchedule_Tick);
            // 
            // timerRefresh
            // 
            this.timerRefresh.Interval = 3000;
            this.timerRefresh.Tick += new System.EventHandler(this.timerRefresh_Tick);
            // 
            // timerDisconnect
            // 
            this.timerDisconnect.Interval = 1000;
            this.timerDisconnect.Tick += new System.EventHandler(this.timerDisconnect_Tick);
            // 
            // notifyIcon1
            // 
            this.notifyIcon1.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Info;
            this.notifyIcon1.BalloonTipText = "Click icon to open interface";
            this.notifyIcon1.BalloonTipTitle = "Simple Safe Storage";
            this.notifyIcon1.ContextMenuStrip = this.trayIconMenu;
            this.notifyIcon1.Icon = ((System.Drawing.Icon)(resources.GetObject("notifyIcon1.Icon")));
            this.notifyIcon1.Text = "Simple Safe Storage";
            this.notifyIcon1.Visible = true;
            this.notifyIcon1.BalloonTipClicked += new System.EventHandler(this.notifyIcon1_BalloonTipClicked);
            this.notifyIcon1.MouseUp += new System.Windows.Forms.MouseEventHandler(this.notifyIcon1_MouseUp);
            // 
            // trayIconMenu
            // 
            this.trayIconMenu.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.exitToolStripMenuItem});
            this.trayIconMenu.Name = "trayIconMenu";
            this.trayIconMenu.Size = new System.Drawing.Size(93, 26);
            // 
            // exitToolStripMenuItem
            // 
            this.exitToolStripMenuItem.Name = "exitToolStripMenuItem";
            this.exitToolStripMenuItem.Size = new System.Drawing.Size(92, 22);
            this.exitToolStripMenuItem.Text = "Exit";
            this.exitToolStripMenuItem.Click += new System.EventHandler(this.exitToolStripMenuItem_Click);
            // 
            // checkBoxItem1
            // 
            this.checkBoxItem1.Checked = true;
            this.checkBoxItem1.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkBoxItem1.Name = "checkBoxItem1";
            this.checkBoxItem1.Text = "Backup to 2nd location";
            this.checkBoxItem1.ThemeAware = true;
            // 
            // webBrowser1
            // 
            this.webBrowser1.Location = new System.Drawing.Point(135, 2);
            this.webBrowser1.MinimumSize = new System.Drawing.Size(20, 20);
            this.webBrowser1.Name = "webBrowser1";
            this.webBrowser1.Size = new System.Drawing.Size(236, 43);
            this.webBrowser1.TabIndex = 0;
            // 
            // MainForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 14F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(484, 339);
            this.Controls.Add(this.flowLayoutPanel1);
            this.Controls.Add(this.bar1);
            this.Controls.Add(this.ribbonControl1);
            this.Controls.Add(this.bar2);
            this.EnableGlass = false;
            this.Font = new System.Drawing.Font("Tahoma", 9F);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Margin = new System.Windows.Forms.Padding(2);
            this.Name = "MainForm";
            this.ShowInTaskbar = false;
            this.Text = "Simple Safe Storage";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.MainForm_FormClosing);
            this.Load += new System.EventHandler(this.Main_Load);
            this.LocationChanged += new System.EventHandler(this.MainForm_LocationChanged);
            this.Resize += new System.EventHandler(this.MainForm_Resize);
            ((System.ComponentModel.ISupportInitialize)(this.bar1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.bar2)).EndInit();
            this.trayIconMenu.ResumeLayout(false);
            this.ResumeLayout(false);

        }
    }
}
