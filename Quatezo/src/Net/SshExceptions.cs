using System;

namespace Quatezo.Net
{
	#region SshException

	/// <summary>
	/// An SSH failure: Reason is the disconnect reason (RFC 4253, section 11.1) and Remote tells
	/// whether the server sent it.
	/// </summary>
	internal class SshException : Exception
	{
		private readonly DisconnectReason _reason;
		private readonly bool _remote;

		public SshException(DisconnectReason reason, string message)
			: this(reason, false, message, null)
		{
		}

		public SshException(DisconnectReason reason, bool remote, string message, Exception innerException)
			: base(message, innerException)
		{
			_reason = reason;
			_remote = remote;
		}

		public DisconnectReason Reason
		{
			get { return _reason; }
		}

		public bool Remote
		{
			get { return _remote; }
		}
	}

	#endregion

	#region SshClientException

	/// <summary>
	/// A failure found on this side, with no disconnect reason of its own (Reason is Unknown):
	/// a timeout, a closed connection, a refused channel or request.
	/// </summary>
	internal class SshClientException : SshException
	{
		private readonly SshExceptionStatus _status;

		public SshClientException(string message, SshExceptionStatus status)
			: base(DisconnectReason.Unknown, false, message, null)
		{
			_status = status;
		}

		public SshExceptionStatus Status
		{
			get { return _status; }
		}
	}

	#endregion
}
