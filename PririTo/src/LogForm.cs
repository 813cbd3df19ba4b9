using System;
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

        /// <summary>
        /// Mono's TextBox throws a NullReferenceException (in Document.SelectionLength) when its
        /// text is replaced while a part of it is selected, as all of it is when the window opens,
        /// and it builds its text anew on every read; so text that only grows is appended, and the
        /// text is kept as a string too.
        /// </summary>
        private class LogTextBox : TextBox
        {
            private string _text = "";

            public override string Text
            {
                get { return _text; }
                set
                {
                    var old = _text;
                    _text = value ?? "";
                    if (_text.StartsWith(old, StringComparison.Ordinal))
                        AppendText(_text.Substring(old.Length));
                    else
                        base.Text = _text;
                }
            }
        }
    }
}
