using System;
using System.IO;
using System.Windows.Forms;

namespace PririTo
{
    /// <summary>
    /// Edits a folder's path and what of it is backed up. Given null it makes a new PathEntry;
    /// given an entry it changes that entry in place when the user answers OK.
    /// </summary>
    public partial class FolderOptionsForm : Form
    {
        private PathEntry _pathEntry;

        public FolderOptionsForm(PathEntry pathEntry)
        {
            InitializeComponent();

            _pathEntry = pathEntry;
            var shown = pathEntry ?? new PathEntry();
            textPath.Text = shown.FilePath;
            textFileMask.Text = shown.FileMask;
            checkRecursive.Checked = shown.Recursive;
            checkIgnoreHidden.Checked = shown.IgnoreHidden;
        }

        /// <summary>
        /// The new or edited entry, once the user has answered OK.
        /// </summary>
        public PathEntry PathEntry
        {
            get { return _pathEntry; }
        }

        private void buttonBrowse_Click(object sender, EventArgs e)
        {
            // An empty path keeps the folder that the caller set on the dialog.
            if (textPath.Text != "")
                folderBrowserDialog1.SelectedPath = textPath.Text;

            if (folderBrowserDialog1.ShowDialog(this) == DialogResult.OK)
                textPath.Text = folderBrowserDialog1.SelectedPath;
        }

        private void buttonOK_Click(object sender, EventArgs e)
        {
            if (!Directory.Exists(textPath.Text))
            {
                MessageBox.Show(this, "Please choose an existing folder.", "Folder Options", MessageBoxButtons.OK);
                return;
            }

            if (_pathEntry == null)
                _pathEntry = new PathEntry();

            _pathEntry.FilePath = textPath.Text;
            _pathEntry.FileMask = textFileMask.Text;
            _pathEntry.Recursive = checkRecursive.Checked;
            _pathEntry.IgnoreHidden = checkIgnoreHidden.Checked;

            DialogResult = DialogResult.OK;
        }
    }
}
