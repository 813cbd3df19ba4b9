namespace Quatezo.Net {
	/// <summary>
	/// Enumerates status codes for SCP errors.
	/// </summary>
	public enum ScpExceptionStatus {
		/// <summary>
		/// Failure categories reported for SCP operations.
		/// </summary>
		ConnectionFailed,
		ConnectionClosed,
		SocketError,
		InvalidResponse,
		UnknownHost,
		ProtocolError,
		UnknownError,
		Timeout,
		AsyncCallError,
		OperationFailed
	}
}
