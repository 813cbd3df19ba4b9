/*
 * Holds a fixed snapshot of one remote entry's metadata, taken from the constructor arguments, and
 * exposes it through IFileInfo. Only the path and name can change afterward, through
 * UpdateFullName, which recomputes the name from the new path so the two stay consistent. Creation
 * and access times are not stored and come from FileSystem.DefaultFileDateTime.
 */
using System;
using Quatezo.IO;
using System.IO;

namespace Quatezo.Net
{
    internal class ScpFileInfo : IFileInfo
    {
        private readonly FileSystem _fileSystem;
        private string _fullName;
        private string _name;

        private readonly FileAttributes _attrs;
        private readonly long _length;
        private readonly DateTime _lastWriteTime;

        public ScpFileInfo(FileSystem fileSystem, string path, FileAttributes attrs, long size, DateTime lastWriteTime)
        {
            _fileSystem = fileSystem;
            _fullName = path;
            // The name is derived once here from path and stored, and it is recomputed only in
            // UpdateFullName.
            _name = FileSystemPath.GetRemoteFileName(path);

            _attrs = attrs;
            _length = size;
            _lastWriteTime = lastWriteTime;
        }

        public string Name
        {
            get { return _name; }
        }

        public string LongName
        {
            // Returns the same stored path as FullName.
            get { return _fullName; }
        }

        public string FullName
        {
            get { return _fullName; }
        }

        /// <summary>
        /// This explicit implementation is reachable only through an IFileInfo reference, and it
        /// resets the path and the derived name together so they never disagree.
        /// </summary>
        void IFileInfo.UpdateFullName(string newFullName)
        {
            _fullName = newFullName;
            _name = FileSystemPath.GetRemoteFileName(_fullName);
        }

        public DateTime CreationTime
        {
            get { return FileSystem.DefaultFileDateTime; }
        }

        public DateTime LastAccessTime
        {
            get { return FileSystem.DefaultFileDateTime; }
        }

        /// <summary>
        /// The lastWriteTime given to the constructor.
        /// </summary>
        public DateTime LastWriteTime
        {
            get { return _lastWriteTime; }
        }

        public FileAttributes Attributes
        {
            get { return _attrs; }
        }

        public long Length
        {
            get { return _length; }
        }

        public bool IsFile
        {
            // Decided only by the Directory flag, so attrs of Directory|ReadOnly gives false here
            // and true in IsDirectory, and the two are always opposites.
            get { return (_attrs & FileAttributes.Directory) == 0; }
        }

        public bool IsDirectory
        {
            get { return (_attrs & FileAttributes.Directory) != 0; }
        }

        public bool IsSymlink
        {
            // Fixed at false whatever attrs holds.
            get { return false; }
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
            // Matching is delegated to the condition object, which receives this entry.
            return conditions.Matches(this);
        }
    }
}
