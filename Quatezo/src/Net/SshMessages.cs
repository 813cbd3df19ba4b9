/*
 * Message texts for exceptions. The ones with {0} are format strings whose placeholder fills in a
 * method name.
 */
namespace Quatezo.Net
{
	internal static class SshMessages
	{
		public const string EndAlreadyCalled = "End{0} can only be called once.";
		
		/// <summary>
		/// Non-existant method {0}.
		/// </summary>
		public const string InvalidAsyncCall = "Non-existant method {0}.";

		public const string InvalidEndCall = "Inconsistent Begin{0} and End{0} methods. Methods' names or return values are different.";

		/// <summary>
		/// Ssh2IdentificationStringBuilder.IsIdentification throws this when a server line starts
		/// with "220", the greeting of an FTP server.
		/// </summary>
		public const string FtpNotSupported = "You have tried to connect to an FTP or FTP/SSL server which is not supported by the UltimateSftp component. Please use UltimateFtp component instead. It is available at http://www.component-vendor.example/component/ftp/";

		public const string NewPasswordCannotBeEmpty = "New password cannot be empty.";

		public const string PacketSendError = "Packet send error.";

		public const string SessionError = "Cannot perform requested operation in the currect session state.";
	}
}
