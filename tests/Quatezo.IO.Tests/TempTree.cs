using System;
using System.IO;

namespace Quatezo.IO.Tests
{
    // A folder under the temp path that a test fills and that is deleted after it.
    public sealed class TempTree : IDisposable
    {
        public readonly string Root = Path.Combine(Path.GetTempPath(), "qzio-" + Guid.NewGuid().ToString("N"));

        public TempTree()
        {
            Directory.CreateDirectory(Root);
        }

        public string this[string relative]
        {
            get { return Path.Combine(Root, relative); }
        }

        // Writes a file (making its folders) and gives it a fixed age in minutes.
        public string Write(string relative, string text, int ageMinutes = 60)
        {
            string path = this[relative];
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, text);
            File.SetLastWriteTime(path, DateTime.Now.AddMinutes(-ageMinutes));
            return path;
        }

        public string Dir(string relative)
        {
            return Directory.CreateDirectory(this[relative]).FullName;
        }

        public string Read(string relative)
        {
            string path = this[relative];
            return File.Exists(path) ? File.ReadAllText(path) : null;
        }

        public void Dispose()
        {
            if (Directory.Exists(Root))
            {
                foreach (string file in Directory.GetFiles(Root, "*", SearchOption.AllDirectories))
                {
                    File.SetAttributes(file, FileAttributes.Normal);
                }
                Directory.Delete(Root, true);
            }
        }
    }
}
