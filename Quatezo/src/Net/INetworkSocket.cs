using System;
using System.Net;
using System.Net.Sockets;

namespace Quatezo.Net
{
	/// <summary>
	/// A connection that the SSH and SFTP code reads and writes: a plain TCP socket, a proxied one,
	/// or an SSH tunnel channel (ChannelSecureSocket). Receive and Send block up to Timeout
	/// milliseconds.
	/// </summary>
	public interface INetworkSocket
	{
		int Available { get; }
		bool Connected { get; }
		INetworkSocketFactory Factory { get; }
		EndPoint LocalEndPoint { get; }
		EndPoint RemoteEndPoint { get; }
		int Timeout { get; set; }

		INetworkSocket Accept();
		IAsyncResult BeginAccept(AsyncCallback callback, object state);
		IAsyncResult BeginConnect(EndPoint remoteEP, AsyncCallback callback, object state);
		IAsyncResult BeginConnect(string serverName, int serverPort, AsyncCallback callback, object state);
		IAsyncResult BeginListen(INetworkSocket controlSocket, AsyncCallback callback, object state);
		IAsyncResult BeginReceive(byte[] buffer, int offset, int count, SocketFlags socketFlags, AsyncCallback callback, object state);
		IAsyncResult BeginSend(byte[] buffer, int offset, int count, SocketFlags socketFlags, AsyncCallback callback, object state);
		void Close();
		void Connect(EndPoint remoteEP);
		void Connect(string serverName, int serverPort);
		INetworkSocket EndAccept(IAsyncResult asyncResult);
		void EndConnect(IAsyncResult asyncResult);
		EndPoint EndListen(IAsyncResult asyncResult);
		int EndReceive(IAsyncResult asyncResult);
		int EndSend(IAsyncResult asyncResult);

		/// <summary>
		/// Connected while the peer has not closed the connection.
		/// </summary>
		SocketState GetConnectionState();

		/// <summary>
		/// Starts listening for one incoming connection on the local address of controlSocket and
		/// returns the end point to give the peer; Accept takes the connection.
		/// </summary>
		EndPoint Listen(INetworkSocket controlSocket);
		bool Poll(int microSeconds, SelectMode mode);
		int Receive(byte[] buffer, int offset, int count, SocketFlags socketFlags);
		int Send(byte[] buffer, int offset, int count, SocketFlags socketFlags);
		void Shutdown(SocketShutdown how);
	}

	/// <summary>
	/// Makes the sockets of one kind of connection: direct, through a proxy, or through an SSH
	/// session.
	/// </summary>
	public interface INetworkSocketFactory
	{
		INetworkSocket CreateSocket();
	}

	public enum SocketState
	{
		Closed = 0,
		Connected,

		/// <summary>
		/// Open, or closed with received data still to be read.
		/// </summary>
		WaitingToSend
	}
}
