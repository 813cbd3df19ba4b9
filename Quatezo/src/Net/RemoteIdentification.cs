using System;

namespace Quatezo.Net
{
	#region Ssh2IdentificationStringBuilder

	/// <summary>
	/// The identification strings of the version exchange (RFC 4253, section 4.2):
	/// "SSH-protoversion-softwareversion SP comments", sent without its CR LF into the exchange
	/// hash.
	/// </summary>
	internal static class Ssh2IdentificationStringBuilder
	{
		/// <summary>
		/// This client's identification.
		/// </summary>
		public static string Build()
		{
			Version version = typeof(Ssh2IdentificationStringBuilder).Assembly.GetName().Version;
			return "SSH-2.0-Quatezo_" + version.Major + "." + version.Minor;
		}

		/// <summary>
		/// Checks one line that the server sent before its identification. Lines other than
		/// "SSH-" ones are skipped, but an FTP greeting means the wrong kind of server.
		/// </summary>
		public static bool IsIdentification(string line)
		{
			if (line.StartsWith("SSH-", StringComparison.Ordinal))
			{
				// 1.99 is a server that speaks both versions (section 5.1).
				if (!line.StartsWith("SSH-2.0-", StringComparison.Ordinal) && !line.StartsWith("SSH-1.99-", StringComparison.Ordinal))
					throw new SshException(DisconnectReason.ProtocolVersionNotSupported, "The server does not speak SSH 2.0: " + line);
				return true;
			}
			if (line.StartsWith("220", StringComparison.Ordinal))
				throw new SshException(DisconnectReason.ProtocolVersionNotSupported, SshMessages.FtpNotSupported);
			return false;
		}
	}

	#endregion
}
