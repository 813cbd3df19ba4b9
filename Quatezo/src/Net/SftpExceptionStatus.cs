namespace Quatezo.Net {
	/// <summary>
	/// Enumerates status codes for SFTP errors.
	/// </summary>
	public enum SftpExceptionStatus {
		/// <summary>
		/// Failure categories reported for SFTP operations.
		/// </summary>
		ConnectionFailed,
		ConnectionClosed,
		SocketError,
		UnknownHost,
		ProtocolError,
		InvalidResponse,
		UnknownError,
		Timeout,
		AsyncCallError,
		OperationFailed,
		Unsupported,
		Disposed
	}
}
