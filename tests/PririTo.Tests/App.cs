using System;
using System.ComponentModel;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using Xunit;

// One window at a time: the forms share the settings and the X display.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace PririTo.Tests
{
    // The sshd of tests/servers/sshd.sh and its account, from the TEST_* variables.
    static class Server
    {
        public static readonly int Port = int.Parse(Environment.GetEnvironmentVariable("TEST_SSH_PORT") ??
            (int.Parse(Environment.GetEnvironmentVariable("PORT_BASE") ?? "20000") + 22).ToString());
        public static readonly string User = Environment.GetEnvironmentVariable("TEST_USER") ?? "qztest";
        public static readonly string Password = Environment.GetEnvironmentVariable("TEST_PASSWORD") ?? "Qz-test-pass-1";
        public static readonly string Home = Environment.GetEnvironmentVariable("TEST_HOME") ?? "/home/qztest";
    }

    // MainForm as Program runs it, with its settings pointed at the test sshd and its list, remove
    // pile and settings file in a temporary folder; its private members are reached by reflection.
    sealed class App : IDisposable
    {
        const BindingFlags Members = BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public;
        static readonly string Temp = Path.Combine(Path.GetTempPath(), "pririto-tests-" + Guid.NewGuid().ToString("N"));
        static readonly string Bellero = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "/BELLERO";
        static readonly bool BelleroExisted = Directory.Exists(Bellero);

        public readonly string Local = Path.Combine(Temp, Guid.NewGuid().ToString("N"));
        public MainForm Form;

        static App()
        {
            // The settings file goes under XDG_DATA_HOME (Mono reads it on each use), so the
            // user's own settings stay as they are.
            Directory.CreateDirectory(Temp);
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", Temp);
            AppDomain.CurrentDomain.ProcessExit += (s, e) =>
            {
                Directory.Delete(Temp, true);
                if (Directory.Exists(Remote(Temp)))
                    Directory.Delete(Remote(Temp), true);
                // MainForm makes ~/BELLERO even where the list file is elsewhere.
                if (!BelleroExisted && Directory.Exists(Bellero) && !Directory.EnumerateFileSystemEntries(Bellero).Any())
                    Directory.Delete(Bellero);
            };
        }

        public App(bool start = true)
        {
            Directory.CreateDirectory(Local);
            // Each setting as on a new install.
            foreach (SettingsProperty property in (SettingsPropertyCollection)Settings.GetType().GetProperty("Properties").GetValue(Settings))
                Setting(property.Name, TypeDescriptor.GetConverter(property.PropertyType).ConvertFromInvariantString((string)property.DefaultValue));
            Setting("AccountServer", "127.0.0.1");
            Setting("AccountPort", Server.Port);
            Setting("AccountUsername", Server.User);
            Setting("AccountPassword", Server.Password);
            Setting("DbPath", Path.Combine(Local, "list.xml"));
            Setting("RemovePilePath", Path.Combine(Local, "pile.xml"));
            Setting("ScheduleType", "ONDEMAND");
            if (start)
                Start();
        }

        public static object Settings
        {
            get { return typeof(MainForm).Assembly.GetType("PririTo.Properties.Settings").GetProperty("Default").GetValue(null); }
        }

        public static object Setting(string name)
        {
            return Settings.GetType().GetProperty(name).GetValue(Settings);
        }

        public static void Setting(string name, object value)
        {
            Settings.GetType().GetProperty(name).SetValue(Settings, value);
        }

        // Closes the window and opens a new one on the same settings and list.
        public void Restart()
        {
            Close();
            Start();
        }

        void Close()
        {
            Field<NotifyIcon>("notifyIcon1").Visible = false;
            Form.Dispose();
        }

        public void Start()
        {
            Form = new MainForm();
            // A message box that no test expects is closed, and the wait for the job fails with it.
            var watch = new System.Windows.Forms.Timer { Interval = 100 };
            watch.Tick += (s, e) =>
            {
                var box = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible && f.GetType().Name == "MessageBoxForm");
                if (box == null)
                    return;
                Message = box.Text + ": " + box.GetType().GetField("msgbox_text", Members).GetValue(box);
                box.Close();
            };
            watch.Start();
            Form.Disposed += (s, e) => watch.Dispose();
            TailOfLog = () => Log.Substring(Math.Max(0, Log.Length - 3000));
            Form.Show();
            Pump(20);
        }

        public T Field<T>(string name)
        {
            return (T)typeof(MainForm).GetField(name, Members).GetValue(Form);
        }

        // Runs a private method; of several with the name, the one whose parameters take args.
        public object Call(string name, params object[] args)
        {
            return typeof(MainForm).GetMethods(Members).Single(m => m.Name == name && m.GetParameters().Length == args.Length
                && m.GetParameters().Zip(args, (p, a) => a == null || p.ParameterType.IsInstanceOfType(a)).All(ok => ok)).Invoke(Form, args);
        }

        public string State
        {
            get { return Field<object>("_state").ToString(); }
        }

        public string Log
        {
            get { return Field<LogForm>("_logForm").textBox1.Text; }
        }

        public System.Collections.Generic.List<PathEntry> List
        {
            get { return Field<System.Collections.Generic.List<PathEntry>>("_db"); }
        }

        public ButtonX PathButton(int index)
        {
            return (ButtonX)Field<FlowLayoutPanel>("flowLayoutPanel1").Controls[index];
        }

        // Raises an item's Click as a click on it does: with the item as the sender.
        public static void Click(BaseItem item)
        {
            typeof(BaseItem).GetMethod("OnClick", Members).Invoke(item, new object[] { EventArgs.Empty });
        }

        public void Click(string item)
        {
            Click(Field<BaseItem>(item));
        }

        // Clicks an entry's drop-down item: Restore, Pause, Remove, Options.
        public void Click(int entry, string item)
        {
            Click(PathButton(entry).SubItems.First(i => i.Name == "btn-" + item + "-" + entry));
        }

        // Clicks Backup Now and waits until the run has ended.
        public void BackUp()
        {
            int start = Log.Length;
            Click("menuBackupNowButton");
            Until(() => Log.IndexOf("Backup complete.", start) >= 0 || Log.IndexOf("Backup incomplete", start) >= 0 || Log.IndexOf("Ready.", start) >= 0);
        }

        // Answers the next dialog of type T that opens: answer fills it in and clicks its button.
        public static void Answer<T>(Action<T> answer) where T : Form
        {
            var timer = new System.Windows.Forms.Timer { Interval = 50 };
            timer.Tick += (s, e) =>
            {
                var form = Application.OpenForms.OfType<T>().LastOrDefault(f => f.Visible && !(f is MainForm));
                if (form == null)
                    return;
                timer.Stop();
                answer(form);
            };
            timer.Start();
        }

        public static TControl Control<TControl>(Form form, string name)
        {
            return (TControl)form.GetType().GetField(name, Members).GetValue(form);
        }

        public static void Pump(int times)
        {
            for (int i = 0; i < times; i++)
            {
                Application.DoEvents();
                Thread.Sleep(5);
            }
        }

        static Func<string> TailOfLog = () => "";
        static string Message;

        public static void Until(Func<bool> done, int seconds = 120)
        {
            DateTime end = DateTime.Now.AddSeconds(seconds);
            Message = null;
            while (!done())
            {
                Assert.True(Message == null, "message box " + Message + "; log:\n" + TailOfLog());
                Assert.True(DateTime.Now < end, "timed out; log:\n" + TailOfLog());
                Application.DoEvents();
                Thread.Sleep(5);
            }
        }

        // A local file of the test, with its folders.
        public string Write(string relative, string text)
        {
            string path = Path.Combine(Local, relative);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, text);
            return path;
        }

        // Where the server keeps the backup of a local path.
        public static string Remote(string local)
        {
            return Path.Combine(Server.Home, "BELLERO", Environment.MachineName, local.TrimStart('/'));
        }

        public void Dispose()
        {
            if (Form != null)
                Close();
            Pump(5);
            if (Directory.Exists(Remote(Local)))
                Directory.Delete(Remote(Local), true);
            Directory.Delete(Local, true);
        }
    }
}
