namespace Quatezo.Net {
	/// <summary>
	/// Log Category.
	/// </summary>
	internal enum LogCategory {
		/// <summary>
		/// Information.
		/// </summary>
		[UltimateEntity]
		Info,
		/// <summary>
		/// Command.
		/// </summary>
		[UltimateEntity]
		Command,
		/// <summary>
		/// Response.
		/// </summary>
		[UltimateEntity]
		Response,
		// The names other callers use, as aliases.
		General = Info,
		Action = Info,
		SentData = Command,
		ReceivedData = Response
	}
}
