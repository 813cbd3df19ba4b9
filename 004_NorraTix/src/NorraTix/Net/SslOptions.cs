using System;
using System.Runtime.Serialization;
using NorraTix.Security;

// FTPS (TLS on the control and data connections) is written by its own issue. Until then these are
// the TLS types that the plain FTP path is compiled against: SslOptions holds its settings, while
// SslSocket has no implementation yet, so FtpConnection.SecureConnection and
// FtpDataStream.SecureDataConnection refuse with NotSupportedException.
namespace NorraTix.Net
{
	/// <summary>
	/// Whether and how a connection is secured: Clear (the same as None) is plain FTP, Explicit
	/// upgrades the control connection with AUTH, Implicit starts TLS before the greeting.
	/// </summary>
	public enum SecurityMode
	{
		None = 0,
		Clear = None,
		Explicit = 1,
		Implicit = 2
	}

	[Flags]
	internal enum SslOptionFlags
	{
		AllowNotDisposableData = 1,
		AllowTrustedData = 2
	}

	internal enum CertificateStatus
	{
		Unknown = 0,
		Accepted = 1,
		Rejected = 2
	}

	/// <summary>
	/// The TLS settings of one connection: the host name that the server certificate is checked
	/// against (HostName and the target host are the same value), the option flags and the
	/// certificate handlers.
	/// </summary>
	public class SslOptions
	{
		private string hostName;
		private SslOptionFlags flags;
		private CertificateStatus certificateStatus;
		private CertificateRequiredAdapter certificateRequiredHandler;
		private CertificateReceivedAdapter certificateReceivedHandler;

		public string HostName
		{
			get { return hostName; }
			set { hostName = value; }
		}

		internal SslOptions Clone()
		{
			return (SslOptions)MemberwiseClone();
		}

		internal string GetTargetHost()
		{
			return hostName;
		}

		internal void SetTargetHost(string value)
		{
			hostName = value;
		}

		internal SslOptionFlags GetFlags()
		{
			return flags;
		}

		internal void SetFlags(SslOptionFlags value)
		{
			flags = value;
		}

		internal CertificateStatus GetCertificateStatus()
		{
			return certificateStatus;
		}

		internal void SetCertificateRequiredHandler(CertificateRequiredAdapter handler)
		{
			certificateRequiredHandler = handler;
		}

		internal void SetCertificateReceivedHandler(CertificateReceivedAdapter handler)
		{
			certificateReceivedHandler = handler;
		}
	}

	/// <summary>
	/// A TLS connection over an INetworkSocket.
	/// </summary>
	internal abstract class SslSocket
	{
		public abstract SslOptions GetOptions();

		/// <summary>
		/// The negotiated TLS session, or null before the handshake.
		/// </summary>
		public abstract object GetSession();
	}

	/// <summary>
	/// Raised when a TLS handshake fails.
	/// </summary>
	[Serializable]
	public class SecureSocketException : ReceiveResult
	{
		public SecureSocketException(string message, Exception innerException) : base(message, FtpExceptionStatus.SocketError, innerException)
		{
		}

		protected SecureSocketException(SerializationInfo info, StreamingContext context) : base(info, context)
		{
		}
	}

	/// <summary>
	/// Raises an Ftp object's CertificateRequired event on behalf of a TLS connection.
	/// </summary>
	internal class CertificateRequiredAdapter
	{
		private readonly object sender;
		private readonly CertificateRequiredEventHandler handler;

		public CertificateRequiredAdapter(object sender, CertificateRequiredEventHandler handler)
		{
			this.sender = sender;
			this.handler = handler;
		}

		public void Raise(CertificateRequiredEventArgs e)
		{
			handler(sender, e);
		}
	}

	/// <summary>
	/// Raises an Ftp object's CertificateReceived event on behalf of a TLS connection.
	/// </summary>
	internal class CertificateReceivedAdapter
	{
		private readonly object sender;
		private readonly CertificateReceivedEventHandler handler;

		public CertificateReceivedAdapter(object sender, CertificateReceivedEventHandler handler)
		{
			this.sender = sender;
			this.handler = handler;
		}

		public void Raise(CertificateReceivedEventArgs e)
		{
			handler(sender, e);
		}
	}
}

namespace NorraTix.Security
{
	public delegate void CertificateReceivedEventHandler(object sender, CertificateReceivedEventArgs e);

	public delegate void CertificateRequiredEventHandler(object sender, CertificateRequiredEventArgs e);

	/// <summary>
	/// Data for the CertificateReceived event: a handler sets Accept to trust the server's
	/// certificate.
	/// </summary>
	public class CertificateReceivedEventArgs : EventArgs
	{
		private bool accept;

		public bool Accept
		{
			get { return accept; }
			set { accept = value; }
		}
	}

	/// <summary>
	/// Data for the CertificateRequired event, raised when the server asks for a client certificate.
	/// </summary>
	public class CertificateRequiredEventArgs : EventArgs
	{
	}
}
