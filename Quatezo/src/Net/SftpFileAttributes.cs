using System;
using Quatezo.IO;

namespace Quatezo.Net
{
    /// <summary>
    /// The attributes of a remote file in the SFTP version 3 layout: size, owner and group ids,
    /// the Unix mode (file type and permission bits), and access and write times. Only the fields
    /// that were read or set are sent; setting the write time sends it as the access time too
    /// unless the server gave one.
    /// </summary>
    public class SftpFileAttributes
    {
        private static readonly DateTime UnixEpoch = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);

        private PckFxpAttributeFlags _flags;
        private long _size;
        private uint _userId;
        private uint _groupId;
        private uint _mode;
        private DateTime _lastAccessTime = FileSystem.DefaultFileDateTime;
        private DateTime _lastWriteTime = FileSystem.DefaultFileDateTime;
        private bool _accessTimeSet;

        public SftpFileAttributes()
        {
        }

        /// <summary>
        /// Attributes that carry a Unix mode, for example 0x4000 for a directory.
        /// </summary>
        internal SftpFileAttributes(uint mode)
        {
            _mode = mode;
            _flags = PckFxpAttributeFlags.SSH_FILEXFER_ATTR_PERMISSIONS;
        }

        /// <summary>
        /// Reads the attributes of a reply. PckFxpInit offers no version above 3, so the version 3
        /// layout is the one read.
        /// </summary>
        internal SftpFileAttributes(SshPacketParser reader, int version)
        {
            _flags = (PckFxpAttributeFlags)reader.ReadUInt32();
            if (Has(PckFxpAttributeFlags.SSH_FILEXFER_ATTR_SIZE))
                _size = (long)reader.ReadUInt64();
            if (Has(PckFxpAttributeFlags.SSH_FILEXFER_ATTR_UIDGID))
            {
                _userId = reader.ReadUInt32();
                _groupId = reader.ReadUInt32();
            }
            if (Has(PckFxpAttributeFlags.SSH_FILEXFER_ATTR_PERMISSIONS))
                _mode = reader.ReadUInt32();
            if (Has(PckFxpAttributeFlags.SSH_FILEXFER_ATTR_ACMODTIME))
            {
                _lastAccessTime = FromUnixTime(reader.ReadUInt32());
                _lastWriteTime = FromUnixTime(reader.ReadUInt32());
                _accessTimeSet = true;
            }
            if (Has(PckFxpAttributeFlags.SSH_FILEXFER_ATTR_EXTENDED))
            {
                uint count = reader.ReadUInt32();
                for (uint i = 0; i < count; i++)
                {
                    reader.ReadString();
                    reader.ReadString();
                }
            }
            _flags &= ~PckFxpAttributeFlags.SSH_FILEXFER_ATTR_EXTENDED;
        }

        private bool Has(PckFxpAttributeFlags flag)
        {
            return (_flags & flag) != 0;
        }

        private static DateTime FromUnixTime(uint seconds)
        {
            return UnixEpoch.AddSeconds(seconds).ToLocalTime();
        }

        private static uint ToUnixTime(DateTime time)
        {
            return (uint)(time.ToUniversalTime() - UnixEpoch).TotalSeconds;
        }

        internal void Write(MemoryStreamEx output, int version)
        {
            Packet.Write(output, (uint)_flags);
            if (Has(PckFxpAttributeFlags.SSH_FILEXFER_ATTR_SIZE))
                Packet.Write(output, _size);
            if (Has(PckFxpAttributeFlags.SSH_FILEXFER_ATTR_UIDGID))
            {
                Packet.Write(output, _userId);
                Packet.Write(output, _groupId);
            }
            if (Has(PckFxpAttributeFlags.SSH_FILEXFER_ATTR_PERMISSIONS))
                Packet.Write(output, _mode);
            if (Has(PckFxpAttributeFlags.SSH_FILEXFER_ATTR_ACMODTIME))
            {
                Packet.Write(output, ToUnixTime(_accessTimeSet ? _lastAccessTime : _lastWriteTime));
                Packet.Write(output, ToUnixTime(_lastWriteTime));
            }
        }

        public long Size
        {
            get { return _size; }
            set
            {
                _size = value;
                _flags |= PckFxpAttributeFlags.SSH_FILEXFER_ATTR_SIZE;
            }
        }

        public SftpFilePermissions Permissions
        {
            get { return (SftpFilePermissions)(_mode & 0xFFF); }
            set
            {
                _mode = (_mode & ~0xFFFu) | ((uint)value & 0xFFF);
                _flags |= PckFxpAttributeFlags.SSH_FILEXFER_ATTR_PERMISSIONS;
            }
        }

        public SftpFileType FileType
        {
            get { return (SftpFileType)(_mode & 0xF000); }
        }

        public DateTime LastAccessTime
        {
            get { return _accessTimeSet ? _lastAccessTime : _lastWriteTime; }
        }

        public DateTime LastWriteTime
        {
            get { return _lastWriteTime; }
            set
            {
                _lastWriteTime = value;
                _flags |= PckFxpAttributeFlags.SSH_FILEXFER_ATTR_ACMODTIME;
            }
        }

        internal uint UserId
        {
            get { return _userId; }
        }

        internal uint GroupId
        {
            get { return _groupId; }
        }

        /// <summary>
        /// Gives the mode a file type where the server sent none.
        /// </summary>
        internal void SetFileType(SftpFileType type)
        {
            _mode = (_mode & 0xFFF) | (uint)type;
        }
    }
}
