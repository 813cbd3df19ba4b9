using System.Windows.Forms;

namespace PririTo
{
    /// <summary>
    /// Asks before a path is removed from the list, and whether its backup on the server goes too.
    /// Answers DialogResult.Yes to remove.
    /// </summary>
    public partial class RemoveConfirmForm : Form
    {
        public RemoveConfirmForm()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The path shown to the user.
        /// </summary>
        public string FilePath
        {
            get { return labelPath.Text; }
            set { labelPath.Text = value; }
        }

        /// <summary>
        /// Whether the backup on the server is to be deleted as well.
        /// </summary>
        public bool RemoveBackup
        {
            get { return checkRemoveBackup.Checked; }
        }
    }
}
