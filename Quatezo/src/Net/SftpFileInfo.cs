using System;
using System.Globalization;
using System.IO;
using System.Text;
using Quatezo.IO;

namespace Quatezo.Net
{
    /// <summary>
    /// A file, directory or symlink on an SFTP server, as a listing or a stat request gave it.
    /// </summary>
    public class SftpFileInfo : IFileInfo
    {
        private readonly FileSystem _fileSystem;
        private readonly SftpFileAttributes _attributes;
        private string _fullName;
        private string _name;
        private readonly string _longName;

        /// <summary>
        /// An item of a known path; path is its full path (null when unknown) and name its name.
        /// </summary>
        internal SftpFileInfo(FileSystem fileSystem, string path, string name, SftpFileAttributes attributes)
        {
            _fileSystem = fileSystem;
            _fullName = path;
            _name = name;
            _attributes = attributes;
        }

        /// <summary>
        /// Reads one entry of a name reply: the name, the server's ls-style line (version 3 and
        /// below) and the attributes. path is the listed directory, or null where the reply names
        /// a path itself (realpath, readlink).
        /// </summary>
        internal SftpFileInfo(FileSystem fileSystem, string path, SshPacketParser reader, int version, bool workaroundWsFtp)
        {
            _fileSystem = fileSystem;
            _name = reader.ReadString();
            if (version <= 3)
                _longName = reader.ReadString();
            _attributes = new SftpFileAttributes(reader, version);
            _fullName = path == null ? _name : FileSystemPath.Combine(path, _name);
        }

        public string Name
        {
            get { return _name; }
        }

        /// <summary>
        /// The server's listing line, or one made from the attributes when it sent none.
        /// </summary>
        public string LongName
        {
            get { return _longName ?? GetLongName(DateTime.Now); }
        }

        public string FullName
        {
            get { return _fullName; }
        }

        void IFileInfo.UpdateFullName(string newFullName)
        {
            _fullName = newFullName;
            _name = FileSystemPath.GetRemoteFileName(newFullName);
        }

        /// <summary>
        /// SFTP version 3 carries no creation time.
        /// </summary>
        public DateTime CreationTime
        {
            get { return FileSystem.DefaultFileDateTime; }
        }

        public DateTime LastAccessTime
        {
            get { return _attributes.LastAccessTime; }
        }

        public DateTime LastWriteTime
        {
            get { return _attributes.LastWriteTime; }
        }

        /// <summary>
        /// Directory, ReparsePoint for a symlink, Normal for a file; ReadOnly without the owner's
        /// write permission and Hidden for a dot name, as for the disk under Unix.
        /// </summary>
        public FileAttributes Attributes
        {
            get
            {
                FileAttributes attributes = IsDirectory ? FileAttributes.Directory : IsSymlink ? FileAttributes.ReparsePoint : FileAttributes.Normal;
                if ((_attributes.Permissions & SftpFilePermissions.OwnerWrite) == 0)
                    attributes = attributes & ~FileAttributes.Normal | FileAttributes.ReadOnly;
                if (_name != null && _name.StartsWith(".") && _name != "." && _name != "..")
                    attributes = attributes & ~FileAttributes.Normal | FileAttributes.Hidden;
                return attributes;
            }
        }

        public long Length
        {
            get { return _attributes.Size; }
        }

        /// <summary>
        /// A regular file, or an item whose type the server did not say.
        /// </summary>
        public bool IsFile
        {
            get { return _attributes.FileType == SftpFileType.File || _attributes.FileType == SftpFileType.Unknown; }
        }

        public bool IsDirectory
        {
            get { return _attributes.FileType == SftpFileType.Directory; }
        }

        public bool IsSymlink
        {
            get { return _attributes.FileType == SftpFileType.Symlink; }
        }

        public bool IsArchiveItem
        {
            get { return false; }
        }

        public FileSystem FileSystem
        {
            get { return _fileSystem; }
        }

        public bool Matches(SearchCondition conditions)
        {
            return conditions.Matches(this);
        }

        /// <summary>
        /// These servers send a mode without the file type bits: the type is taken from the first
        /// character of their listing line ('d' directory, 'l' symlink).
        /// </summary>
        internal void FixWeOnlyDo(SftpServers brand)
        {
            if (_attributes.FileType != SftpFileType.Unknown || string.IsNullOrEmpty(_longName))
                return;
            if (_longName[0] == 'd')
                _attributes.SetFileType(SftpFileType.Directory);
            else if (_longName[0] == 'l')
                _attributes.SetFileType(SftpFileType.Symlink);
            else
                _attributes.SetFileType(SftpFileType.File);
        }

        /// <summary>
        /// An ls -l style line made from the attributes, for example
        /// "-rw-r--r--   1 1000     1000          120 Dec 15 01:29 a.txt"; the time of day is
        /// given for a date within half a year of now, the year otherwise.
        /// </summary>
        internal string GetLongName(DateTime now)
        {
            uint mode = (uint)_attributes.FileType | (uint)_attributes.Permissions;
            var line = new StringBuilder();
            switch (_attributes.FileType)
            {
                case SftpFileType.Directory: line.Append('d'); break;
                case SftpFileType.Symlink: line.Append('l'); break;
                case SftpFileType.Socket: line.Append('s'); break;
                case SftpFileType.CharacterDevice: line.Append('c'); break;
                case SftpFileType.BlockDevice: line.Append('b'); break;
                default: line.Append('-'); break;
            }
            const string letters = "rwxrwxrwx";
            for (int bit = 0; bit < 9; bit++)
                line.Append((mode & (0x100u >> bit)) != 0 ? letters[bit] : '-');
            if ((mode & (uint)SftpFilePermissions.SetUid) != 0)
                line[3] = line[3] == 'x' ? 's' : 'S';
            if ((mode & (uint)SftpFilePermissions.SetGid) != 0)
                line[6] = line[6] == 'x' ? 's' : 'S';
            if ((mode & (uint)SftpFilePermissions.Sticky) != 0)
                line[9] = line[9] == 'x' ? 't' : 'T';
            DateTime time = LastWriteTime;
            string date = Math.Abs((now - time).TotalDays) < 182
                ? time.ToString("MMM dd HH:mm", CultureInfo.InvariantCulture)
                : time.ToString("MMM dd  yyyy", CultureInfo.InvariantCulture);
            line.AppendFormat(CultureInfo.InvariantCulture, "   1 {0,-8} {1,-8} {2,8} {3} {4}", _attributes.UserId, _attributes.GroupId, Length, date, _name);
            return line.ToString();
        }
    }
}
