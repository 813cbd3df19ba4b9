namespace Quatezo.Net {
	/// <summary>
	/// Specifies SFTP transfer mode.
	/// </summary>
	public enum SftpTransferMode {
		/// <summary>
		/// Transfer in binary mode.
		/// </summary>
		Binary,

		/// <summary>
		/// Transfer in ASCII mode.
		/// </summary>
		Ascii
	}
}
