namespace Quatezo.Net {
	/// <summary>
	/// Specifies status codes in responses from remote SFTP server.
	/// </summary>
	/// <remarks>
	/// http://tools.ietf.org/wg/secsh/draft-ietf-secsh-filexfer/draft-ietf-secsh-filexfer-13.txt, 7. Responses from the Server to the Client
	/// </remarks>
	public enum SftpErrorCode {
		/// <summary>
		/// WrongMode is -1, outside the server's range, so it never collides with a received code.
		/// </summary>
		WrongMode = -1,
		Ok = 0,
		/// <summary>
		/// Codes 2 to 30 follow the server status numbering; 1 is not defined here.
		/// </summary>
		NoSuchFile = 2,
		PermissionDenied = 3,
		Failure = 4,
		BadMessage = 5,
		NoConnection = 6,
		ConnectionLost = 7,
		Unsupported = 8,
		InvalidHandle = 9,
		NoSuchPath = 10,
		FileAlreadyExists = 11,
		WriteProtect = 12,
		NoMedia = 13,
		NoSpaceOnFileSystem = 14,
		QuotaExceeded = 15,
		UnknowPrincipal = 16,
		LockConflict = 17,
		DirectoryNotEmpty = 18,
		NotADirectory = 19,
		InvalidFileName = 20,
		LinkLoop = 21,
		CannotDelete = 22,
		InvalidParameter = 23,
		FileIsADirectory = 24,
		ByteRangeLockConflict = 25,
		ByteRangeLockRefused = 26,
		DeletePending = 27,
		FileCorrupt = 28,
		OwnerInvalid = 29,
		GroupInvalid = 30,
		/// <summary>
		/// Values from 100 are raised locally rather than sent by a server.
		/// </summary>
		UnsupportedVersion = 100,
		InvalidPacket = 101,
		TunnelError = 102,
		ConnectionClosed = 103
	}
}
