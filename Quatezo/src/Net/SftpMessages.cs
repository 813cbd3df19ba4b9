namespace Quatezo.Net {
	/// <summary>
	/// Stores common error strings for the SFTP.
	/// </summary>
	internal static class SftpMessages {
		/// <summary>
		/// Error message for providing an path comprised entirely of illegal characters.
		/// </summary>
		public const string ArgumentIllegalPath = "Illegal characters in path.";

		/// <summary>
		/// Error message for providing an empty path.
		/// </summary>
		public const string ArgumentEmptyPath = "Path cannot be empty.";

		/// <summary>
		/// Error message for providing a null path.
		/// </summary>
		public const string ArgumentNullPath = "Path cannot be null.";

		/// <summary>
		/// Error message for an unknown SFTP failure.
		/// </summary>
		public const string UnknownError = "Unknown SFTP error.";
	}

}
