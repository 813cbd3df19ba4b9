namespace NorraTix.Net
{
	public partial class FtpWebRequest
	{
		/// <summary>
		/// The TLS settings handed to Ftp.Connect with <see cref="Security"/>.
		/// </summary>
		private SslOptions sslOptions;
	}
}
