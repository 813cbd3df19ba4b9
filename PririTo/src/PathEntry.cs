using System;
using System.IO;
using System.Windows.Forms;

namespace PririTo
{
    public class PathEntry
    {
        private string _filePath = "";
        /// <summary>
        /// MinValue means the entry has never been backed up.
        /// </summary>
        private DateTime _lastUpdate = DateTime.MinValue; // When was the last time that we backed up this PathEntry?
        private bool _enabled = true;
        /// <summary>
        /// Matches every file name by default.
        /// </summary>
        private string _fileMask = "*.*";
        private bool _ignoreHidden = true;
        private bool _isBackingUp = false;
        private float _progress = 0;
        private string _errorMessage;
        private bool _recursive = false;

        public PathEntry()
        {
        }

        public PathEntry(string filePath)
        {
            _filePath = filePath;
        }

        public bool IgnoreHidden
        {
            get{ return _ignoreHidden; }
            set{ _ignoreHidden = value; }
        }

        public FileAttributes FileType
        {
            get
            {
                // Checked against the disk on every read, so the answer can change between calls
                // and costs a file system lookup each time.
                if (File.Exists(_filePath))
                    return FileAttributes.Normal;
                if (Directory.Exists(_filePath))
                    return FileAttributes.Directory;
                // Offline here means the path is neither an existing file nor an existing folder,
                // such as a deleted path or an unplugged drive.
                return FileAttributes.Offline;
            }
        }

        public string FileMask
        {
            get{ return _fileMask; }
            set{ _fileMask = value; }
        }

        public bool Recursive
        {
            get { return _recursive; }
            set { _recursive = value; }
        }

        public float Progress
        {
            get { return _progress; }
            set { _progress = value; }
        }

        public string ErrorMessage
        {
            get { return _errorMessage; }
            set { _errorMessage = value; }
        }

        public bool IsBackingUp
        {
            get { return _isBackingUp; }
            set { _isBackingUp = value; }
        }

        public string FilePath
        {
            get { return _filePath; }
            set { _filePath = value; }
        }
        /// <summary>
        /// Folder of the current file on the user's local hard drive (EX: C:\Users\Public\Desktop\)
        /// </summary>
        public string LocalFileFolder
        {
            get{ return Path.GetDirectoryName(_filePath); }
        }

        /// <summary>
        /// Name of the current file (EX: BELLERO.sln)
        /// </summary>
        public string FileName
        {
            get{ return Path.GetFileName(_filePath); }
        }
        /// <summary>
        /// Path (on the server) of the file (EX: BELLERO/MyBox/private/desktop.ini)
        /// </summary>
        public string RemoteFilePath
        {
            // Drops the drive colon and turns backslashes into slashes, so C:\Data\a.txt on
            // machine BOX becomes BELLERO/BOX/C/Data/a.txt; a leading '/' is dropped too, so
            // /home/u/a.txt becomes BELLERO/BOX/home/u/a.txt.
            get{ return "BELLERO/" + Environment.MachineName + "/" + _filePath.Replace(":", "").Replace('\\', '/').TrimStart('/'); }
        }

        /// <summary>
        /// Path (on the server) of the file's parent folder (EX: BELLERO/MyBox/private)
        /// </summary>
        public string RemoteFileFolder
        {
            // LocalFileFolder is null for a root path like C:\, so this line would throw there.
            get { return "BELLERO/" + Environment.MachineName + "/" + LocalFileFolder.Replace(":", "").Replace('\\', '/').TrimStart('/'); }
        }

        public bool Enabled
        {
            get { return _enabled; }
            set { _enabled = value; }
        }

        public DateTime LastUpdate
        {
            get{ return _lastUpdate; }
            set{ _lastUpdate = value; }
        }
    }
}
