/*
 * Defines two SFTP packet types. PckFxpVersion parses the server's VERSION reply, which holds a
 * type byte, a uint32 protocol version and then pairs of extension name and data strings until the
 * buffer is used up, and keeps the pairs in a Hashtable. PckFxpSetStat holds a SETSTAT request and
 * serializes it as a type byte, request id, path and attributes encoded for the negotiated
 * version.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net.Sockets;
using System.Security;
using System.Security.Cryptography;
using System.Text;
using Quatezo.IO;

namespace Quatezo.Net
{
    #region Sftp packets

    internal class PckFxpVersion : Packet
    {
        private readonly int _version;
        private readonly Hashtable _extensions = new Hashtable();

        public PckFxpVersion(byte[] buffer, int offset, int count, Encoding encoding)
        {
            var parser = new SshPacketParser(buffer, offset, count, encoding);
            // The first byte must be the SFTP version message type. Any other byte is rejected.
            if (parser.ReadByte() != (byte)SshPacketType.SSH_FXP_VERSION)
            {
                throw new InvalidOperationException("Invalid message.");
            }
            _version = (int)parser.ReadUInt32();

            while (parser.Remaining > 0)
            {
                var extName = parser.ReadString();
                var extData = parser.ReadString();
                // Hashtable.Add throws ArgumentException if the server sends the same extension
                // name twice.
                _extensions.Add(extName, extData);
            }
        }

        public string GetExtensionData(string name)
        {
            // Returns null when the extension name was not announced.
            return _extensions[name] as string;
        }

        public string[] GetExtensions()
        {
            var extensions = new string[_extensions.Keys.Count];
            // The names come back in the Hashtable's key order, which is not the order the server
            // sent them in.
            _extensions.Keys.CopyTo(extensions, 0);
            return extensions;
        }

        /// <summary>
        /// Returns a string that represents the current object.
        /// </summary>
        /// <returns>
        /// A string that represents the current object.
        /// </returns>
        public override string ToString()
        {
            return string.Format(
                CultureInfo.InvariantCulture, 
                "SSH_FXP_VERSION, Version:{0}, {1} extension{2}",
                _version, _extensions.Count, _extensions.Count == 1 ? "" : "s");
        }

        public int Version
        {
            get
            {
                return _version;
            }
        }
    }

    internal class PckFxpSetStat : Packet
    {
        private readonly SftpFileAttributes _attrs;
        private readonly string _path;
        private readonly uint _requestId;
        private readonly int _version;

        public PckFxpSetStat(
            uint requestId, 
            string path, 
            SftpFileAttributes fileAttributes, 
            int version)
        {
            _version = version;
            _requestId = requestId;
            _path = path;
            _attrs = fileAttributes;
        }

        /// <summary>
        /// Returns a string that represents the current object.
        /// </summary>
        /// <returns>
        /// A string that represents the current object.
        /// </returns>
        public override string ToString()
        {
            return string.Format(CultureInfo.InvariantCulture, "SSH_FXP_SETSTAT, Path:'{0}', Id:{1}", _path, _requestId);
        }

        public override void Write(MemoryStreamEx output)
        {
            Write(output, (byte)SshPacketType.SSH_FXP_SETSTAT);
            Write(output, _requestId);
            Write(output, _path);
            // Attributes are encoded for the negotiated protocol version, because their wire
            // layout differs between SFTP versions.
            _attrs.Write(output, _version);
        }
    }

    #endregion
}
