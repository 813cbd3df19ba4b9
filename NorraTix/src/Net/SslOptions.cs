using System;
using System.Net.Security;
using System.Runtime.Serialization;
using System.Security.Cryptography.X509Certificates;
using NorraTix.Security;

// The TLS types of FTPS: the settings of one secured connection (SslOptions), the raising of the
// Ftp object's certificate events, and the failure of a handshake. SslSocket (SslSocket.cs) does
// the TLS itself over the framework's SslStream.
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

	/// <summary>
	/// How an SslSocket treats the end of its TLS session (CCC): AllowNotDisposableData keeps the
	/// connection below open when the TLS session is closed, for plain data to follow;
	/// AllowTrustedData reads what arrives in clear text after the server has ended the session.
	/// </summary>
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
	/// certificate handlers. The data connections of a session use the settings of its control
	/// connection, so they take the server certificate accepted there and the client certificate
	/// given there without asking again.
	/// </summary>
	public class SslOptions
	{
		private string hostName;
		private SslOptionFlags flags;
		private CertificateStatus certificateStatus;
		private CertificateRequiredAdapter certificateRequiredHandler;
		private CertificateReceivedAdapter certificateReceivedHandler;
		private X509Certificate acceptedCertificate;
		private X509Certificate clientCertificate;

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

		/// <summary>
		/// Whether the last server certificate checked with these options was accepted.
		/// </summary>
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

		/// <summary>
		/// Decides on the server's certificate: the one already accepted is taken again; another is
		/// accepted when the framework found no fault in it, unless the CertificateReceived handler
		/// decides otherwise.
		/// </summary>
		internal bool CheckCertificate(X509Certificate certificate, SslPolicyErrors errors)
		{
			// A copy: the framework's object does not outlive the handshake.
			if (certificate != null)
				certificate = new X509Certificate2(certificate.GetRawCertData());
			if (certificate != null && certificate.Equals(acceptedCertificate))
				return true;
			CertificateReceivedEventArgs e = new CertificateReceivedEventArgs(certificate, errors);
			if (certificateReceivedHandler != null)
				certificateReceivedHandler.Raise(e);
			certificateStatus = e.Accept ? CertificateStatus.Accepted : CertificateStatus.Rejected;
			if (e.Accept)
				acceptedCertificate = certificate;
			return e.Accept;
		}

		/// <summary>
		/// The client certificate for a server that asks for one: the CertificateRequired handler's
		/// answer, or null.
		/// </summary>
		internal X509Certificate GetClientCertificate()
		{
			if (clientCertificate == null && certificateRequiredHandler != null)
			{
				CertificateRequiredEventArgs e = new CertificateRequiredEventArgs();
				certificateRequiredHandler.Raise(e);
				clientCertificate = e.Certificate;
			}
			return clientCertificate;
		}
	}

	/// <summary>
	/// Raised when a TLS handshake fails. When the peer answered with something other than TLS,
	/// GetData gives its first bytes, such as the greeting of a plain FTP server.
	/// </summary>
	[Serializable]
	public class SecureSocketException : ReceiveResult
	{
		public SecureSocketException(string message, Exception innerException) : base(message, FtpExceptionStatus.SocketError, innerException)
		{
		}

		internal SecureSocketException(string message, Exception innerException, byte[] received) : base(message, FtpExceptionStatus.SocketError, innerException, received, 0, received.Length)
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
	/// Data for the CertificateReceived event: the server's certificate and what the framework's
	/// check found wrong with it. Accept starts true when nothing was; a handler sets it to trust
	/// the certificate or to refuse it, which ends the connection.
	/// </summary>
	public class CertificateReceivedEventArgs : EventArgs
	{
		private readonly X509Certificate certificate;
		private readonly SslPolicyErrors errors;
		private bool accept;

		public CertificateReceivedEventArgs(X509Certificate certificate, SslPolicyErrors errors)
		{
			this.certificate = certificate;
			this.errors = errors;
			accept = errors == SslPolicyErrors.None;
		}

		public X509Certificate Certificate
		{
			get { return certificate; }
		}

		public SslPolicyErrors Errors
		{
			get { return errors; }
		}

		public bool Accept
		{
			get { return accept; }
			set { accept = value; }
		}
	}

	/// <summary>
	/// Data for the CertificateRequired event, raised when the server asks for a client certificate:
	/// a handler sets Certificate (with its private key), or leaves it null to go without one.
	/// </summary>
	public class CertificateRequiredEventArgs : EventArgs
	{
		private X509Certificate certificate;

		public X509Certificate Certificate
		{
			get { return certificate; }
			set { certificate = value; }
		}
	}
}
