namespace PririTo
{
    partial class SettingsForm
    {
        #region Generated Code

        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.TabControl tabControl1;
        private System.Windows.Forms.TabPage tabAccount;
        private System.Windows.Forms.TabPage tabSchedule;
        private System.Windows.Forms.Label labelServer;
        private System.Windows.Forms.TextBox textServer;
        private System.Windows.Forms.Label labelPort;
        private System.Windows.Forms.NumericUpDown numericPort;
        private System.Windows.Forms.Label labelUsername;
        private System.Windows.Forms.TextBox textUsername;
        private System.Windows.Forms.Label labelPassword;
        private System.Windows.Forms.TextBox textPassword;
        private System.Windows.Forms.Label labelPrivateKey;
        private System.Windows.Forms.TextBox textPrivateKey;
        private System.Windows.Forms.Label labelScheduleType;
        private System.Windows.Forms.ComboBox comboScheduleType;
        private System.Windows.Forms.Label labelInterval;
        private System.Windows.Forms.NumericUpDown numericInterval;
        private System.Windows.Forms.Label labelTime;
        private System.Windows.Forms.DateTimePicker timeSchedule;
        private System.Windows.Forms.Label labelDay;
        private System.Windows.Forms.ComboBox comboDay;
        private System.Windows.Forms.Label labelDate;
        private System.Windows.Forms.NumericUpDown numericDate;
        private System.Windows.Forms.Button buttonOK;
        private System.Windows.Forms.Button buttonCancel;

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
            this.tabControl1 = new System.Windows.Forms.TabControl();
            this.tabAccount = new System.Windows.Forms.TabPage();
            this.tabSchedule = new System.Windows.Forms.TabPage();
            this.labelServer = new System.Windows.Forms.Label();
            this.textServer = new System.Windows.Forms.TextBox();
            this.labelPort = new System.Windows.Forms.Label();
            this.numericPort = new System.Windows.Forms.NumericUpDown();
            this.labelUsername = new System.Windows.Forms.Label();
            this.textUsername = new System.Windows.Forms.TextBox();
            this.labelPassword = new System.Windows.Forms.Label();
            this.textPassword = new System.Windows.Forms.TextBox();
            this.labelPrivateKey = new System.Windows.Forms.Label();
            this.textPrivateKey = new System.Windows.Forms.TextBox();
            this.labelScheduleType = new System.Windows.Forms.Label();
            this.comboScheduleType = new System.Windows.Forms.ComboBox();
            this.labelInterval = new System.Windows.Forms.Label();
            this.numericInterval = new System.Windows.Forms.NumericUpDown();
            this.labelTime = new System.Windows.Forms.Label();
            this.timeSchedule = new System.Windows.Forms.DateTimePicker();
            this.labelDay = new System.Windows.Forms.Label();
            this.comboDay = new System.Windows.Forms.ComboBox();
            this.labelDate = new System.Windows.Forms.Label();
            this.numericDate = new System.Windows.Forms.NumericUpDown();
            this.buttonOK = new System.Windows.Forms.Button();
            this.buttonCancel = new System.Windows.Forms.Button();
            this.tabControl1.SuspendLayout();
            this.tabAccount.SuspendLayout();
            this.tabSchedule.SuspendLayout();
            this.SuspendLayout();
            // 
            // tabControl1
            // 
            this.tabControl1.Controls.Add(this.tabAccount);
            this.tabControl1.Controls.Add(this.tabSchedule);
            this.tabControl1.Location = new System.Drawing.Point(12, 12);
            this.tabControl1.Name = "tabControl1";
            this.tabControl1.SelectedIndex = 0;
            this.tabControl1.Size = new System.Drawing.Size(360, 207);
            this.tabControl1.TabIndex = 0;
            // 
            // tabAccount
            // 
            this.tabAccount.Controls.Add(this.labelServer);
            this.tabAccount.Controls.Add(this.textServer);
            this.tabAccount.Controls.Add(this.labelPort);
            this.tabAccount.Controls.Add(this.numericPort);
            this.tabAccount.Controls.Add(this.labelUsername);
            this.tabAccount.Controls.Add(this.textUsername);
            this.tabAccount.Controls.Add(this.labelPassword);
            this.tabAccount.Controls.Add(this.textPassword);
            this.tabAccount.Controls.Add(this.labelPrivateKey);
            this.tabAccount.Controls.Add(this.textPrivateKey);
            this.tabAccount.Location = new System.Drawing.Point(4, 23);
            this.tabAccount.Name = "tabAccount";
            this.tabAccount.Padding = new System.Windows.Forms.Padding(3);
            this.tabAccount.Size = new System.Drawing.Size(352, 180);
            this.tabAccount.TabIndex = 0;
            this.tabAccount.Text = "Account";
            this.tabAccount.UseVisualStyleBackColor = true;
            // 
            // tabSchedule
            // 
            this.tabSchedule.Controls.Add(this.labelScheduleType);
            this.tabSchedule.Controls.Add(this.comboScheduleType);
            this.tabSchedule.Controls.Add(this.labelInterval);
            this.tabSchedule.Controls.Add(this.numericInterval);
            this.tabSchedule.Controls.Add(this.labelTime);
            this.tabSchedule.Controls.Add(this.timeSchedule);
            this.tabSchedule.Controls.Add(this.labelDay);
            this.tabSchedule.Controls.Add(this.comboDay);
            this.tabSchedule.Controls.Add(this.labelDate);
            this.tabSchedule.Controls.Add(this.numericDate);
            this.tabSchedule.Location = new System.Drawing.Point(4, 23);
            this.tabSchedule.Name = "tabSchedule";
            this.tabSchedule.Padding = new System.Windows.Forms.Padding(3);
            this.tabSchedule.Size = new System.Drawing.Size(352, 180);
            this.tabSchedule.TabIndex = 1;
            this.tabSchedule.Text = "Backup Schedule";
            this.tabSchedule.UseVisualStyleBackColor = true;
            // 
            // labelServer
            // 
            this.labelServer.AutoSize = true;
            this.labelServer.Location = new System.Drawing.Point(12, 21);
            this.labelServer.Name = "labelServer";
            this.labelServer.TabIndex = 0;
            this.labelServer.Text = "Server:";
            // 
            // textServer
            // 
            this.textServer.Location = new System.Drawing.Point(130, 18);
            this.textServer.Name = "textServer";
            this.textServer.Size = new System.Drawing.Size(200, 22);
            this.textServer.TabIndex = 1;
            // 
            // labelPort
            // 
            this.labelPort.AutoSize = true;
            this.labelPort.Location = new System.Drawing.Point(12, 53);
            this.labelPort.Name = "labelPort";
            this.labelPort.TabIndex = 2;
            this.labelPort.Text = "Port:";
            // 
            // numericPort
            // 
            this.numericPort.Location = new System.Drawing.Point(130, 50);
            this.numericPort.Name = "numericPort";
            this.numericPort.Size = new System.Drawing.Size(200, 22);
            this.numericPort.TabIndex = 3;
            this.numericPort.Maximum = new decimal(new int[] {
            65535,
            0,
            0,
            0});
            this.numericPort.Minimum = new decimal(new int[] {
            1,
            0,
            0,
            0});
            // 
            // labelUsername
            // 
            this.labelUsername.AutoSize = true;
            this.labelUsername.Location = new System.Drawing.Point(12, 85);
            this.labelUsername.Name = "labelUsername";
            this.labelUsername.TabIndex = 4;
            this.labelUsername.Text = "Username:";
            // 
            // textUsername
            // 
            this.textUsername.Location = new System.Drawing.Point(130, 82);
            this.textUsername.Name = "textUsername";
            this.textUsername.Size = new System.Drawing.Size(200, 22);
            this.textUsername.TabIndex = 5;
            // 
            // labelPassword
            // 
            this.labelPassword.AutoSize = true;
            this.labelPassword.Location = new System.Drawing.Point(12, 117);
            this.labelPassword.Name = "labelPassword";
            this.labelPassword.TabIndex = 6;
            this.labelPassword.Text = "Password:";
            // 
            // textPassword
            // 
            this.textPassword.Location = new System.Drawing.Point(130, 114);
            this.textPassword.Name = "textPassword";
            this.textPassword.Size = new System.Drawing.Size(200, 22);
            this.textPassword.TabIndex = 7;
            this.textPassword.UseSystemPasswordChar = true;
            // 
            // labelPrivateKey
            // 
            this.labelPrivateKey.AutoSize = true;
            this.labelPrivateKey.Location = new System.Drawing.Point(12, 149);
            this.labelPrivateKey.Name = "labelPrivateKey";
            this.labelPrivateKey.TabIndex = 8;
            this.labelPrivateKey.Text = "Private key:";
            // 
            // textPrivateKey
            // 
            this.textPrivateKey.Location = new System.Drawing.Point(130, 146);
            this.textPrivateKey.Name = "textPrivateKey";
            this.textPrivateKey.Size = new System.Drawing.Size(200, 22);
            this.textPrivateKey.TabIndex = 9;
            // 
            // labelScheduleType
            // 
            this.labelScheduleType.AutoSize = true;
            this.labelScheduleType.Location = new System.Drawing.Point(12, 21);
            this.labelScheduleType.Name = "labelScheduleType";
            this.labelScheduleType.TabIndex = 0;
            this.labelScheduleType.Text = "Back up:";
            // 
            // comboScheduleType
            // 
            this.comboScheduleType.Location = new System.Drawing.Point(130, 18);
            this.comboScheduleType.Name = "comboScheduleType";
            this.comboScheduleType.Size = new System.Drawing.Size(200, 22);
            this.comboScheduleType.TabIndex = 1;
            this.comboScheduleType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboScheduleType.Items.AddRange(new object[] {
            "Every few minutes",
            "Daily",
            "Weekly",
            "Monthly",
            "Only when I ask"});
            this.comboScheduleType.SelectedIndexChanged += new System.EventHandler(this.comboScheduleType_SelectedIndexChanged);
            // 
            // labelInterval
            // 
            this.labelInterval.AutoSize = true;
            this.labelInterval.Location = new System.Drawing.Point(12, 53);
            this.labelInterval.Name = "labelInterval";
            this.labelInterval.TabIndex = 2;
            this.labelInterval.Text = "Every (minutes):";
            // 
            // numericInterval
            // 
            this.numericInterval.Location = new System.Drawing.Point(130, 50);
            this.numericInterval.Name = "numericInterval";
            this.numericInterval.Size = new System.Drawing.Size(200, 22);
            this.numericInterval.TabIndex = 3;
            this.numericInterval.Maximum = new decimal(new int[] {
            1440,
            0,
            0,
            0});
            this.numericInterval.Minimum = new decimal(new int[] {
            1,
            0,
            0,
            0});
            // 
            // labelTime
            // 
            this.labelTime.AutoSize = true;
            this.labelTime.Location = new System.Drawing.Point(12, 85);
            this.labelTime.Name = "labelTime";
            this.labelTime.TabIndex = 4;
            this.labelTime.Text = "At:";
            // 
            // timeSchedule
            // 
            this.timeSchedule.Location = new System.Drawing.Point(130, 82);
            this.timeSchedule.Name = "timeSchedule";
            this.timeSchedule.Size = new System.Drawing.Size(200, 22);
            this.timeSchedule.TabIndex = 5;
            this.timeSchedule.CustomFormat = "h:mm tt";
            this.timeSchedule.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
            this.timeSchedule.ShowUpDown = true;
            // 
            // labelDay
            // 
            this.labelDay.AutoSize = true;
            this.labelDay.Location = new System.Drawing.Point(12, 117);
            this.labelDay.Name = "labelDay";
            this.labelDay.TabIndex = 6;
            this.labelDay.Text = "On:";
            // 
            // comboDay
            // 
            this.comboDay.Location = new System.Drawing.Point(130, 114);
            this.comboDay.Name = "comboDay";
            this.comboDay.Size = new System.Drawing.Size(200, 22);
            this.comboDay.TabIndex = 7;
            this.comboDay.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboDay.Items.AddRange(new object[] {
            "Sunday",
            "Monday",
            "Tuesday",
            "Wednesday",
            "Thursday",
            "Friday",
            "Saturday"});
            // 
            // labelDate
            // 
            this.labelDate.AutoSize = true;
            this.labelDate.Location = new System.Drawing.Point(12, 149);
            this.labelDate.Name = "labelDate";
            this.labelDate.TabIndex = 8;
            this.labelDate.Text = "On day of month:";
            // 
            // numericDate
            // 
            this.numericDate.Location = new System.Drawing.Point(130, 146);
            this.numericDate.Name = "numericDate";
            this.numericDate.Size = new System.Drawing.Size(200, 22);
            this.numericDate.TabIndex = 9;
            this.numericDate.Maximum = new decimal(new int[] {
            31,
            0,
            0,
            0});
            this.numericDate.Minimum = new decimal(new int[] {
            1,
            0,
            0,
            0});
            // 
            // buttonOK
            // 
            this.buttonOK.Location = new System.Drawing.Point(216, 228);
            this.buttonOK.Name = "buttonOK";
            this.buttonOK.Size = new System.Drawing.Size(75, 25);
            this.buttonOK.TabIndex = 1;
            this.buttonOK.Text = "OK";
            this.buttonOK.Click += new System.EventHandler(this.buttonOK_Click);
            // 
            // buttonCancel
            // 
            this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.buttonCancel.Location = new System.Drawing.Point(297, 228);
            this.buttonCancel.Name = "buttonCancel";
            this.buttonCancel.Size = new System.Drawing.Size(75, 25);
            this.buttonCancel.TabIndex = 2;
            this.buttonCancel.Text = "Cancel";
            // 
            // SettingsForm
            // 
            this.AcceptButton = this.buttonOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 14F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.buttonCancel;
            this.ClientSize = new System.Drawing.Size(384, 265);
            this.Controls.Add(this.tabControl1);
            this.Controls.Add(this.buttonOK);
            this.Controls.Add(this.buttonCancel);
            this.Font = new System.Drawing.Font("Tahoma", 9F);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SettingsForm";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Account Settings & Backup Schedule";
            this.tabControl1.ResumeLayout(false);
            this.tabAccount.ResumeLayout(false);
            this.tabAccount.PerformLayout();
            this.tabSchedule.ResumeLayout(false);
            this.tabSchedule.PerformLayout();
            this.ResumeLayout(false);

        }
    }
}
