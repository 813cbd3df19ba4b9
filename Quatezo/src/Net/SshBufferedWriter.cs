using System;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Threading;

using Quatezo.Helpers;

namespace Quatezo.Net
{
	#region SshBufferedWriter

	/// <summary>
	/// Writes the binary packets (RFC 4253, section 6) of one session: each payload is padded,
	/// MACed over the sequence number and the plain packet, encrypted and sent with one socket
	/// call. From a KEXINIT until the matching NEWKEYS only key-exchange packets pass; the other
	/// writers wait (section 7.1).
	/// </summary>
	internal class SshBufferedWriter
	{
		private readonly INetworkSocket _socket;
		private readonly object _sync = new object();
		private ICryptoTransform _encryptor;
		private HMAC _mac;
		private int _blockSize = 8;
		private uint _sequence;
		private bool _keyExchange;
		private byte[] _buffer = new byte[1024];

		public SshBufferedWriter(INetworkSocket socket)
		{
			_socket = socket;
		}

		/// <summary>
		/// Sends a payload; one that is not part of a key exchange waits up to timeout
		/// milliseconds for a running one to end.
		/// </summary>
		public void Write(byte[] payload, int count, bool keyExchange, int timeout)
		{
			lock (_sync)
			{
				int start = Environment.TickCount;
				while (_keyExchange && !keyExchange)
				{
					int remaining = timeout - (Environment.TickCount - start);
					if (remaining <= 0 || !Monitor.Wait(_sync, remaining))
						throw new SshClientException("Timeout exceeded while the keys were being changed.", SshExceptionStatus.Timeout);
				}
				WritePacket(payload, count);
			}
		}

		/// <summary>
		/// Sends the KEXINIT and holds back the other writers until EndKeyExchange.
		/// </summary>
		public void BeginKeyExchange(byte[] kexInit)
		{
			lock (_sync)
			{
				WritePacket(kexInit, kexInit.Length);
				_keyExchange = true;
			}
		}

		/// <summary>
		/// Sends NEWKEYS under the old keys, switches to the new ones and lets the other writers on.
		/// </summary>
		public void EndKeyExchange(byte[] newKeys, ICryptoTransform encryptor, HMAC mac, int blockSize)
		{
			lock (_sync)
			{
				WritePacket(newKeys, newKeys.Length);
				if (_encryptor != null)
					_encryptor.Dispose();
				_encryptor = encryptor;
				_mac = mac;
				_blockSize = Math.Max(8, blockSize);
				_keyExchange = false;
				Monitor.PulseAll(_sync);
			}
		}

		private void WritePacket(byte[] payload, int count)
		{
			int padding = _blockSize - (5 + count) % _blockSize;
			if (padding < 4)
				padding += _blockSize;
			int length = 5 + count + padding;
			int macLength = _mac == null ? 0 : _mac.HashSize / 8;
			if (_buffer.Length < 4 + length + macLength)
				_buffer = new byte[4 + length + macLength + 1024];

			// The sequence number ahead of the packet is only MACed, never sent.
			WriteUInt32(_buffer, 0, _sequence);
			WriteUInt32(_buffer, 4, (uint)(length - 4));
			_buffer[8] = (byte)padding;
			Array.Copy(payload, 0, _buffer, 9, count);
			Utils.RandomFill(_buffer, 9 + count, padding);
			if (_mac != null)
			{
				byte[] mac = _mac.ComputeHash(_buffer, 0, 4 + length);
				Array.Copy(mac, 0, _buffer, 4 + length, macLength);
			}
			if (_encryptor != null)
				_encryptor.TransformBlock(_buffer, 4, length, _buffer, 4);
			_socket.Send(_buffer, 4, length + macLength, SocketFlags.None);
			_sequence++;
		}

		internal static void WriteUInt32(byte[] buffer, int offset, uint value)
		{
			buffer[offset] = (byte)(value >> 24);
			buffer[offset + 1] = (byte)(value >> 16);
			buffer[offset + 2] = (byte)(value >> 8);
			buffer[offset + 3] = (byte)value;
		}
	}

	#endregion
}
