/*
 * Wraps a System.Net.Sockets TCP socket behind INetworkSocket. Connect opens the connection with a
 * timeout and stores the socket; Receive, Send and the Begin/End pairs then go straight to it. The
 * Begin/End forms of Connect and Listen run the blocking methods on a pool thread through delegate
 * BeginInvoke. Listen opens a separate listener socket for one inbound connection. EndAccept wraps
 * that connection in a new NetworkSocket and then closes the listener.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Runtime.Remoting.Messaging;

namespace Quatezo.Net
{
	/// <summary>
	/// A plain TCP connection, made by WebProxyEx when no proxy is used; ProxySocket builds on it.
	/// </summary>
	internal class NetworkSocket : INetworkSocket
	{
		private Socket _socket;
		private Socket _listener;
		/// <summary>
		/// Milliseconds. It limits the connect wait and, once a socket exists, becomes that
		/// socket's send and receive timeouts.
		/// </summary>
		private int _timeout = 60000;

		/// <summary>
		/// The local ports that Listen takes.
		/// </summary>
		internal DefaultSettings LocalPorts = DefaultSettings.Default;

		public NetworkSocket()
		{
		}

		private NetworkSocket(Socket connected)
		{
			_socket = connected;
			// Copies the current timeout, 60000 by default, onto the accepted socket's send and
			// receive timeouts.
			Timeout = _timeout;
		}

		/// <summary>
		/// The connected socket, or null before Connect.
		/// </summary>
		public Socket Socket
		{
			get { return _socket; }
		}

		public int Available
		{
			get { return _socket == null ? 0 : _socket.Available; }
		}

		public bool Connected
		{
			get { return _socket != null && _socket.Connected; }
		}

		public virtual INetworkSocketFactory Factory
		{
			get { return new WebProxyEx(); }
		}

		public EndPoint LocalEndPoint
		{
			get { return _socket == null ? null : _socket.LocalEndPoint; }
		}

		public EndPoint RemoteEndPoint
		{
			get { return _socket == null ? null : _socket.RemoteEndPoint; }
		}

		public int Timeout
		{
			get { return _timeout; }
			set
			{
				// Before Connect there is no socket, so the value is only stored; ConnectDirect
				// applies it when the socket is made.
				_timeout = value;
				if (_socket != null)
				{
					_socket.ReceiveTimeout = value;
					_socket.SendTimeout = value;
				}
			}
		}

		public virtual void Connect(EndPoint remoteEP)
		{
			ConnectDirect(remoteEP);
		}

		/// <summary>
		/// Opens the TCP connection itself, to the host or to a proxy server.
		/// </summary>
		protected void ConnectDirect(EndPoint remoteEP)
		{
			var socket = NewSocket(remoteEP.AddressFamily);
			try
			{
				IAsyncResult ar = socket.BeginConnect(remoteEP, null, null);
				// A wait longer than _timeout raises TimedOut. The catch then closes the socket,
				// which also abandons the pending connect attempt.
				if (!ar.AsyncWaitHandle.WaitOne(_timeout))
					throw new SocketException((int)SocketError.TimedOut);
				socket.EndConnect(ar);
			}
			catch
			{
				socket.Close();
				throw;
			}
			// Turns off Nagle's algorithm so short command packets go out at once.
			socket.NoDelay = true;
			_socket = socket;
			Timeout = _timeout;
		}

		protected virtual Socket NewSocket(AddressFamily family)
		{
			return new Socket(family, SocketType.Stream, ProtocolType.Tcp);
		}

		public virtual void Connect(string serverName, int serverPort)
		{
			IPAddress address;
			if (!IPAddress.TryParse(serverName, out address))
				address = Dns.GetHostAddresses(serverName)[0];
			// Goes through the virtual overload, so a subclass that overrides Connect(EndPoint)
			// also handles host names.
			Connect(new IPEndPoint(address, serverPort));
		}

		public virtual IAsyncResult BeginConnect(EndPoint remoteEP, AsyncCallback callback, object state)
		{
			Action<EndPoint> connect = Connect;
			return connect.BeginInvoke(remoteEP, callback, state);
		}

		public virtual IAsyncResult BeginConnect(string serverName, int serverPort, AsyncCallback callback, object state)
		{
			Action<string, int> connect = Connect;
			return connect.BeginInvoke(serverName, serverPort, callback, state);
		}

		public virtual void EndConnect(IAsyncResult asyncResult)
		{
			// The delegate held by the AsyncResult shows which BeginConnect overload started the
			// call, so the matching EndInvoke is used. An IAsyncResult from anywhere else fails
			// the cast.
			var call = ((AsyncResult)asyncResult).AsyncDelegate;
			var byEndPoint = call as Action<EndPoint>;
			if (byEndPoint != null)
				byEndPoint.EndInvoke(asyncResult);
			else
				((Action<string, int>)call).EndInvoke(asyncResult);
		}

		public virtual EndPoint Listen(INetworkSocket controlSocket)
		{
			// The listener binds to the same local address that the control connection uses, on
			// the first free port of LocalPorts.
			var local = (IPEndPoint)controlSocket.LocalEndPoint;
			_listener = new Socket(local.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
			LocalPorts.Bind(_listener, local.Address);
			// A backlog of one, because each Listen serves a single data connection.
			_listener.Listen(1);
			return _listener.LocalEndPoint;
		}

		public IAsyncResult BeginListen(INetworkSocket controlSocket, AsyncCallback callback, object state)
		{
			Func<INetworkSocket, EndPoint> listen = Listen;
			return listen.BeginInvoke(controlSocket, callback, state);
		}

		public EndPoint EndListen(IAsyncResult asyncResult)
		{
			return ((Func<INetworkSocket, EndPoint>)((AsyncResult)asyncResult).AsyncDelegate).EndInvoke(asyncResult);
		}

		public virtual INetworkSocket Accept()
		{
			return EndAccept(BeginAccept(null, null));
		}

		public virtual IAsyncResult BeginAccept(AsyncCallback callback, object state)
		{
			return _listener.BeginAccept(callback, state);
		}

		public virtual INetworkSocket EndAccept(IAsyncResult asyncResult)
		{
			var accepted = new NetworkSocket(_listener.EndAccept(asyncResult));
			// The listener closes after the first accept, so each further connection needs a new
			// Listen.
			_listener.Close();
			_listener = null;
			return accepted;
		}

		public IAsyncResult BeginReceive(byte[] buffer, int offset, int count, SocketFlags socketFlags, AsyncCallback callback, object state)
		{
			return _socket.BeginReceive(buffer, offset, count, socketFlags, callback, state);
		}

		public int EndReceive(IAsyncResult asyncResult)
		{
			return _socket.EndReceive(asyncResult);
		}

		public IAsyncResult BeginSend(byte[] buffer, int offset, int count, SocketFlags socketFlags, AsyncCallback callback, object state)
		{
			return _socket.BeginSend(buffer, offset, count, socketFlags, callback, state);
		}

		public int EndSend(IAsyncResult asyncResult)
		{
			return _socket.EndSend(asyncResult);
		}

		public int Receive(byte[] buffer, int offset, int count, SocketFlags socketFlags)
		{
			return _socket.Receive(buffer, offset, count, socketFlags);
		}

		/// <summary>
		/// Sends the whole buffer.
		/// </summary>
		public int Send(byte[] buffer, int offset, int count, SocketFlags socketFlags)
		{
			int sent = 0;
			// Socket.Send may send fewer bytes than asked. The loop sends the rest until count is
			// reached, so the result equals count.
			while (sent < count)
				sent += _socket.Send(buffer, offset + sent, count - sent, socketFlags);
			return sent;
		}

		public bool Poll(int microSeconds, SelectMode mode)
		{
			return _socket.Poll(microSeconds, mode);
		}

		/// <summary>
		/// A readable socket with nothing to read has been closed by the peer.
		/// </summary>
		public SocketState GetConnectionState()
		{
			if (_socket == null || !_socket.Connected)
				return SocketState.Closed;
			try
			{
				// Poll reports the socket readable both when data is waiting and when the peer has
				// closed. Readable with Available at 0 therefore means closed.
				if (_socket.Poll(0, SelectMode.SelectRead) && _socket.Available == 0)
					return SocketState.Closed;
			}
			catch (SocketException)
			{
				return SocketState.Closed;
			}
			catch (ObjectDisposedException)
			{
				return SocketState.Closed;
			}
			return SocketState.Connected;
		}

		public void Shutdown(SocketShutdown how)
		{
			if (_socket != null)
				_socket.Shutdown(how);
		}

		public void Close()
		{
			if (_socket != null)
				_socket.Close();
			if (_listener != null)
				_listener.Close();
		}
	}
}
