using System;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Reflection;
using System.Security.Authentication;
using System.Threading;
using Quatezo.Net;

namespace NorraTix.Net
{
	/// <summary>
	/// A TLS connection over an INetworkSocket, as the client, done by the framework's SslStream.
	/// Received data is read ahead by one pending read, so that Poll tells whether decrypted data
	/// is waiting. Closing it sends the TLS close_notify; with AllowNotDisposableData the socket
	/// below stays open for plain data (CCC), else it is closed too.
	/// </summary>
	internal class SslSocket : INetworkSocket
	{
		private readonly INetworkSocket socket;
		private readonly SslOptions options;
		private readonly SocketStream inner;
		private readonly SslStream stream;
		// Decrypted data not yet taken by Receive: a TLS record holds up to 16384 bytes.
		private readonly byte[] received = new byte[16384];
		private int receivedOffset;
		private int receivedCount;
		private IAsyncResult pendingRead;
		// The server has ended the TLS session (close_notify or the end of the connection).
		private bool sessionEnded;
		// After the end of the session, data in clear text is read from the socket below.
		private bool plain;
		private bool closed;

		public SslSocket(INetworkSocket socket, SslOptions options)
		{
			this.socket = socket;
			this.options = options;
			inner = new SocketStream(socket);
			stream = new SslStream(inner, true,
				(sender, certificate, chain, errors) => options.CheckCertificate(certificate, errors),
				// Mono asks before every handshake, with the issuers that the server names when it
				// wants a client certificate and with none when it does not.
				(sender, targetHost, localCertificates, remoteCertificate, acceptableIssuers) => acceptableIssuers == null && remoteCertificate == null ? null : options.GetClientCertificate());
			// Mono's SslStream sends the TLS close_notify only when its settings ask for it (the
			// framework's own SslStream always does), and FTPS servers want it at the end of uploads.
			object settings = typeof(SslStream).GetField("settings", BindingFlags.NonPublic | BindingFlags.Instance)?.GetValue(stream);
			settings?.GetType().GetProperty("SendCloseNotify", BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance)?.SetValue(settings, true);
		}

		/// <summary>
		/// Runs the TLS handshake within the socket's timeout. A failure is a SecureSocketException
		/// that carries what the peer sent when it was not TLS.
		/// </summary>
		public void Authenticate()
		{
			IAsyncResult handshake = stream.BeginAuthenticateAsClient(options.GetTargetHost() ?? "", null, SslProtocols.Tls | SslProtocols.Tls11 | SslProtocols.Tls12, false, null, null);
			if (!handshake.AsyncWaitHandle.WaitOne(socket.Timeout))
			{
				inner.Release();
				throw new SecureSocketException("The TLS handshake has timed out.", new SocketException((int)SocketError.TimedOut));
			}
			try
			{
				stream.EndAuthenticateAsClient(handshake);
			}
			catch (Exception e) when (e is AuthenticationException || e is IOException)
			{
				byte[] first = inner.GetFirstReceived();
				// A TLS record starts with a content type from 20 to 23.
				if (first != null && (first[0] < 20 || first[0] > 23))
					throw new SecureSocketException(e.Message, e, first);
				throw new SecureSocketException(e.Message, e);
			}
		}

		public SslOptions GetOptions()
		{
			return options;
		}

		/// <summary>
		/// The negotiated TLS session (the authenticated SslStream), or null before the handshake.
		/// </summary>
		public object GetSession()
		{
			return stream.IsAuthenticated ? stream : null;
		}

		/// <summary>
		/// The connection below the TLS session.
		/// </summary>
		public INetworkSocket GetInnerSocket()
		{
			return socket;
		}

		/// <summary>
		/// Waits up to the given milliseconds for decrypted data or the end of the session; false
		/// when neither has come.
		/// </summary>
		private bool Fill(int milliseconds)
		{
			if (receivedCount > 0 || sessionEnded)
				return true;
			if (pendingRead == null)
				pendingRead = stream.BeginRead(received, 0, received.Length, null, null);
			if (!pendingRead.AsyncWaitHandle.WaitOne(milliseconds))
				return false;
			IAsyncResult read = pendingRead;
			pendingRead = null;
			receivedOffset = 0;
			try
			{
				receivedCount = stream.EndRead(read);
			}
			catch (IOException) when (inner.Ended)
			{
				// The server closed the connection without a close_notify.
				receivedCount = 0;
			}
			catch (IOException e)
			{
				throw new SecureSocketException(e.Message, e);
			}
			if (receivedCount == 0)
			{
				sessionEnded = true;
				plain = (options.GetFlags() & SslOptionFlags.AllowTrustedData) != 0;
			}
			return true;
		}

		public int Available
		{
			get
			{
				if (pendingRead != null && pendingRead.IsCompleted)
					Fill(0);
				return receivedCount > 0 || !plain ? receivedCount : socket.Available;
			}
		}

		public bool Connected
		{
			get { return !closed && socket.Connected; }
		}

		public INetworkSocketFactory Factory
		{
			get { return socket.Factory; }
		}

		public EndPoint LocalEndPoint
		{
			get { return socket.LocalEndPoint; }
		}

		public EndPoint RemoteEndPoint
		{
			get { return socket.RemoteEndPoint; }
		}

		public int Timeout
		{
			get { return socket.Timeout; }
			set { socket.Timeout = value; }
		}

		public int Receive(byte[] buffer, int offset, int count, SocketFlags socketFlags)
		{
			if (!Fill(socket.Timeout))
				throw new SocketException((int)SocketError.TimedOut);
			if (receivedCount == 0)
				return plain ? socket.Receive(buffer, offset, count, socketFlags) : 0;
			count = Math.Min(count, receivedCount);
			Array.Copy(received, receivedOffset, buffer, offset, count);
			receivedOffset += count;
			receivedCount -= count;
			return count;
		}

		public int Send(byte[] buffer, int offset, int count, SocketFlags socketFlags)
		{
			stream.Write(buffer, offset, count);
			return count;
		}

		public bool Poll(int microSeconds, SelectMode mode)
		{
			if (mode != SelectMode.SelectRead)
				return socket.Poll(microSeconds, mode);
			if (plain && receivedCount == 0)
				return socket.Poll(microSeconds, mode);
			return Fill(microSeconds < 0 ? -1 : microSeconds / 1000);
		}

		public IAsyncResult BeginReceive(byte[] buffer, int offset, int count, SocketFlags socketFlags, AsyncCallback callback, object state)
		{
			Func<byte[], int, int, SocketFlags, int> receive = Receive;
			return receive.BeginInvoke(buffer, offset, count, socketFlags, callback, state);
		}

		public int EndReceive(IAsyncResult asyncResult)
		{
			return ((Func<byte[], int, int, SocketFlags, int>)((System.Runtime.Remoting.Messaging.AsyncResult)asyncResult).AsyncDelegate).EndInvoke(asyncResult);
		}

		public IAsyncResult BeginSend(byte[] buffer, int offset, int count, SocketFlags socketFlags, AsyncCallback callback, object state)
		{
			Func<byte[], int, int, SocketFlags, int> send = Send;
			return send.BeginInvoke(buffer, offset, count, socketFlags, callback, state);
		}

		public int EndSend(IAsyncResult asyncResult)
		{
			return ((Func<byte[], int, int, SocketFlags, int>)((System.Runtime.Remoting.Messaging.AsyncResult)asyncResult).AsyncDelegate).EndInvoke(asyncResult);
		}

		public SocketState GetConnectionState()
		{
			if (closed || sessionEnded && !plain)
				return SocketState.Closed;
			return socket.GetConnectionState();
		}

		/// <summary>
		/// Sends close_notify, then shuts the socket below down.
		/// </summary>
		public void Shutdown(SocketShutdown how)
		{
			SendCloseNotify();
			socket.Shutdown(how);
		}

		private void SendCloseNotify()
		{
			try
			{
				stream.ShutdownAsync().Wait(socket.Timeout);
			}
			catch (Exception e) when (e is AggregateException || e is IOException || e is InvalidOperationException || e is ObjectDisposedException)
			{
				// The peer has gone already: there is nobody to tell.
			}
		}

		/// <summary>
		/// Ends the TLS session. When the socket below stays open (AllowNotDisposableData), the
		/// server's close_notify is awaited first, so that no TLS data is left for the plain
		/// connection; else the socket is closed.
		/// </summary>
		public void Close()
		{
			if (closed)
				return;
			closed = true;
			bool keep = (options.GetFlags() & SslOptionFlags.AllowNotDisposableData) != 0;
			if (keep)
			{
				int start = Environment.TickCount;
				while (!sessionEnded && Environment.TickCount - start < socket.Timeout)
				{
					receivedCount = 0;
					Fill(100);
				}
			}
			SendCloseNotify();
			inner.Release();
			if (!keep)
				socket.Close();
		}

		#region Not used on a TLS connection, which is opened on a connected socket

		public INetworkSocket Accept()
		{
			throw new NotSupportedException();
		}

		public IAsyncResult BeginAccept(AsyncCallback callback, object state)
		{
			throw new NotSupportedException();
		}

		public IAsyncResult BeginConnect(EndPoint remoteEP, AsyncCallback callback, object state)
		{
			throw new NotSupportedException();
		}

		public IAsyncResult BeginConnect(string serverName, int serverPort, AsyncCallback callback, object state)
		{
			throw new NotSupportedException();
		}

		public IAsyncResult BeginListen(INetworkSocket controlSocket, AsyncCallback callback, object state)
		{
			throw new NotSupportedException();
		}

		public void Connect(EndPoint remoteEP)
		{
			throw new NotSupportedException();
		}

		public void Connect(string serverName, int serverPort)
		{
			throw new NotSupportedException();
		}

		public INetworkSocket EndAccept(IAsyncResult asyncResult)
		{
			throw new NotSupportedException();
		}

		public void EndConnect(IAsyncResult asyncResult)
		{
			throw new NotSupportedException();
		}

		public EndPoint EndListen(IAsyncResult asyncResult)
		{
			throw new NotSupportedException();
		}

		public EndPoint Listen(INetworkSocket controlSocket)
		{
			throw new NotSupportedException();
		}

		#endregion

		/// <summary>
		/// The socket as the stream below SslStream. A read waits for data in short steps and
		/// stops, without taking any, once the TLS session has let the socket go, so that a read
		/// left pending by SslStream takes no plain data.
		/// </summary>
		private class SocketStream : Stream
		{
			private readonly INetworkSocket socket;
			private byte[] firstReceived;
			private volatile bool released;
			private volatile bool ended;

			public SocketStream(INetworkSocket socket)
			{
				this.socket = socket;
			}

			/// <summary>
			/// True once the peer has closed the connection.
			/// </summary>
			public bool Ended
			{
				get { return ended; }
			}

			/// <summary>
			/// The first bytes that the peer sent, or null.
			/// </summary>
			public byte[] GetFirstReceived()
			{
				return firstReceived;
			}

			public void Release()
			{
				released = true;
			}

			public override int Read(byte[] buffer, int offset, int count)
			{
				while (!released && !socket.Poll(100000, SelectMode.SelectRead))
				{
				}
				if (released)
					return 0;
				int read = socket.Receive(buffer, offset, count, SocketFlags.None);
				if (read == 0)
					ended = true;
				else if (firstReceived == null)
				{
					firstReceived = new byte[read];
					Array.Copy(buffer, offset, firstReceived, 0, read);
				}
				return read;
			}

			public override void Write(byte[] buffer, int offset, int count)
			{
				socket.Send(buffer, offset, count, SocketFlags.None);
			}

			public override bool CanRead
			{
				get { return true; }
			}

			public override bool CanSeek
			{
				get { return false; }
			}

			public override bool CanWrite
			{
				get { return true; }
			}

			public override long Length
			{
				get { throw new NotSupportedException(); }
			}

			public override long Position
			{
				get { throw new NotSupportedException(); }
				set { throw new NotSupportedException(); }
			}

			public override void Flush()
			{
			}

			public override long Seek(long offset, SeekOrigin origin)
			{
				throw new NotSupportedException();
			}

			public override void SetLength(long value)
			{
				throw new NotSupportedException();
			}
		}
	}
}
