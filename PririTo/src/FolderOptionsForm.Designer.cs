namespace PririTo
{
    partial class FolderOptionsForm
    {
        #region Generated Code

        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.Label labelPath;
        private System.Windows.Forms.TextBox textPath;
        private System.Windows.Forms.Button buttonBrowse;
        private System.Windows.Forms.Label labelFileMask;
        private System.Windows.Forms.TextBox textFileMask;
        private System.Windows.Forms.CheckBox checkRecursive;
        private System.Windows.Forms.CheckBox checkIgnoreHidden;
        private System.Windows.Forms.Button buttonOK;
        private System.Windows.Forms.Button buttonCancel;
        public System.Windows.Forms.FolderBrowserDialog folderBrowserDialog1;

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
            this.labelPath = new System.Windows.Forms.Label();
            this.textPath = new System.Windows.Forms.TextBox();
            this.buttonBrowse = new System.Windows.Forms.Button();
            this.labelFileMask = new System.Windows.Forms.Label();
            this.textFileMask = new System.Windows.Forms.TextBox();
            this.checkRecursive = new System.Windows.Forms.CheckBox();
            this.checkIgnoreHidden = new System.Windows.Forms.CheckBox();
            this.buttonOK = new System.Windows.Forms.Button();
            this.buttonCancel = new System.Windows.Forms.Button();
            this.folderBrowserDialog1 = new System.Windows.Forms.FolderBrowserDialog();
            this.SuspendLayout();
            // 
            // labelPath
            // 
            this.labelPath.AutoSize = true;
            this.labelPath.Location = new System.Drawing.Point(12, 15);
            this.labelPath.Name = "labelPath";
            this.labelPath.TabIndex = 0;
            this.labelPath.Text = "Folder:";
            // 
            // textPath
            // 
            this.textPath.Location = new System.Drawing.Point(90, 12);
            this.textPath.Name = "textPath";
            this.textPath.Size = new System.Drawing.Size(216, 22);
            this.textPath.TabIndex = 1;
            // 
            // buttonBrowse
            // 
            this.buttonBrowse.Image = global::PririTo.Properties.Resources.FolderBrowse16;
            this.buttonBrowse.Location = new System.Drawing.Point(312, 11);
            this.buttonBrowse.Name = "buttonBrowse";
            this.buttonBrowse.Size = new System.Drawing.Size(80, 24);
            this.buttonBrowse.TabIndex = 2;
            this.buttonBrowse.Text = "Browse";
            this.buttonBrowse.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.buttonBrowse.Click += new System.EventHandler(this.buttonBrowse_Click);
            // 
            // labelFileMask
            // 
            this.labelFileMask.AutoSize = true;
            this.labelFileMask.Location = new System.Drawing.Point(12, 45);
            this.labelFileMask.Name = "labelFileMask";
            this.labelFileMask.TabIndex = 3;
            this.labelFileMask.Text = "File mask:";
            // 
            // textFileMask
            // 
            this.textFileMask.Location = new System.Drawing.Point(90, 42);
            this.textFileMask.Name = "textFileMask";
            this.textFileMask.Size = new System.Drawing.Size(120, 22);
            this.textFileMask.TabIndex = 4;
            // 
            // checkRecursive
            // 
            this.checkRecursive.AutoSize = true;
            this.checkRecursive.Location = new System.Drawing.Point(90, 72);
            this.checkRecursive.Name = "checkRecursive";
            this.checkRecursive.TabIndex = 5;
            this.checkRecursive.Text = "Include subfolders";
            // 
            // checkIgnoreHidden
            // 
            this.checkIgnoreHidden.AutoSize = true;
            this.checkIgnoreHidden.Location = new System.Drawing.Point(90, 96);
            this.checkIgnoreHidden.Name = "checkIgnoreHidden";
            this.checkIgnoreHidden.TabIndex = 6;
            this.checkIgnoreHidden.Text = "Skip hidden files";
            // 
            // buttonOK
            // 
            this.buttonOK.Location = new System.Drawing.Point(236, 128);
            this.buttonOK.Name = "buttonOK";
            this.buttonOK.Size = new System.Drawing.Size(75, 25);
            this.buttonOK.TabIndex = 7;
            this.buttonOK.Text = "OK";
            this.buttonOK.Click += new System.EventHandler(this.buttonOK_Click);
            // 
            // buttonCancel
            // 
            this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.buttonCancel.Location = new System.Drawing.Point(317, 128);
            this.buttonCancel.Name = "buttonCancel";
            this.buttonCancel.Size = new System.Drawing.Size(75, 25);
            this.buttonCancel.TabIndex = 8;
            this.buttonCancel.Text = "Cancel";
            // 
            // folderBrowserDialog1
            // 
            this.folderBrowserDialog1.Description = "Choose the folder to back up.";
            // 
            // FolderOptionsForm
            // 
            this.AcceptButton = this.buttonOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 14F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.buttonCancel;
            this.ClientSize = new System.Drawing.Size(404, 165);
            this.Controls.Add(this.labelPath);
            this.Controls.Add(this.textPath);
            this.Controls.Add(this.buttonBrowse);
            this.Controls.Add(this.labelFileMask);
            this.Controls.Add(this.textFileMask);
            this.Controls.Add(this.checkRecursive);
            this.Controls.Add(this.checkIgnoreHidden);
            this.Controls.Add(this.buttonOK);
            this.Controls.Add(this.buttonCancel);
            this.Font = new System.Drawing.Font("Tahoma", 9F);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FolderOptionsForm";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Folder Options";
            this.ResumeLayout(false);
            this.PerformLayout();

        }
    }
}
