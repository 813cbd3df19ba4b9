/*
 * Each test opens an App, a disposable harness that writes files and reaches members of the
 * program by name through Call and Field. Some tests give it a MainForm first. Path mapping is
 * checked on PathEntry directly. Shortening goes through ParsePathName, and scheduling through
 * SetSchedule, read back from _nextBackupDate, statusScheduleButton and timerSchedule. The backup
 * test adds entries, backs up, deletes the files and backs up again.
 */
using System;
using System.Globalization;
using System.IO;
using System.Windows.Forms;
using Xunit;

namespace PririTo.Tests
{
    // The rules that the jobs rest on: where an entry goes on the server, how its path is shown,
    // when the next backup is due, and what a backup makes of an entry that is gone.
    public class RuleTests
    {
        /// <summary>
        /// Every remote path starts with this prefix, then the local path with its leading slashes
        /// trimmed; a Windows path loses the colon after its drive letter and its backslashes
        /// become slashes, so C:\Data\a.txt maps to the prefix plus C/Data/a.txt.
        /// </summary>
        static readonly string Machine = "BELLERO/" + Environment.MachineName + "/";

        [Fact]
        public void PathEntryMapsLocalPathsOntoTheServer()
        {
            using (var app = new App(false))
            {
                string file = app.Write("docs/a.txt", "alpha");
                var entry = new PathEntry(file);
                Assert.Equal(Machine + file.TrimStart('/'), entry.RemoteFilePath);
                Assert.Equal(Machine + Path.GetDirectoryName(file).TrimStart('/'), entry.RemoteFileFolder);
                Assert.Equal(Path.GetDirectoryName(file), entry.LocalFileFolder);
                Assert.Equal("a.txt", entry.FileName);
                Assert.Equal(Machine + "C/Data/a.txt", new PathEntry(@"C:\Data\a.txt").RemoteFilePath);

                // FileType is read afresh on each access: the same entry reports Normal while its
                // file exists and Offline once it is deleted, and a folder path reports Directory.
                Assert.Equal(FileAttributes.Normal, entry.FileType);
                Assert.Equal(FileAttributes.Directory, new PathEntry(entry.LocalFileFolder).FileType);
                File.Delete(file);
                Assert.Equal(FileAttributes.Offline, entry.FileType);
            }
        }

        [Fact]
        public void LongPathsAreShortenedBeforeTheirName()
        {
            using (var app = new App(false))
            {
                app.Form = new MainForm();
                // ParsePathName fits a path into 38 characters, keeping the file name and cutting
                // the folders: the 44-character path below becomes 23 characters of folders, three
                // dots and /report.docx. A name that cannot fit is itself cut so that it and the
                // dots fill the 38, behind a slash when the path has folders.
                Func<string, string> shown = p => (string)app.Call("ParsePathName", p, 38);

                Assert.Equal("/home/u/a.txt", shown("/home/u/a.txt"));
                Assert.Equal("/home/user/projects/dee.../report.docx", shown("/home/user/projects/deep/folder/report.docx"));
                Assert.Equal("/" + new string('n', 34) + "...", shown("/x/" + new string('n', 50)));
                Assert.Equal(new string('a', 35) + "...", shown(new string('a', 50)));
            }
        }

        [Theory]
        [InlineData("REALTIME")]
        [InlineData("DAILY")]
        [InlineData("WEEKLY")]
        [InlineData("MONTHLY")]
        [InlineData("MONTHLY", 31)]
        [InlineData("ONDEMAND")]
        public void ScheduleSetsTheNextBackup(string type, int date = 0)
        {
            using (var app = new App(false))
            {
                app.Form = new MainForm();
                // at is today at the clock time of an hour ago, so the scheduled time has normally
                // passed; just after midnight it lands late today instead, which is why the cases
                // below compare at with now.
                DateTime now = DateTime.Now, at = DateTime.Today + now.AddHours(-1).TimeOfDay;
                int day = date == 0 ? now.Day : date;
                // Seconds and milliseconds are dropped because the setting is written only to the
                // minute as h:mm tt.
                at = at.AddSeconds(-at.Second).AddMilliseconds(-at.Millisecond);
                App.Setting("ScheduleType", type);
                App.Setting("ScheduleRealtimeInterval", 30);
                App.Setting("ScheduleTime", at.ToString("h:mm tt", CultureInfo.InvariantCulture));
                App.Setting("ScheduleDay", (int)now.DayOfWeek);
                App.Setting("ScheduleDate", day);
                App.Setting("LastBackupDate", now.AddHours(-2));
                // In a culture that writes the day before the month.
                CultureInfo culture = CultureInfo.CurrentCulture, britain = new CultureInfo("en-GB");
                CultureInfo.CurrentCulture = britain;
                app.Call("SetSchedule");
                CultureInfo.CurrentCulture = culture;

                // The time of day has passed today, so it is due a day, a week or a month on; the
                // realtime interval runs from the last backup.
                DateTime? due = null;
                string shown = null;
                switch (type)
                {
                    case "REALTIME": due = now.AddHours(-2).AddMinutes(30); shown = "30 mins"; break;
                    case "DAILY": due = at < now ? at.AddDays(1) : at; shown = due.Value.ToString("h:mm tt", britain); break;
                    case "WEEKLY": due = at < now ? at.AddDays(7) : at; shown = due.Value.ToString("ddd, h:mm tt", britain); break;
                    case "MONTHLY":
                        // A day that the month lacks is its last day.
                        Func<DateTime, DateTime> on = d => d.AddDays(Math.Min(day, DateTime.DaysInMonth(d.Year, d.Month)) - d.Day);
                        due = on(at) < now ? on(at.AddMonths(1)) : on(at);
                        break;
                    case "ONDEMAND": shown = "Unscheduled"; break;
                }
                // The two-second window allows for time passing between now above and the call.
                var next = app.Field<DateTime>("_nextBackupDate");
                if (due.HasValue)
                    Assert.InRange((next - due.Value).TotalSeconds, -2, 2);
                else
                    Assert.Equal(DateTime.MaxValue, next);
                if (shown != null)
                    Assert.Equal(shown, app.Field<DevComponents.DotNetBar.BaseItem>("statusScheduleButton").Text);
                // On demand there is no due date, so the next backup is DateTime.MaxValue and the
                // schedule timer is off; with a due date it must be on.
                Assert.Equal(due.HasValue, app.Field<Timer>("timerSchedule").Enabled);
            }
        }

        [Fact]
        public void BackupReportsAnEntryThatIsGone()
        {
            using (var app = new App())
            {
                string one = app.Write("one.txt", "one"), two = app.Write("two.txt", "two");
                app.Call("AddPath", one);
                app.Call("AddPath", two);
                app.BackUp();
                File.Delete(one);
                // With LastUpdate cleared to DateTime.MinValue, the second entry's message below
                // lacks the Restore hint that the first entry, which keeps its time from the first
                // backup, still gets.
                app.List[1].LastUpdate = DateTime.MinValue;
                File.Delete(two);

                app.BackUp();
                Assert.Equal("File or Directory does not exist. Use <strong>'Restore'</strong> to retrieve from backup.", app.List[0].ErrorMessage);
                Assert.Equal("File or Directory does not exist. ", app.List[1].ErrorMessage);
                Assert.Contains("does not exist", app.PathButton(0).Text);
            }
        }
    }
}
