using System;
using System.IO;

namespace Quatezo.IO
{
    /// <summary>
    /// A file or directory on the local disk. Built from a FileSystemInfo it reads that entry,
    /// which must exist when a property is read; built from values it describes an entry that
    /// may not exist yet, such as the target of a copy.
    /// </summary>
    public class DiskFileInfo : IFileInfo
    {
        private FileSystemInfo _info;
        private string _fullName;
        private string _name;
        private readonly FileAttributes _attributes;
        private readonly long _length;
        private readonly DateTime _lastWriteTime;

        public DiskFileInfo(FileInfo info)
            : this((FileSystemInfo)info)
        {
        }

        public DiskFileInfo(DirectoryInfo info)
            : this((FileSystemInfo)info)
        {
        }

        public DiskFileInfo(FileSystemInfo info)
        {
            if (info == null)
            {
                throw new ArgumentNullException("info");
            }
            _info = info;
            _fullName = info.FullName;
            _name = info.Name;
        }

        public DiskFileInfo(string path, FileAttributes attributes, long length, DateTime lastWriteTime)
        {
            _fullName = path;
            _name = Path.GetFileName(path);
            _attributes = attributes;
            _length = length;
            _lastWriteTime = lastWriteTime;
        }

        private FileSystemInfo Existing(string property)
        {
            if (!_info.Exists)
            {
                throw new FileOperationException(string.Format(FileSystemMessages.FileNotAvailable, property, _fullName), FileOperationExceptionStatus.FileOrDirectoryNotFound);
            }
            return _info;
        }

        public string Name
        {
            get { return _name; }
        }

        public string LongName
        {
            get { return _fullName; }
        }

        public string FullName
        {
            get { return _fullName; }
        }

        /// <summary>
        /// Points the entry at another path; an entry read from the disk then reads that path.
        /// </summary>
        public void UpdateFullName(string newFullName)
        {
            _fullName = newFullName;
            _name = Path.GetFileName(newFullName);
            if (_info != null)
            {
                _info = _info is DirectoryInfo ? (FileSystemInfo)new DirectoryInfo(newFullName) : new FileInfo(newFullName);
            }
        }

        public DateTime CreationTime
        {
            get { return _info == null ? FileSystem.DefaultFileDateTime : Existing("CreationTime").CreationTime; }
        }

        public DateTime LastAccessTime
        {
            get { return _info == null ? FileSystem.DefaultFileDateTime : Existing("LastAccessTime").LastAccessTime; }
        }

        public DateTime LastWriteTime
        {
            get { return _info == null ? _lastWriteTime : Existing("LastWriteTime").LastWriteTime; }
        }

        public FileAttributes Attributes
        {
            get { return _info == null ? _attributes : Existing("Attributes").Attributes; }
        }

        /// <summary>
        /// The size in bytes; 0 for a directory.
        /// </summary>
        public long Length
        {
            get { return _info == null ? _length : _info is FileInfo ? ((FileInfo)Existing("Length")).Length : 0; }
        }

        public bool IsFile
        {
            get { return (Attributes & FileAttributes.Directory) == 0; }
        }

        public bool IsDirectory
        {
            get { return (Attributes & FileAttributes.Directory) != 0; }
        }

        public bool IsSymlink
        {
            get { return (Attributes & FileAttributes.ReparsePoint) != 0; }
        }

        public bool IsArchiveItem
        {
            get { return false; }
        }

        /// <summary>
        /// Disk entries belong to <see cref="DiskFileSystem.Default"/>.
        /// </summary>
        public FileSystem FileSystem
        {
            get { return DiskFileSystem.Default; }
        }

        /// <summary>
        /// A null condition matches every entry.
        /// </summary>
        public bool Matches(SearchCondition conditions)
        {
            return conditions == null || conditions.Matches(this);
        }
    }
}
