using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading;

using Quatezo.IO;
using Quatezo.Security.Cryptography;

namespace Quatezo.Net
{
	/// <summary>
	/// One SSH-2 client session over a connected socket: the transport layer (RFC 4253) here,
	/// user authentication (RFC 4252) and channels (RFC 4254) in the other SshCom files.
	/// No thread of its own reads the socket: whichever caller waits for something reads and
	/// handles packets until it comes (WaitFor), one reader at a time, the others sleeping.
	/// </summary>
	internal partial class SshCom
	{
		private readonly INetworkSocket _socket;
		private readonly SshBufferedWriter _writer;
		private int _timeout = 60000;
		private SshSecuritySettings _settings = new SshSecuritySettings();
		private SshState _state = SshState.None;
		private string _clientId;
		private string _serverId;
		private byte[] _sessionId;
		private byte[] _hostKey;
		private string _fingerprint;
		private string _cipher;
		private SshHostKeyAlgorithm _hostKeyAlgorithm;

		/// <summary>
		/// Guards the session's state, the channels and the reader role.
		/// </summary>
		private readonly object _sync = new object();
		private bool _reading;
		private SshException _failure;
		private long _packetsRead;
		private readonly Queue<byte[]> _replies = new Queue<byte[]>();

		private byte[] _input = new byte[65536];
		private int _inputStart;
		private int _inputEnd;
		private ICryptoTransform _decryptor;
		private HMAC _mac;
		private int _blockSize = 8;
		private uint _sequence;

		/// <summary>
		/// Our KEXINIT payload while a key exchange is under way.
		/// </summary>
		private byte[] _clientKexInit;
		private int _kexDeadline;

		public SshCom(INetworkSocket socket)
		{
			_socket = socket;
			_writer = new SshBufferedWriter(socket);
		}

		public event BannerEventHandler Banner;
		public event HostKeyVerifyingEventHandler HostKeyVerifying;
		public event PasswordChangeRequestEventHandler PasswordChangeRequest;

		/// <summary>
		/// Milliseconds that an operation may wait for the server.
		/// </summary>
		public int Timeout
		{
			get { return _timeout; }
			set { _timeout = value; }
		}

		public SshSecuritySettings SecuritySettings
		{
			get { return _settings; }
			set { _settings = value ?? new SshSecuritySettings(); }
		}

		public INetworkSocket Socket
		{
			get { return _socket; }
		}

		/// <summary>
		/// The server's identification string, for example "SSH-2.0-OpenSSH_9.2p1 Debian-2".
		/// </summary>
		public string ServerId
		{
			get { return _serverId; }
		}

		/// <summary>
		/// The MD5 fingerprint of the server's host key, as "xx:xx:...".
		/// </summary>
		public string Fingerprint
		{
			get { return _fingerprint; }
		}

		/// <summary>
		/// The algorithms agreed on in the last key exchange.
		/// </summary>
		public string Cipher
		{
			get { return _cipher; }
		}

		/// <summary>
		/// Received bytes wait to be handled.
		/// </summary>
		public bool HasDataToProcess
		{
			get { return _inputEnd > _inputStart || (_failure == null && _socket.Available > 0); }
		}

		internal SshHostKeyAlgorithm HostKeyAlgorithm
		{
			get { return _hostKeyAlgorithm; }
		}

		/// <summary>
		/// The lock under which packets are handled; the channels guard their state with it.
		/// </summary>
		internal object SyncRoot
		{
			get { return _sync; }
		}

		internal long PacketsRead
		{
			get { return Interlocked.Read(ref _packetsRead); }
		}

		/// <summary>
		/// Makes sockets that are tunnels through this session.
		/// </summary>
		public INetworkSocketFactory ToSocketFactory()
		{
			return new SshSocketFactory(this);
		}

		/// <summary>
		/// Exchanges the versions and runs the first key exchange, which checks the host key.
		/// </summary>
		public void Negotiate()
		{
			int deadline = Environment.TickCount + _timeout;
			_state = SshState.Connecting;
			_clientId = Ssh2IdentificationStringBuilder.Build();
			byte[] id = Encoding.ASCII.GetBytes(_clientId + "\r\n");
			_socket.Send(id, 0, id.Length, SocketFlags.None);
			_serverId = ReadIdentification(deadline);
			_state = SshState.KeyExchange;
			lock (_sync)
			{
				SendKexInit();
			}
			if (!WaitFor(() => _state == SshState.Ready, deadline))
				throw Fail(new SshClientException("Timeout exceeded during the key exchange.", SshExceptionStatus.Timeout));
		}

		/// <summary>
		/// Tells the server goodbye and closes the connection; the channels close with it.
		/// </summary>
		public void Close()
		{
			if (_state == SshState.Closed)
				return;
			try
			{
				if (_failure == null && _state == SshState.Ready)
				{
					MemoryStreamEx payload = CreatePayload(PckTransPacketType.SSH_MSG_DISCONNECT);
					Packet.Write(payload, (uint)DisconnectReason.DisconnectByApplication);
					Packet.Write(payload, "Closed by the application.");
					Packet.Write(payload, string.Empty);
					Send(payload);
				}
			}
			catch (SshException)
			{
			}
			catch (SocketException)
			{
			}
			Fail(new SshClientException("The session has been closed.", SshExceptionStatus.ConnectionClosed), true);
		}

		#region Waiting and reading

		/// <summary>
		/// Handles incoming packets until done holds (true) or the deadline, an Environment
		/// TickCount, passes (false). With onlyAvailable it reads only what has arrived already.
		/// </summary>
		internal bool WaitFor(Func<bool> done, int deadline, bool onlyAvailable = false)
		{
			lock (_sync)
			{
				while (true)
				{
					if (done())
						return true;
					if (_failure != null)
						throw Failed();
					int remaining = deadline - Environment.TickCount;
					if (_reading)
					{
						if (remaining <= 0)
							return false;
						Monitor.Wait(_sync, remaining);
						continue;
					}
					if (onlyAvailable ? !HasDataToProcess : remaining <= 0)
						return false;
					_reading = true;
					try
					{
						byte[] payload;
						Monitor.Exit(_sync);
						try
						{
							payload = ReadPacket(deadline);
						}
						finally
						{
							Monitor.Enter(_sync);
						}
						if (payload != null)
							Dispatch(payload);
					}
					catch (Exception x)
					{
						Exception failure = Fail(x);
						if (failure == x)
							throw;
						throw failure;
					}
					finally
					{
						_reading = false;
						Monitor.PulseAll(_sync);
					}
				}
			}
		}

		/// <summary>
		/// Ends the session after a failure, since the packet stream cannot be trusted after it;
		/// later calls fail with the same reason. Returns the exception to throw: socket errors
		/// become SshExceptions, others (from an event handler, say) stay as they are.
		/// </summary>
		private Exception Fail(Exception x, bool closing = false)
		{
			var ssh = x as SshException;
			var socket = x as SocketException;
			if (socket != null && socket.SocketErrorCode == SocketError.TimedOut)
				ssh = new SshClientException("Timeout exceeded.", SshExceptionStatus.Timeout);
			else if (ssh == null)
				ssh = new SshException(DisconnectReason.ConnectionLost, false, x.Message, x);
			lock (_sync)
			{
				if (_failure == null)
				{
					_failure = ssh;
					_state = SshState.Closed;
					_socket.Close();
					foreach (SecureChannel channel in _channels.Values)
						channel.OnSessionClosed(!closing);
					Monitor.PulseAll(_sync);
				}
			}
			return x is SshException || socket != null || x is IOException || x is ObjectDisposedException ? ssh : x;
		}

		/// <summary>
		/// The exception for a call on a session that has ended.
		/// </summary>
		internal SshException Failed()
		{
			var client = _failure as SshClientException;
			if (client != null)
				return new SshClientException(client.Message, client.Status);
			return new SshException(_failure.Reason, _failure.Remote, _failure.Message, _failure);
		}

		private string ReadIdentification(int deadline)
		{
			var line = new StringBuilder();
			while (true)
			{
				if (_inputStart == _inputEnd && !Receive(deadline))
					throw new SshClientException("Timeout exceeded while waiting for the server's identification.", SshExceptionStatus.Timeout);
				char c = (char)_input[_inputStart++];
				if (c != '\n')
				{
					if (line.Length > 1024)
						throw new SshException(DisconnectReason.ProtocolError, "The server's identification is too long.");
					line.Append(c);
					continue;
				}
				string text = line.ToString().TrimEnd('\r');
				line.Length = 0;
				if (Ssh2IdentificationStringBuilder.IsIdentification(text))
					return text;
			}
		}

		/// <summary>
		/// Reads what the socket has into the input buffer, waiting up to the deadline for the
		/// first byte; false if none came.
		/// </summary>
		private bool Receive(int deadline)
		{
			int remaining = Math.Max(0, deadline - Environment.TickCount);
			if (!_socket.Poll((int)Math.Min(remaining * 1000L, int.MaxValue), SelectMode.SelectRead))
				return false;
			if (_inputStart == _inputEnd)
				_inputStart = _inputEnd = 0;
			int read = _socket.Receive(_input, _inputEnd, _input.Length - _inputEnd, SocketFlags.None);
			if (read <= 0)
				throw new SshException(DisconnectReason.ConnectionLost, "The server has closed the connection.");
			_inputEnd += read;
			return true;
		}

		/// <summary>
		/// Blocks (up to the socket's timeout) until count bytes are buffered.
		/// </summary>
		private void Need(int count)
		{
			if (_input.Length - _inputStart < count)
			{
				var input = new byte[Math.Max(_input.Length, count)];
				Array.Copy(_input, _inputStart, input, 0, _inputEnd - _inputStart);
				_inputEnd -= _inputStart;
				_inputStart = 0;
				_input = input;
			}
			while (_inputEnd - _inputStart < count)
			{
				int read = _socket.Receive(_input, _inputEnd, _input.Length - _inputEnd, SocketFlags.None);
				if (read <= 0)
					throw new SshException(DisconnectReason.ConnectionLost, "The server has closed the connection.");
				_inputEnd += read;
			}
		}

		/// <summary>
		/// Reads, decrypts and checks one packet and returns its payload, or null when no packet
		/// began before the deadline.
		/// </summary>
		private byte[] ReadPacket(int deadline)
		{
			if (_inputStart == _inputEnd && !Receive(deadline))
				return null;
			Need(_blockSize);
			var first = new byte[_blockSize];
			Transform(_decryptor, _input, _inputStart, _blockSize, first, 0);
			uint length = (uint)(first[0] << 24 | first[1] << 16 | first[2] << 8 | first[3]);
			if (length < 12 || length > 262144 || (length + 4) % _blockSize != 0)
				throw new SshException(DisconnectReason.ProtocolError, "Invalid packet length " + length + ".");
			int total = (int)length + 4;
			int macLength = _mac == null ? 0 : _mac.HashSize / 8;
			Need(total + macLength);
			var packet = new byte[4 + total];
			SshBufferedWriter.WriteUInt32(packet, 0, _sequence);
			Array.Copy(first, 0, packet, 4, _blockSize);
			Transform(_decryptor, _input, _inputStart + _blockSize, total - _blockSize, packet, 4 + _blockSize);
			if (_mac != null)
			{
				byte[] mac = _mac.ComputeHash(packet, 0, packet.Length);
				for (int i = 0; i < macLength; i++)
				{
					if (mac[i] != _input[_inputStart + total + i])
						throw new SshException(DisconnectReason.MacError, "Corrupted MAC on input.");
				}
			}
			_inputStart += total + macLength;
			_sequence++;
			Interlocked.Increment(ref _packetsRead);
			int payloadLength = total - 5 - packet[8];
			if (payloadLength < 1)
				throw new SshException(DisconnectReason.ProtocolError, "Invalid packet padding.");
			var payload = new byte[payloadLength];
			Array.Copy(packet, 9, payload, 0, payloadLength);
			return payload;
		}

		private static void Transform(ICryptoTransform transform, byte[] input, int offset, int count, byte[] output, int outputOffset)
		{
			if (transform == null)
				Array.Copy(input, offset, output, outputOffset, count);
			else if (count > 0)
				transform.TransformBlock(input, offset, count, output, outputOffset);
		}

		/// <summary>
		/// Handles one packet, under _sync.
		/// </summary>
		private void Dispatch(byte[] payload)
		{
			var parser = new SshPacketParser(payload, 1, payload.Length - 1, Encoding.UTF8);
			switch ((PckTransPacketType)payload[0])
			{
				case PckTransPacketType.SSH_MSG_DISCONNECT:
					{
						var reason = (DisconnectReason)parser.ReadUInt32();
						throw new SshException(reason, true, "The server has closed the session: " + parser.ReadString(), null);
					}
				case PckTransPacketType.SSH_MSG_IGNORE:
				case PckTransPacketType.SSH_MSG_DEBUG:
				case PckTransPacketType.SSH_MSG_UNIMPLEMENTED:
					break;
				case PckTransPacketType.SSH_MSG_KEXINIT:
					RunKeyExchange(payload);
					break;
				case PckTransPacketType.SSH_MSG_USERAUTH_BANNER:
					{
						var banner = new BannerEventArgs(parser.ReadString(), parser.ReadString());
						BannerEventHandler handler = Banner;
						if (handler != null)
							handler(this, banner);
					}
					break;
				case PckTransPacketType.SSH_MSG_GLOBAL_REQUEST:
					parser.ReadString();
					if (parser.ReadBoolean())
						Send(CreatePayload(PckTransPacketType.SSH_MSG_REQUEST_FAILURE));
					break;
				case PckTransPacketType.SSH_MSG_CHANNEL_OPEN:
					RefuseChannel(parser);
					break;
				default:
					byte type = payload[0];
					if (type >= (byte)PckTransPacketType.SSH_MSG_CHANNEL_OPEN_CONFIRMATION && type <= (byte)PckTransPacketType.SSH_MSG_CHANNEL_FAILURE)
					{
						// A channel given up on (its open or close timed out) may still get
						// packets; they are dropped.
						SecureChannel channel;
						if (_channels.TryGetValue(parser.ReadUInt32(), out channel))
							channel.Dispatch(payload, parser);
					}
					else if (type == (byte)PckTransPacketType.SSH_MSG_SERVICE_ACCEPT || (type >= (byte)PckTransPacketType.SSH_MSG_USERAUTH_REQUEST && type < (byte)PckTransPacketType.SSH_MSG_GLOBAL_REQUEST) ||
						type == (byte)PckTransPacketType.SSH_MSG_REQUEST_SUCCESS || type == (byte)PckTransPacketType.SSH_MSG_REQUEST_FAILURE)
					{
						_replies.Enqueue(payload);
					}
					else
					{
						MemoryStreamEx unimplemented = CreatePayload(PckTransPacketType.SSH_MSG_UNIMPLEMENTED);
						Packet.Write(unimplemented, _sequence - 1);
						Send(unimplemented);
					}
					break;
			}
		}

		/// <summary>
		/// Waits for the next reply that Dispatch queued (service, authentication and global
		/// request replies).
		/// </summary>
		private byte[] WaitReply()
		{
			if (!WaitFor(() => _replies.Count > 0, Environment.TickCount + _timeout))
				throw new SshClientException("Timeout exceeded while waiting for the server's reply.", SshExceptionStatus.Timeout);
			lock (_sync)
			{
				return _replies.Dequeue();
			}
		}

		#endregion

		#region Writing

		internal MemoryStreamEx CreatePayload(PckTransPacketType type)
		{
			var payload = new MemoryStreamEx(Encoding.UTF8);
			payload.WriteByte((byte)type);
			return payload;
		}

		internal void Send(MemoryStreamEx payload)
		{
			if (_failure != null)
				throw Failed();
			try
			{
				_writer.Write(payload.GetBuffer(), (int)payload.Length, false, _timeout);
			}
			catch (SocketException x)
			{
				throw Fail(x);
			}
			catch (ObjectDisposedException x)
			{
				throw Fail(x);
			}
		}

		#endregion

		#region Key exchange

		/// <summary>
		/// The algorithms this client offers, in order of preference, by SshSecuritySettings.
		/// </summary>
		private static readonly string[][] KexNames =
		{
			new[] { "diffie-hellman-group14-sha1", "diffie-hellman-group-exchange-sha1", "diffie-hellman-group1-sha1" },
			new[] { "ssh-rsa", "ssh-dss" },
			new[] { "aes128-ctr", "aes192-ctr", "aes256-ctr", "aes128-cbc", "aes192-cbc", "aes256-cbc", "3des-cbc" },
			new[] { "hmac-sha1", "hmac-md5" }
		};

		private bool Allowed(string name)
		{
			switch (name)
			{
				case "diffie-hellman-group14-sha1":
					return (_settings.AllowedKeyExchangeAlgorithms & KeyExchangeAlgorithm.DiffieHellmanGroup14Sha1) != 0;
				case "diffie-hellman-group-exchange-sha1":
					return (_settings.AllowedKeyExchangeAlgorithms & KeyExchangeAlgorithm.DiffieHellmanGroupExchangeSha1) != 0;
				case "diffie-hellman-group1-sha1":
					return (_settings.AllowedKeyExchangeAlgorithms & KeyExchangeAlgorithm.DiffieHellmanGroup1Sha1) != 0;
				case "ssh-rsa":
					return (_settings.AllowedHostKeyAlgorithms & SshHostKeyAlgorithm.Rsa) != 0;
				case "ssh-dss":
					return (_settings.AllowedHostKeyAlgorithms & SshHostKeyAlgorithm.Dss) != 0;
				case "3des-cbc":
					return (_settings.AllowedEncryptionAlgorithms & SshEncryption.TripleDes) != 0;
				case "hmac-sha1":
					return (_settings.AllowedMacAlgorithms & SshMacAlgorithm.SHA1) != 0;
				case "hmac-md5":
					return (_settings.AllowedMacAlgorithms & SshMacAlgorithm.MD5) != 0;
				default:
					return (_settings.AllowedEncryptionAlgorithms & SshEncryption.Aes) != 0;
			}
		}

		private string NameList(int family)
		{
			return string.Join(",", Array.FindAll(KexNames[family], Allowed));
		}

		/// <summary>
		/// Sends our KEXINIT (RFC 4253, section 7.1), which stops the other writers until NEWKEYS.
		/// </summary>
		private void SendKexInit()
		{
			MemoryStreamEx payload = CreatePayload(PckTransPacketType.SSH_MSG_KEXINIT);
			var cookie = new byte[16];
			Helpers.Utils.RandomFill(cookie, 0, cookie.Length);
			payload.Write(cookie, 0, cookie.Length);
			Packet.Write(payload, NameList(0));
			Packet.Write(payload, NameList(1));
			Packet.Write(payload, NameList(2));
			Packet.Write(payload, NameList(2));
			Packet.Write(payload, NameList(3));
			Packet.Write(payload, NameList(3));
			Packet.Write(payload, "none");
			Packet.Write(payload, "none");
			Packet.Write(payload, string.Empty);
			Packet.Write(payload, string.Empty);
			Packet.Write(payload, false);
			Packet.Write(payload, 0u);
			_clientKexInit = payload.ToArray();
			_writer.BeginKeyExchange(_clientKexInit);
		}

		/// <summary>
		/// The first of the client's algorithms that the server also names (section 7.1).
		/// </summary>
		private static string Choose(string[] client, string[] server, string what)
		{
			foreach (string name in client)
			{
				if (Array.IndexOf(server, name) >= 0)
					return name;
			}
			throw new SshException(DisconnectReason.KeyExchangeFailed, "No " + what + " algorithm is common to the client and the server.");
		}

		/// <summary>
		/// Runs a key exchange that the server's KEXINIT starts or answers: at the start of the
		/// session and whenever the server wants new keys.
		/// </summary>
		private void RunKeyExchange(byte[] serverKexInit)
		{
			_kexDeadline = Environment.TickCount + _timeout;
			if (_clientKexInit == null)
				SendKexInit();
			var client = new SshPacketParser(_clientKexInit, 17, _clientKexInit.Length - 17, Encoding.ASCII);
			var server = new SshPacketParser(serverKexInit, 17, serverKexInit.Length - 17, Encoding.ASCII);
			var chosen = new string[8];
			string[] what = { "key exchange", "host key", "encryption", "encryption", "MAC", "MAC", "compression", "compression" };
			bool guessedRight = true;
			for (int i = 0; i < chosen.Length; i++)
			{
				string[] ours = client.ReadNameList();
				string[] theirs = server.ReadNameList();
				chosen[i] = Choose(ours, theirs, what[i]);
				if (i < 2 && theirs.Length > 0 && theirs[0] != chosen[i])
					guessedRight = false;
			}
			server.ReadNameList();
			server.ReadNameList();
			// A server that guessed the algorithms wrong sends a first exchange packet to ignore
			// (section 7).
			if (server.ReadBoolean() && !guessedRight)
				ReceiveKexPacket();

			_hostKeyAlgorithm = chosen[1] == "ssh-rsa" ? SshHostKeyAlgorithm.Rsa : SshHostKeyAlgorithm.Dss;
			SshNegotiation negotiation;
			switch (chosen[0])
			{
				case "diffie-hellman-group1-sha1":
					negotiation = new DiffieHellmanNegotiation(DiffieHellmanNegotiation.Group2Prime, 2);
					break;
				case "diffie-hellman-group14-sha1":
					negotiation = new DiffieHellmanNegotiation(DiffieHellmanNegotiation.Group14Prime, 2);
					break;
				default:
					negotiation = new GroupExchangeNegotiation();
					break;
			}
			byte[] K, H, K_S, C_S;
			negotiation.Negotiate(this, Encoding.ASCII.GetBytes(_clientId), Encoding.ASCII.GetBytes(_serverId),
				_clientKexInit, serverKexInit, out K, out H, out K_S, out C_S);

			if (_sessionId == null)
			{
				_sessionId = H;
				_hostKey = K_S;
				_fingerprint = GetFingerprint(K_S);
				VerifyHostKey();
			}
			else if (Convert.ToBase64String(K_S) != Convert.ToBase64String(_hostKey))
			{
				throw new SshException(DisconnectReason.HostKeyNotVerifiable, "The server's host key changed during the session.");
			}
			_cipher = string.Join(", ", chosen[0], chosen[1], chosen[2], chosen[4]);

			// Keys from K and H (section 7.2): IVs "A" and "B", keys "C" and "D", MAC keys "E"
			// and "F", the first of each pair for client to server.
			int keyLength, blockSize;
			CipherSizes(chosen[2], out keyLength, out blockSize);
			ICryptoTransform encryptor = CreateCipher(chosen[2], DeriveKey(K, H, 'C', keyLength), DeriveKey(K, H, 'A', blockSize), true);
			HMAC macOut = CreateMac(chosen[4], K, H, 'E');
			_writer.EndKeyExchange(new[] { (byte)PckTransPacketType.SSH_MSG_NEWKEYS }, encryptor, macOut, blockSize);

			byte[] newKeys = ReceiveKexPacket();
			if (newKeys[0] != (byte)PckTransPacketType.SSH_MSG_NEWKEYS)
				throw new SshException(DisconnectReason.ProtocolError, "Expected NEWKEYS, got packet " + newKeys[0] + ".");
			CipherSizes(chosen[3], out keyLength, out _blockSize);
			_decryptor = CreateCipher(chosen[3], DeriveKey(K, H, 'D', keyLength), DeriveKey(K, H, 'B', _blockSize), false);
			_mac = CreateMac(chosen[5], K, H, 'F');
			_clientKexInit = null;
			_state = SshState.Ready;
		}

		/// <summary>
		/// Lets the application accept the host key; by default it is rejected.
		/// </summary>
		private void VerifyHostKey()
		{
			var e = new HostKeyVerifyingEventArgs(_fingerprint);
			HostKeyVerifyingEventHandler handler = HostKeyVerifying;
			if (handler != null)
				handler(this, e);
			if (!e.IsValid)
			{
				MemoryStreamEx payload = CreatePayload(PckTransPacketType.SSH_MSG_DISCONNECT);
				Packet.Write(payload, (uint)DisconnectReason.HostKeyNotVerifiable);
				Packet.Write(payload, "Host key rejected.");
				Packet.Write(payload, string.Empty);
				_writer.Write(payload.GetBuffer(), (int)payload.Length, true, _timeout);
				throw new SshException(DisconnectReason.HostKeyNotVerifiable, "The server's host key was rejected.");
			}
		}

		private static string GetFingerprint(byte[] hostKey)
		{
			using (MD5 md5 = MD5.Create())
			{
				return BitConverter.ToString(md5.ComputeHash(hostKey)).Replace('-', ':').ToLowerInvariant();
			}
		}

		/// <summary>
		/// HASH(K || H || letter || session_id), extended by HASH(K || H || key so far) until it
		/// is long enough (RFC 4253, section 7.2).
		/// </summary>
		private byte[] DeriveKey(byte[] K, byte[] H, char letter, int length)
		{
			var key = new MemoryStream();
			using (SHA1 sha1 = SHA1.Create())
			{
				var input = new MemoryStreamEx(Encoding.ASCII);
				Packet.Write(input, K, false);
				input.Write(H, 0, H.Length);
				input.WriteByte((byte)letter);
				input.Write(_sessionId, 0, _sessionId.Length);
				while (key.Length < length)
				{
					byte[] part = sha1.ComputeHash(input.GetBuffer(), 0, (int)input.Length);
					key.Write(part, 0, part.Length);
					input.SetLength(0);
					Packet.Write(input, K, false);
					input.Write(H, 0, H.Length);
					input.Write(key.GetBuffer(), 0, (int)key.Length);
				}
			}
			var result = new byte[length];
			Array.Copy(key.GetBuffer(), result, length);
			return result;
		}

		/// <summary>
		/// Key and block length in bytes: 3des-cbc, or aesNNN-ctr/cbc with an NNN-bit key.
		/// </summary>
		private static void CipherSizes(string name, out int keyLength, out int blockSize)
		{
			bool tripleDes = name.StartsWith("3des", StringComparison.Ordinal);
			keyLength = tripleDes ? 24 : int.Parse(name.Substring(3, 3), CultureInfo.InvariantCulture) / 8;
			blockSize = tripleDes ? 8 : 16;
		}

		private static ICryptoTransform CreateCipher(string name, byte[] key, byte[] iv, bool encrypt)
		{
			SymmetricAlgorithm cipher = name.StartsWith("3des", StringComparison.Ordinal) ? (SymmetricAlgorithm)TripleDES.Create() : Aes.Create();
			if (name.EndsWith("-ctr", StringComparison.Ordinal))
				return new CtrTransform(cipher, key, iv);
			cipher.Mode = CipherMode.CBC;
			cipher.Padding = PaddingMode.None;
			return encrypt ? cipher.CreateEncryptor(key, iv) : cipher.CreateDecryptor(key, iv);
		}

		private HMAC CreateMac(string name, byte[] K, byte[] H, char letter)
		{
			if (name == "hmac-md5")
				return new HMACMD5(DeriveKey(K, H, letter, 16));
			return new HMACSHA1(DeriveKey(K, H, letter, 20));
		}

		/// <summary>
		/// Sends a key-exchange packet, which passes while the other writers wait.
		/// </summary>
		internal void SendKexPacket(MemoryStreamEx payload)
		{
			_writer.Write(payload.GetBuffer(), (int)payload.Length, true, _timeout);
		}

		/// <summary>
		/// Reads the next key-exchange packet, skipping IGNORE and DEBUG; the reader of a key
		/// exchange is the thread that runs it.
		/// </summary>
		internal byte[] ReceiveKexPacket()
		{
			while (true)
			{
				byte[] payload = ReadPacket(_kexDeadline);
				if (payload == null)
					throw new SshClientException("Timeout exceeded during the key exchange.", SshExceptionStatus.Timeout);
				switch ((PckTransPacketType)payload[0])
				{
					case PckTransPacketType.SSH_MSG_IGNORE:
					case PckTransPacketType.SSH_MSG_DEBUG:
						continue;
					case PckTransPacketType.SSH_MSG_DISCONNECT:
						Dispatch(payload);
						break;
				}
				return payload;
			}
		}

		#endregion

		/// <summary>
		/// Makes ChannelSecureSocket tunnels through one session.
		/// </summary>
		private class SshSocketFactory : INetworkSocketFactory
		{
			private readonly SshCom _session;

			public SshSocketFactory(SshCom session)
			{
				_session = session;
			}

			public INetworkSocket CreateSocket()
			{
				return new ChannelSecureSocket(_session);
			}
		}
	}
}
