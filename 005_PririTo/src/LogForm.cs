using System.Windows.Forms;

namespace PririTo
{
    /// <summary>
    /// Shows the log that MainForm writes. Closing the window only hides it, so that the log
    /// keeps its text and the window can be shown again.
    /// </summary>
    public partial class LogForm : Form
    {
        public LogForm()
        {
            InitializeComponent();
        }

        private void LogForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (e.CloseReason == CloseReason.UserClosing)
            {
                e.Cancel = true;
                Hide();
            }
        }
    }
}
