/*
 * A settings dialog that copies the stored account and schedule values into its controls when
 * built, and writes them back and saves them only when OK is clicked. The schedule type is stored
 * as a name from ScheduleTypes but shown by list position, so the array and the list items must
 * stay in the same order.
 */
using System;
using System.Globalization;
using System.Windows.Forms;

namespace PririTo
{
    /// <summary>
    /// Edits the account of the backup server (tab 0) and the backup schedule (tab 1), and saves
    /// them when the user answers OK.
    /// </summary>
    public partial class SettingsForm : Form
    {
        /// <summary>
        /// The values of the ScheduleType setting, in the order of the schedule list.
        /// </summary>
        private static readonly string[] ScheduleTypes = { "REALTIME", "DAILY", "WEEKLY", "MONTHLY", "ONDEMAND" };

        public SettingsForm()
            : this(0)
        {
        }

        /// <summary>
        /// tab is the index of the page shown first; the parameterless constructor opens page 0.
        /// </summary>
        public SettingsForm(int tab)
        {
            InitializeComponent();
            tabControl1.SelectedIndex = tab;

            var settings = Properties.Settings.Default;
            textServer.Text = settings.AccountServer;
            numericPort.Value = settings.AccountPort;
            textUsername.Text = settings.AccountUsername;
            textPassword.Text = settings.AccountPassword;
            textPrivateKey.Text = settings.AccountPrivateKey;

            // A stored type that is not in ScheduleTypes gives index -1, which Math.Max turns into
            // 0, so the list falls back to REALTIME.
            comboScheduleType.SelectedIndex = Math.Max(0, Array.IndexOf(ScheduleTypes, settings.ScheduleType));
            numericInterval.Value = settings.ScheduleRealtimeInterval;
            DateTime time;
            // If the stored time cannot be parsed, the picker keeps its designer value; otherwise
            // only the time of day is kept, placed on today's date.
            if (DateTime.TryParse(settings.ScheduleTime, out time))
                timeSchedule.Value = DateTime.Today + time.TimeOfDay;
            comboDay.SelectedIndex = settings.ScheduleDay;
            numericDate.Value = settings.ScheduleDate;
        }

        /// <summary>
        /// Enables the fields that the chosen kind of schedule uses.
        /// </summary>
        private void comboScheduleType_SelectedIndexChanged(object sender, EventArgs e)
        {
            var type = ScheduleTypes[comboScheduleType.SelectedIndex];
            numericInterval.Enabled = type == "REALTIME";
            timeSchedule.Enabled = type == "DAILY" || type == "WEEKLY" || type == "MONTHLY";
            comboDay.Enabled = type == "WEEKLY";
            numericDate.Enabled = type == "MONTHLY";
        }

        private void buttonOK_Click(object sender, EventArgs e)
        {
            var settings = Properties.Settings.Default;
            settings.AccountServer = textServer.Text.Trim();
            settings.AccountPort = (int)numericPort.Value;
            settings.AccountUsername = textUsername.Text.Trim();
            settings.AccountPassword = textPassword.Text;
            settings.AccountPrivateKey = textPrivateKey.Text.Trim();

            settings.ScheduleType = ScheduleTypes[comboScheduleType.SelectedIndex];
            // Fields disabled for the chosen schedule kind are still saved with whatever they
            // hold.
            settings.ScheduleRealtimeInterval = (int)numericInterval.Value;
            // Written with the invariant culture so the stored text does not depend on the user's
            // locale; 14:05 is stored as "2:05 PM".
            settings.ScheduleTime = timeSchedule.Value.ToString("h:mm tt", CultureInfo.InvariantCulture);
            settings.ScheduleDay = comboDay.SelectedIndex;
            settings.ScheduleDate = (int)numericDate.Value;
            settings.Save();

            DialogResult = DialogResult.OK;
        }
    }
}
