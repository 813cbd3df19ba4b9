namespace PririTo
{
    partial class RemoveConfirmForm
    {
        #region Generated Code

        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.Label labelQuestion;
        private System.Windows.Forms.Label labelPath;
        private System.Windows.Forms.CheckBox checkRemoveBackup;
        private System.Windows.Forms.Button buttonRemove;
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
            this.labelQuestion = new System.Windows.Forms.Label();
            this.labelPath = new System.Windows.Forms.Label();
            this.checkRemoveBackup = new System.Windows.Forms.CheckBox();
            this.buttonRemove = new System.Windows.Forms.Button();
            this.buttonCancel = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // labelQuestion
            // 
            this.labelQuestion.AutoSize = true;
            this.labelQuestion.Location = new System.Drawing.Point(12, 12);
            this.labelQuestion.Name = "labelQuestion";
            this.labelQuestion.TabIndex = 0;
            this.labelQuestion.Text = "Remove this item from the backup list?";
            // 
            // labelPath
            // 
            this.labelPath.Font = new System.Drawing.Font("Tahoma", 9F, System.Drawing.FontStyle.Bold);
            this.labelPath.Location = new System.Drawing.Point(12, 36);
            this.labelPath.Name = "labelPath";
            this.labelPath.Size = new System.Drawing.Size(380, 18);
            this.labelPath.TabIndex = 1;
            // 
            // checkRemoveBackup
            // 
            this.checkRemoveBackup.AutoSize = true;
            this.checkRemoveBackup.Location = new System.Drawing.Point(12, 64);
            this.checkRemoveBackup.Name = "checkRemoveBackup";
            this.checkRemoveBackup.TabIndex = 2;
            this.checkRemoveBackup.Text = "Also remove the backup from the server";
            // 
            // buttonRemove
            // 
            this.buttonRemove.DialogResult = System.Windows.Forms.DialogResult.Yes;
            this.buttonRemove.Location = new System.Drawing.Point(236, 96);
            this.buttonRemove.Name = "buttonRemove";
            this.buttonRemove.Size = new System.Drawing.Size(75, 25);
            this.buttonRemove.TabIndex = 3;
            this.buttonRemove.Text = "Remove";
            // 
            // buttonCancel
            // 
            this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.buttonCancel.Location = new System.Drawing.Point(317, 96);
            this.buttonCancel.Name = "buttonCancel";
            this.buttonCancel.Size = new System.Drawing.Size(75, 25);
            this.buttonCancel.TabIndex = 4;
            this.buttonCancel.Text = "Cancel";
            // 
            // RemoveConfirmForm
            // 
            this.AcceptButton = this.buttonRemove;
            this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 14F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.buttonCancel;
            this.ClientSize = new System.Drawing.Size(404, 133);
            this.Controls.Add(this.labelQuestion);
            this.Controls.Add(this.labelPath);
            this.Controls.Add(this.checkRemoveBackup);
            this.Controls.Add(this.buttonRemove);
            this.Controls.Add(this.buttonCancel);
            this.Font = new System.Drawing.Font("Tahoma", 9F);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "RemoveConfirmForm";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Remove";
            this.ResumeLayout(false);
            this.PerformLayout();

        }
    }
}
