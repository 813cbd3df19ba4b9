/*
 * Enumerates failure kinds for FTP operations, covering connection, socket, protocol, response,
 * timeout and asynchronous-call errors.
 */
using System.Net.Sockets;

namespace NorraTix.Net {
	public enum FtpExceptionStatus {
		ConnectionFailed,
		ConnectionClosed,
		SocketError,
		UnknownHost,
		NotFinished,
		ProtocolError,
		ReceiveFailed,
		UnknownError,
		SendFailed,
		InvalidResponse,
		Timeout,
		AsyncCallError,
		OperationFailed
	}
}
