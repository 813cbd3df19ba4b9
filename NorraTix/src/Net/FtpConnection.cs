using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using Quatezo.Net;

namespace NorraTix.Net
{
	/// <summary>
	/// The control connection of an Ftp object: sends commands and reads the server's replies, one
	/// whole (possibly multi-line) reply at a time, without blocking when none has arrived yet.
	/// </summary>
	internal class FtpConnection : IDisposable
	{
		private readonly Ftp ftp;
		// The connection to the server; an SslSocket over it while the control connection is secured.
		private INetworkSocket socket;
		private readonly byte[] receiveBuffer = new byte[4096];
		// Bytes received that do not yet make up a whole reply.
		private readonly MemoryStream received = new MemoryStream();

		/// <summary>
		/// Connects to the server, or to the FTP proxy (SITE, USER, OPEN) that relays to it, through
		/// the given connection source, else through the Ftp object's proxy.
		/// </summary>
		public FtpConnection(Ftp ftp, INetworkSocketFactory proxyServer, string hostName, int port)
		{
			this.ftp = ftp;
			FtpProxy proxy = ftp.sessionProxy;
			socket = proxyServer != null ? proxyServer.CreateSocket() : proxy.CreateSocket(ftp.localPortRange);
			bool ftpProxy = proxyServer == null && (proxy.ProxyType == FtpProxyType.Site || proxy.ProxyType == FtpProxyType.User || proxy.ProxyType == FtpProxyType.Open);
			socket.Timeout = ftp.Timeout;
			socket.Connect(ftpProxy ? proxy.Server : hostName, ftpProxy ? proxy.Port : port);
		}

		public INetworkSocket GetSocket()
		{
			return socket;
		}

		public SslSocket GetSslSocket()
		{
			return socket as SslSocket;
		}

		public EndPoint GetLocalEndPoint()
		{
			return socket.LocalEndPoint;
		}

		public EndPoint GetRemoteEndPoint()
		{
			return socket.RemoteEndPoint;
		}

		public void SendData(byte[] data)
		{
			socket.Send(data, 0, data.Length, SocketFlags.None);
		}

		public void SendNoop()
		{
			SendData(ftp.GetEncoding().GetBytes("NOOP\r\n"));
		}

		/// <summary>
		/// Sends ABOR; the urgent form comes after the Telnet interrupt and synch signals (IAC IP,
		/// then IAC DM as urgent data).
		/// </summary>
		public void SendAbort(bool urgent)
		{
			if (urgent)
			{
				socket.Send(new byte[] { 0xFF, 0xF4, 0xFF }, 0, 3, SocketFlags.None);
				socket.Send(new byte[] { 0xF2 }, 0, 1, SocketFlags.OutOfBand);
			}
			SendData(ftp.GetEncoding().GetBytes("ABOR\r\n"));
		}

		/// <summary>
		/// True when a whole reply is waiting, or data arrives within the given microseconds.
		/// </summary>
		public bool HasPendingData(int microSeconds)
		{
			return TakeResponse(false) != null || socket.Poll(microSeconds, SelectMode.SelectRead);
		}

		/// <summary>
		/// The next whole reply, or null while it has not fully arrived.
		/// </summary>
		public FtpResponse ReadResponse()
		{
			FtpResponse response = TakeResponse(true);
			if (response != null || !socket.Poll(0, SelectMode.SelectRead))
				return response;
			int count = socket.Receive(receiveBuffer, 0, receiveBuffer.Length, SocketFlags.None);
			if (count == 0)
				throw new FtpException("The server has closed the connection.", FtpExceptionStatus.ConnectionClosed);
			received.Write(receiveBuffer, 0, count);
			return TakeResponse(true);
		}

		/// <summary>
		/// Reads and drops what has arrived: a reply nobody waits for any more.
		/// </summary>
		public void DrainInput()
		{
			ReadResponse();
		}

		/// <summary>
		/// Parses the first whole reply out of the received bytes: one line "123 text", or lines
		/// from "123-text" up to the line that starts with "123 ". With take set, the reply is
		/// removed from the buffer and traced.
		/// </summary>
		private FtpResponse TakeResponse(bool take)
		{
			byte[] data = received.GetBuffer();
			int length = (int)received.Length;
			Encoding encoding = ftp.GetEncoding();
			StringBuilder text = new StringBuilder();
			string code = null;
			int firstLineEnd = 0;
			int lastLineStart = 0;
			int start = 0;
			for (;;)
			{
				int end = Array.IndexOf(data, (byte)'\n', start, length - start);
				if (end < 0)
					return null;
				string line = encoding.GetString(data, start, end - start).TrimEnd('\r');
				start = end + 1;
				lastLineStart = text.Length;
				text.Append(line).Append("\r\n");
				if (code == null)
				{
					if (line.Length < 4)
						throw new FtpException(string.Format("Invalid FTP response ({0}).", line), FtpExceptionStatus.InvalidResponse);
					code = line.Substring(0, 3);
					firstLineEnd = line.Length;
					if (line[3] != '-')
						break;
				}
				else if (line.Length >= 4 && line[3] == ' ' && line.StartsWith(code))
					break;
			}
			string raw = text.ToString();
			FtpResponse response = new FtpResponse();
			response.Parse(raw, firstLineEnd);
			response.SetRaw(raw, lastLineStart);
			if (take)
			{
				Array.Copy(data, start, data, 0, length - start);
				received.SetLength(length - start);
				ftp.TraceResponse(raw.TrimEnd('\r', '\n'));
			}
			return response;
		}

		/// <summary>
		/// Secures the control connection with TLS: after AUTH, or first thing in implicit mode.
		/// </summary>
		public void SecureConnection(SslOptions options)
		{
			SslSocket secure = new SslSocket(socket, options);
			secure.Authenticate();
			socket = secure;
		}

		/// <summary>
		/// Ends TLS on the control connection after CCC; the commands go on in plain text.
		/// </summary>
		public void UnsecureConnection()
		{
			SslSocket secure = GetSslSocket();
			secure.Close();
			socket = secure.GetInnerSocket();
		}

		public void Dispose()
		{
			socket.Close();
		}
	}
}
