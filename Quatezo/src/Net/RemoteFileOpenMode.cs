using System;

namespace Quatezo.Net {
	/// <summary>
	/// Constants other than Read, Write specify what to do if file does or does not exist.
	/// </summary>
	[Flags]
	internal enum RemoteFileOpenMode {
		/// <summary>
		/// Read and Write select access; the other bits govern existence and content handling.
		/// </summary>
		None = 0,
		Read = 1,
		Write = 2,
		Append = 4,
		Create = 8,
		Truncate = 16,
		Exclusive = 32,
		Text = 64,
		Default = None,
	}
}
