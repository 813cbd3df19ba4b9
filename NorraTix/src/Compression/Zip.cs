using System;
using System.IO;
using System.IO.Compression;

namespace NorraTix.Compression
{
    /// <summary>
    /// Writes a zip archive: <see cref="Create"/> opens it, <see cref="AddFile"/> adds a file
    /// under its own name and <see cref="Close"/> finishes it.
    /// </summary>
    public class Zip : IDisposable
    {
        ZipArchive archive;

        public void Create(string path)
        {
            Close();
            archive = new ZipArchive(new FileStream(path, FileMode.Create, FileAccess.ReadWrite), ZipArchiveMode.Create);
        }

        public void AddFile(string path)
        {
            if (archive == null)
                throw new InvalidOperationException("The archive is not created.");
            ZipArchiveEntry entry = archive.CreateEntry(Path.GetFileName(path));
            entry.LastWriteTime = File.GetLastWriteTime(path);
            using (Stream source = File.OpenRead(path))
            using (Stream target = entry.Open())
                source.CopyTo(target);
        }

        public void Close()
        {
            if (archive != null)
                archive.Dispose();
            archive = null;
        }

        public void Dispose()
        {
            Close();
        }
    }
}
