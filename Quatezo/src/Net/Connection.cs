using System.Net.Sockets;
using System.Threading;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

using Quatezo.Security;
using Quatezo.IO;
using Quatezo.Compression;
using Quatezo.Net;
using Quatezo.Security.Cryptography;

namespace Quatezo.Net
{
	#region Enumerations

	/// <summary>
	/// Values are not contiguous: 3 is unused, so do not rely on ordering arithmetic.
	/// </summary>
	enum SshState
	{
		/// <summary>
		/// No connecton. Initial state.
		/// </summary>
		None = 0,

		/// <summary>
		/// Connection attempt in progress.
		/// </summary>
		Connecting = 1,

		/// <summary>
		/// Key exchange in progress.
		/// </summary>
		KeyExchange = 2,

		/// <summary>
		/// Key exchange is done. Connection is up.
		/// </summary>
		Ready = 4,

		/// <summary>
		/// Connection has been terminated.
		/// </summary>
		Closed = 5
	}

	enum SshPasswordChangeResult
	{
		Success = 0,

		/// <summary>
		/// Password was changed, but user was not authenticated.
		/// </summary>
		ChangedButNotAuthenticated,

		Failure
	}

	enum SshGssApiMechanisms
	{
		/// <summary>
		/// Numeric values are not in declaration order. Kerberos is 2 and NTLM is 1.
		/// </summary>
		KerberosV5 = 2,
		Ntlm = 1
	}

	/// <summary>
	/// Public status carried by client-facing errors. Appending values keeps the existing numbers
	/// stable.
	/// </summary>
	public enum SshExceptionStatus
	{
		UnknownError = 0,
		ConnectFailure,
		ConnectionClosed,
		ProtocolError,
		UnexpectedMessage,
		Timeout,
		OperationFailed,
		PasswordChangeRequired
	}

	#endregion
}
