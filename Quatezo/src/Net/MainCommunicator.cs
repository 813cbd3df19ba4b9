/*
 * Implements the client side of the SFTP packet protocol over either a secure channel or a raw
 * socket. Outgoing requests are framed with a 4-byte big-endian length and written under a send
 * lock, and incoming bytes collect in a growable buffer that is cut into length-prefixed replies
 * and parsed by their type byte. Replies are matched to callers through a shared table keyed by
 * request id, so several threads, or pipelined StartRead/StartWrite calls, can wait on the same
 * connection. A Connect overload must run before other requests, because it sets _version, which
 * most request builders and reply parsers read.
 */
using System;
using System.Collections;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Net.Sockets;
using System.Runtime.CompilerServices;
using System.Text;
using Quatezo.IO;

namespace Quatezo.Net
{
	internal class MainCommunicator
	{
		/// <summary>
		/// Each socket or channel Receive call asks for at most this many bytes, and the initial
		/// receive buffer holds Blocks of them: 5 × 32768 = 163840 bytes.
		/// </summary>
		private const int BlockSize = 32768;
		private const int Blocks = 5;

		private SecureChannel _channel;
		private Encoding _encoding;
		private readonly int _latestSupportedVersion;
		/// <summary>
		/// Write position in _receivedBuffer, just past the last received byte; unparsed data
		/// occupies the _receivedBytes bytes immediately before it, so it starts at
		/// _receivedBufferOffset - _receivedBytes.
		/// </summary>
		private int _receivedBufferOffset;
		private int _receivedBytes;
		private byte[] _receivedBuffer = new byte[BlockSize * Blocks];
		/// <summary>
		/// Maps a request id to the id itself, boxed as a uint, while the request awaits its reply,
		/// or to the parsed Packet once another waiter has read that reply off the wire and parked
		/// it here.
		/// </summary>
		private readonly Hashtable _receivedPackets = new Hashtable();
		private uint _requestId;
		private readonly MemoryStreamEx _sendBuffer;
		private readonly Sftp _sftp;
		private INetworkSocket _socket;
		private readonly object _syncReceive = new object();
		private readonly object _syncSend = new object();
		private int _timeout = 60000;
		/// <summary>
		/// Set only for the WsFtp and JScape brands; it forces UTF-8, makes the Encoding setter a
		/// no-op and is passed to the name-reply parser.
		/// </summary>
		private readonly bool _workaroundWsFtp;
		private PckFxpVersion _version;
		/// <summary>
		/// Rewinds the write position to the buffer start only when no unparsed bytes remain; with
		/// pending bytes the position must stay, since their start is computed back from it.
		/// </summary>
		public void DownloadInitialize()
		{
			if (_receivedBytes == 0)
				_receivedBufferOffset = 0;
		}

		/// <summary>
		/// For WsFtp and JScape the caller's encoding is replaced by UTF-8 before the send buffer
		/// is built. The version offered in the init packet is 4 when EnableSftp4 is set and 3
		/// otherwise.
		/// </summary>
		public MainCommunicator(Sftp sftp, Encoding encoding, SftpServers brand)
		{
			switch (brand)
			{
				case SftpServers.WsFtp:
				case SftpServers.JScape:
					_workaroundWsFtp = true;
					encoding = Encoding.UTF8;
					break;
			}
			_sftp = sftp;
			_encoding = encoding;
			_sendBuffer = new MemoryStreamEx(encoding);
			_latestSupportedVersion = _sftp.EnableSftp4 ? 4 : 3;
		}

		/// <summary>
		/// With ignoreErrors, an exception from sending or receiving is swallowed, but a non-Ok
		/// status reply still reaches ThrowOnError and throws either way.
		/// </summary>
		public void Close(SftpHandle handle, bool ignoreErrors)
		{
			var requestId = GetNextRequestId();
			var packet = new PckFxpClose(requestId, handle.Value);
			Packet reply;
			try
			{
				reply = Execute(packet, requestId, null);
			}
			catch
			{
				if (!ignoreErrors)
					throw;
				return;
			}
			ThrowOnError(reply, null);
		}

		/// <summary>
		/// Only _socket is set here; SendPacket and ReceiveData use the socket just when _channel
		/// is null.
		/// </summary>
		public RemoteServerOs Connect(INetworkSocket socket)
		{
			_socket = socket;
			return Connect(RemoteServerOs.Default);
		}

		/// <summary>
		/// Init and version packets carry no request id, so this bypasses the pending table and
		/// uses the plain SendPacket and the low-level ReceivePacket directly.
		/// </summary>
		private RemoteServerOs Connect(RemoteServerOs suggestedServerType)
		{
			var packet = new PckFxpInit(_latestSupportedVersion);
			SendPacket(packet);
			Packet reply;
			ReceivePacket(out reply, null);
			_sftp.ReportResponseRead(packet.GetType(), reply);
			ThrowOnError(reply, typeof(PckFxpVersion));
			_version = (PckFxpVersion)reply;
			// Versions above 3 switch both reply parsing and the send buffer to UTF-8.
			if (_version.Version > 3)
			{
				_encoding = Encoding.UTF8;
				_sendBuffer.Encoding = Encoding.UTF8;
			}

			var osTypeName = string.Empty;

			RemoteServerOs serverType;
			// The "newline" extension picks the OS: "\r" means Windows, "\n" means Unix, any other
			// value means Default labelled "Unknown OS", and no extension keeps the suggested
			// type.
			var newline = _version.GetExtensionData("newline");
			if (newline == null)
			{
				serverType = suggestedServerType;
			}
			else if (newline == "\r")
			{
				serverType = RemoteServerOs.Windows;
			}
			else if (newline == "\n")
			{
				serverType = RemoteServerOs.Unix;
			}
			else
			{
				serverType = RemoteServerOs.Default;
				osTypeName = "Unknown OS";
			}
			// Only Windows and Unix replace the label, so Default keeps "Unknown OS" or, when it
			// came from the suggestion, an empty string.
			switch (serverType)
			{
				case RemoteServerOs.Windows:
					osTypeName = "Windows-like OS";
					break;
				case RemoteServerOs.Unix:
					osTypeName = "Unix-like OS";
					break;
			}
			_sftp.Trace(TraceEventType.Information, LogCategory.Info, "Connected to SFTP version {0} server.", _version.Version);
			_sftp.Trace(TraceEventType.Verbose, LogCategory.Info, "OS: " + osTypeName);
			return serverType;
		}

		public RemoteServerOs Connect(SecureChannel channel, RemoteServerOs suggestedServerType)
		{
			_channel = channel;
			return Connect(suggestedServerType);
		}

		/// <summary>
		/// Collects the reply for a StartWrite id; the request packet is no longer at hand, so its
		/// type is reported as PckFxpWrite. An Ok status passes because no reply type is expected.
		/// </summary>
		public void EndWrite(uint requestId)
		{
			var packet = ReceivePacket(requestId, null);
			_sftp.ReportResponseRead(typeof(PckFxpWrite), packet);
			ThrowOnError(packet, null);
		}
		/// <summary>
		/// Collects the reply for a StartRead id. An EndOfFile status yields an empty buffer with
		/// zero offset and count instead of an error.
		/// </summary>
		public void EndRead(uint requestId, out byte[] buffer, out int offset, out int count)
		{
			var packet = ReceivePacket(requestId, null);
			var statusReply = packet as FxpStatusPacket;
			if (statusReply != null && statusReply.Code == StatusCode.EndOfFile)
			{
				buffer = new byte[0];
				offset = 0;
				count = 0;
				return;
			}
			ThrowOnError(packet, typeof(PckFxpDataOffset));
			var dataReply = (PckFxpDataOffset)packet;
			buffer = dataReply.Buffer;
			offset = dataReply.Offset;
			count = dataReply.Count;
		}

		/// <summary>
		/// Registers the id before sending, so that a reply read by another waiting thread can be
		/// parked for it. The reply is returned unchecked, and callers run ThrowOnError themselves.
		/// </summary>
		public Packet Execute(Packet packet, uint requestId, string path)
		{
			SendPacket(packet, requestId);
			var reply = ReceivePacket(requestId, path);
			_sftp.ReportResponseRead(packet.GetType(), reply);
			return reply;
		}

		public SftpFileInfo FStat(SftpHandle handle, PckFxpAttributeFlags flags)
		{
			var requestId = GetNextRequestId();
			var packet = new PckFxpFStat(requestId, handle.Value, _version.Version);
			var reply = Execute(packet, requestId, null);
			ThrowOnError(reply, typeof(PckFxpAttrs));
			var pckFileInfo = (PckFxpAttrs)reply;
			return new SftpFileInfo(_sftp, null, null, pckFileInfo.FileAttributes);
		}

		/// <summary>
		/// Synchronized so concurrent callers get distinct ids. On wrap-around 4294967295 + 1 gives
		/// 0, which is skipped to 1, because 0 is the id ReceivePacket assigns to the version
		/// reply.
		/// </summary>
		[MethodImpl(MethodImplOptions.Synchronized)]
		public uint GetNextRequestId()
		{
			_requestId++;
			if (_requestId == 0)
				_requestId++;
			return _requestId;
		}

		public void MkDir(string path)
		{
			var requestId = GetNextRequestId();
			var packet = new PckFxpMkDir(requestId, path, _version.Version);
			ThrowOnError(Execute(packet, requestId, null), null);
		}

		/// <summary>
		/// A NoSuchFile status returns null only when failOnError is false; every other status, or
		/// NoSuchFile with failOnError, throws.
		/// </summary>
		public SftpHandle Open(string path, RemoteFileOpenMode mode, bool failOnError)
		{
			var requestId = GetNextRequestId();
			var packet = new PckFxpOpen(requestId, path, mode, _version.Version);
			var reply = Execute(packet, requestId, null);
			var statusReply = reply as FxpStatusPacket;
			if (statusReply != null && statusReply.Code == StatusCode.NoSuchFile && !failOnError)
				return null;
			ThrowOnError(reply, typeof(PckFxpHandle));
			var pckHandle = (PckFxpHandle)reply;
			return new SftpHandle(pckHandle.Handle);
		}

		/// <summary>
		/// When failOnError is false, any status reply, Ok included, returns null and leaves the
		/// status in the out parameter for the caller. When it is true, ThrowOnError throws for any
		/// status, since a handle was expected.
		/// </summary>
		public SftpHandle OpenDir(string path, bool failOnError, out FxpStatusPacket status)
		{
			var requestId = GetNextRequestId();
			var packet = new PckFxpOpenDir(requestId, path);
			var reply = Execute(packet, requestId, path);
			status = reply as FxpStatusPacket;
			if (status != null && !failOnError)
				return null;
			ThrowOnError(reply, typeof(PckFxpHandle));
			var pckHandle = (PckFxpHandle)reply;
			return new SftpHandle(pckHandle.Handle);
		}
		/// <summary>
		/// Same reply handling as EndRead, except that the byte count of the data is not passed
		/// back to the caller.
		/// </summary>
		public void Read(SftpHandle handle, long offset, int count, out byte[] buffer, out int outoffset)
		{
			var requestId = GetNextRequestId();
			var packet = new PckFxpRead(requestId, handle.Value, offset, count);
			var reply = Execute(packet, requestId, null);
			var statusReply = reply as FxpStatusPacket;
			if (statusReply != null && statusReply.Code == StatusCode.EndOfFile)
			{
				buffer = new byte[0];
				outoffset = 0;
				return;
			}
			ThrowOnError(reply, typeof(PckFxpDataOffset));
			var dataReply = (PckFxpDataOffset)reply;
			buffer = dataReply.Buffer;
			outoffset = dataReply.Offset;
		}

		/// <summary>
		/// A null return at EndOfFile tells the caller the listing is complete; path is handed to
		/// the name parser for the returned entries.
		/// </summary>
		public SftpFileInfo[] ReadDir(SftpHandle handle, string path)
		{
			var requestId = GetNextRequestId();
			var packet = new PckFxpReadDir(requestId, handle.Value);
			var reply = Execute(packet, requestId, path);

			var statusReply = reply as FxpStatusPacket;
			if (statusReply != null && statusReply.Code == StatusCode.EndOfFile)
				return null;

			ThrowOnError(reply, typeof(PckFxpName));
			var pckFileInfo = (PckFxpName)reply;
			return pckFileInfo.Items;
		}

		/// <summary>
		/// The server must answer with exactly one name entry, otherwise the reply is rejected as
		/// invalid.
		/// </summary>
		public string ReadLink(string path)
		{
			var requestId = GetNextRequestId();
			var packet = new PckFxpReadLink(requestId, path);
			var reply = Execute(packet, requestId, null);

			ThrowOnError(reply, typeof(PckFxpName));
			var pckFileInfo = (PckFxpName)reply;
			var items = pckFileInfo.Items;
			if (items.Length != 1)
				throw new SftpException("A name reply with a single item was expected.", SftpExceptionStatus.InvalidResponse);

			return items[0].Name;
		}

		/// <summary>
		/// NoSuchFile gives null instead of an exception; any other status throws, and a name reply
		/// must hold exactly one entry.
		/// </summary>
		public string RealPath(string path)
		{
			var requestId = GetNextRequestId();
			var packet = new PckFxpRealPath(requestId, path);
			var reply = Execute(packet, requestId, null);

			var statusReply = reply as FxpStatusPacket;
			if (statusReply != null && statusReply.Code == StatusCode.NoSuchFile)
				return null;

			ThrowOnError(reply, typeof(PckFxpName));
			var pckFileInfo = (PckFxpName)reply;
			var items = pckFileInfo.Items;
			if (items.Length != 1)
				throw new SftpException("A name reply with a single item was expected.", SftpExceptionStatus.InvalidResponse);

			return items[0].Name;
		}

		/// <summary>
		/// Blocks until at least needed unparsed bytes are buffered. If needed exceeds the buffer,
		/// the length doubles until it fits, for example 163840 to 327680 for needed = 200000, and
		/// the pending bytes move to the front of the new array.
		/// </summary>
		private void ReceiveData(int needed)
		{
			if (needed > _receivedBuffer.Length)
			{
				var newLength = _receivedBuffer.Length;
				while (newLength < needed)
					newLength *= 2;
				var buffer = new byte[newLength];
				Array.Copy(_receivedBuffer, _receivedBufferOffset - _receivedBytes, buffer, 0, _receivedBytes);
				_receivedBuffer = buffer;
				_receivedBufferOffset = _receivedBytes;
			}

			while (_receivedBytes < needed)
			{
				// Compacts when a full 32768-byte block would not fit after the write position,
				// moving the pending bytes to the start; the next Receive asks for at most
				// BlockSize bytes and never more than the room left.
				if (_receivedBufferOffset + BlockSize > _receivedBuffer.Length)
				{
					Array.Copy(_receivedBuffer, _receivedBufferOffset - _receivedBytes, _receivedBuffer, 0, _receivedBytes);
					_receivedBufferOffset = _receivedBytes;
				}

				var count = Math.Min(BlockSize, _receivedBuffer.Length - _receivedBufferOffset);
				var received = _channel != null ? _channel.Receive(_receivedBuffer, _receivedBufferOffset, count) : _socket.Receive(_receivedBuffer, _receivedBufferOffset, count, SocketFlags.None);
				// A zero-byte receive means the peer closed the stream, so waiting any longer
				// would loop forever.
				if (received == 0)
					throw new SftpException("Connection was closed by the server.", SftpExceptionStatus.InvalidResponse);
				_receivedBytes += received;
				_receivedBufferOffset += received;
			}
		}

		/// <summary>
		/// Reads one framed reply and returns its request id. The payload must hold at least a type
		/// byte and a 4-byte id, so the minimum length is 5, and the frame including its length
		/// prefix may be at most 1048576 bytes.
		/// </summary>
		private uint ReceivePacket(out Packet packet, string path)
		{
			ReceiveData(4);
			var offset = _receivedBufferOffset - _receivedBytes;
			var payloadLength = ToUInt32(_receivedBuffer, offset);
			if (payloadLength < 5)
				throw new SftpException(string.Format("Message with invalid length {0} was received.", payloadLength), SftpExceptionStatus.InvalidResponse);
			var packetLength = (int)payloadLength + 4;
			if (packetLength > 1048576)
				throw new SftpException(string.Format("Message with invalid length {0} was received.", payloadLength), SftpExceptionStatus.InvalidResponse);
			ReceiveData(packetLength);
			offset = _receivedBufferOffset - _receivedBytes;
			var type = _receivedBuffer[offset + 4];
			// The version reply has no request id, so it is reported as id 0, which
			// GetNextRequestId never hands out.
			var receiveIdentifier = type == (byte)SshPacketType.SSH_FXP_VERSION ? 0 : ToUInt32(_receivedBuffer, offset + 5);
			// Each parser gets the slice that starts at the type byte and spans the whole payload,
			// packetLength - 4 bytes.
			switch (type)
			{
				case (byte)SshPacketType.SSH_FXP_STATUS:
					packet = new FxpStatusPacket(_receivedBuffer, offset + 4, packetLength - 4, _encoding);
					break;
				case (byte)SshPacketType.SSH_FXP_HANDLE:
					packet = new PckFxpHandle(_receivedBuffer, offset + 4, packetLength - 4, _encoding);
					break;
				case (byte)SshPacketType.SSH_FXP_DATA:
					packet = new PckFxpDataOffset(_receivedBuffer, offset + 4, packetLength - 4, _encoding);
					break;
				case (byte)SshPacketType.SSH_FXP_NAME:
					packet = new PckFxpName(_sftp, path, _receivedBuffer, offset + 4, packetLength - 4, _encoding, _version.Version, _workaroundWsFtp);
					break;
				case (byte)SshPacketType.SSH_FXP_ATTRS:
					packet = new PckFxpAttrs(_receivedBuffer, offset + 4, packetLength - 4, _encoding, _version.Version);
					break;
				case (byte)SshPacketType.SSH_FXP_VERSION:
					packet = new PckFxpVersion(_receivedBuffer, offset + 4, packetLength - 4, _encoding);
					break;
				default:
					// The unknown reply is consumed before the throw, so the next read starts at
					// the following frame.
					_receivedBytes -= packetLength;
					var message = string.Format(CultureInfo.InvariantCulture, "Unsupported reply {0} was received.", type);
					throw new SftpException(message, SftpExceptionStatus.InvalidResponse);
			}
			// Consumes the frame; the write position is left alone, so the next frame starts right
			// after this one.
			_receivedBytes -= packetLength;
			return receiveIdentifier;
		}

		/// <summary>
		/// Only one thread at a time reads from the wire, under _syncReceive. Each pass first takes
		/// an already parked reply, then reads one packet and either returns it or parks it under
		/// its own id. A reply is parked only when its id still holds the uint placeholder; an
		/// unregistered id, or one that already has a parked reply, throws. The timeout is checked
		/// between packets only, so a blocking Receive is not cut short.
		/// </summary>
		private Packet ReceivePacket(uint requestId, string path)
		{
			var start = Environment.TickCount;
			do
			{
				lock (_syncReceive)
				{
					Packet packet;
					lock (_receivedPackets.SyncRoot)
					{
						packet = _receivedPackets[requestId] as Packet;
					}
					if (packet != null)
					{
						lock (_receivedPackets.SyncRoot)
						{
							_receivedPackets.Remove(requestId);
						}
						return packet;
					}
					uint receiveIdentifier = ReceivePacket(out packet, path);
					if (receiveIdentifier == requestId)
					{
						lock (_receivedPackets.SyncRoot)
						{
							_receivedPackets.Remove(requestId);
						}
						return packet;
					}
					lock (_receivedPackets.SyncRoot)
					{
						if (!(_receivedPackets[receiveIdentifier] is uint))
							throw new SftpException("Reply for an unknown request was received.", SftpExceptionStatus.InvalidResponse);
						_receivedPackets[receiveIdentifier] = packet;
					}
				}
			} while (Environment.TickCount - start <= _timeout);
			throw new SftpException("Timeout exceeded.", SftpExceptionStatus.Timeout);
		}
		public void Remove(string path)
		{
			var requestId = GetNextRequestId();
			var packet = new PckFxpRemove(requestId, path);
			ThrowOnError(Execute(packet, requestId, null), null);
		}

		public void Rename(string oldPath, string newPath)
		{
			var requestId = GetNextRequestId();
			var packet = new PckFxpRename(requestId, oldPath, newPath);
			ThrowOnError(Execute(packet, requestId, null), null);
		}

		public void RmDir(string path)
		{
			var requestId = GetNextRequestId();
			var packet = new PckFxpRmDir(requestId, path);
			ThrowOnError(Execute(packet, requestId, null), null);
		}

		/// <summary>
		/// Four zero bytes reserve room for the length, which is filled in big-endian once the body
		/// is written; a 9-byte body gives 00 00 00 09 and 13 bytes are sent. The lock keeps frames
		/// from concurrent senders from interleaving.
		/// </summary>
		private void SendPacket(Packet packet)
		{
			lock (_syncSend)
			{
				_sendBuffer.SetLength(0);
				_sendBuffer.WriteByte(0);
				_sendBuffer.WriteByte(0);
				_sendBuffer.WriteByte(0);
				_sendBuffer.WriteByte(0);
				packet.Write(_sendBuffer);
				var buffer = _sendBuffer.GetBuffer();
				var length = (int)_sendBuffer.Length - 4;
				buffer[0] = (byte)((length >> 24) & 0xFF);
				buffer[1] = (byte)((length >> 16) & 0xFF);
				buffer[2] = (byte)((length >> 8) & 0xFF);
				buffer[3] = (byte)(length & 0xFF);

				if (_channel != null)
					_channel.Send(buffer, 0, length + 4);
				else
					_socket.Send(buffer, 0, length + 4, SocketFlags.None);
				_sendBuffer.SetLength(0);
			}

			_sftp.ReportCommandSent(packet);
		}

		/// <summary>
		/// The placeholder goes in before sending so the reply can never arrive for an unregistered
		/// id. It is removed again if sending fails. Hashtable.Add throws if the id is already
		/// pending.
		/// </summary>
		private void SendPacket(Packet packet, uint requestId)
		{
			lock (_receivedPackets.SyncRoot)
			{
				_receivedPackets.Add(requestId, requestId);
			}
			try
			{
				SendPacket(packet);
			}
			catch
			{
				lock (_receivedPackets.SyncRoot)
				{
					_receivedPackets.Remove(requestId);
					throw;
				}
			}
		}

		public void SetStat(string path, SftpFileAttributes fileAttributes)
		{
			var requestId = GetNextRequestId();
			var packet = new PckFxpSetStat(requestId, path, fileAttributes, _version.Version);
			ThrowOnError(Execute(packet, requestId, null), null);
		}

        /// <summary>
        /// Sends without waiting; the returned id must be passed to EndWrite, and until then any
        /// reply for it stays parked in _receivedPackets.
        /// </summary>
        public uint StartWrite(SftpHandle handle, long offset, byte[] buffer, int bufferOffset, int bufferCount)
        {
            var requestId = GetNextRequestId();
			var packet = new PckFxpWrite(requestId, handle.Value, offset, buffer, bufferOffset, bufferCount);
			SendPacket(packet, requestId);
			return requestId;
        }

		/// <summary>
		/// Counterpart of StartWrite for reads; the reply is collected with EndRead using the
		/// returned id.
		/// </summary>
		public uint StartRead(SftpHandle handle, long offset, int count)
		{
			var requestId = GetNextRequestId();
			var packet = new PckFxpRead(requestId, handle.Value, offset, count);
			SendPacket(packet, requestId);
			return requestId;
		}

		/// <summary>
		/// NoSuchFile and PermissionDenied return null when their fail flags are false. The file
		/// name is the text after the last separator, Windows separators or '/', only when that
		/// index is above 0: "/home/a.txt" gives "a.txt", but "/etc" gives "/etc".
		/// </summary>
		public SftpFileInfo Stat(string path, bool followSymlinks, bool failIfNotFound, bool failIfDenied, RemoteServerOs serverType)
		{
			var requestId = GetNextRequestId();
			var packet = new PckFxpStat(requestId, path, followSymlinks, _version.Version);
			var reply = Execute(packet, requestId, null);
			var statusReply = reply as FxpStatusPacket;
			if (statusReply != null)
			{
				if (statusReply.Code == StatusCode.NoSuchFile && !failIfNotFound)
					return null;

				if (statusReply.Code == StatusCode.PermissionDenied && !failIfDenied)
					return null;
			}
			ThrowOnError(reply, typeof(PckFxpAttrs));
			var pckFileInfo = (PckFxpAttrs)reply;
			var lastSeparatorIndex = serverType == RemoteServerOs.Windows ? path.LastIndexOfAny(FileSystemPath.WindowsDirectorySeparators) : path.LastIndexOf('/');
			var fileName = lastSeparatorIndex > 0 ? path.Substring(lastSeparatorIndex + 1) : path;
			return new SftpFileInfo(_sftp, path, fileName, pckFileInfo.FileAttributes);
		}

		/// <summary>
		/// Passes when the reply has the expected type, or when expected is null and the reply is
		/// an Ok status. A non-status reply of the wrong type and an Ok status where data was
		/// expected both throw InvalidResponse, and any other status throws an SftpException built
		/// from it.
		/// </summary>
		private static void ThrowOnError(Packet packet, Type expected)
		{
			if (packet.GetType() != expected)
			{
				var status = packet as FxpStatusPacket;
				if (status == null)
				{
					var message = string.Format(CultureInfo.InvariantCulture, "Unexpected reply {0} was received.", packet.GetType().Name);
					throw new SftpException(message, SftpExceptionStatus.InvalidResponse);
				}
				if (status.Code != StatusCode.Ok)
					throw new SftpException(status);
				if (expected != null)
				{
					var message = string.Format(CultureInfo.InvariantCulture, "Unexpected reply {0} was received.", packet.GetType().Name);
					throw new SftpException(message, SftpExceptionStatus.InvalidResponse);
				}
			}
		}

		/// <summary>
		/// Big-endian decode: bytes 00 00 01 02 give 258.
		/// </summary>
		public static uint ToUInt32(byte[] buffer, int offset)
		{
			return (uint)(buffer[offset] << 24 | buffer[offset + 1] << 16 | buffer[offset + 2] << 8 | buffer[offset + 3]);
		}

		public void Write(SftpHandle handle, long offset, byte[] buffer, int bufferOffset, int bufferCount)
		{
			var requestId = GetNextRequestId();
			var packet = new PckFxpWrite(requestId, handle.Value, offset, buffer, bufferOffset, bufferCount);
			ThrowOnError(Execute(packet, requestId, null), null);
		}

		/// <summary>
		/// Ignored for WsFtp and JScape servers; otherwise it replaces the encoding for both
		/// parsing and sending, even the UTF-8 that Connect chose for versions above 3.
		/// </summary>
		public Encoding Encoding
		{
			set
			{
				if (!_workaroundWsFtp)
				{
					_encoding = value;
					_sendBuffer.Encoding = value;
				}
			}
		}

		/// <summary>
		/// Milliseconds, measured with Environment.TickCount in ReceivePacket.
		/// </summary>
		public int Timeout
		{
			set
			{
				_timeout = value;
			}
		}
	}
}
