namespace NorraTix.Net
{
	public partial class FtpWebRequest
	{
		/// <summary>
		/// The TLS settings handed to Ftp.Connect with <see cref="Security"/>.
		/// </summary>
		private SslOptions sslOptions;

		/// <summary>
		/// The Ftp object of one GetResponse or GetRequestStream call; its constructor holds the
		/// licence check.
		/// </summary>
		internal virtual Ftp CreateFtp()
		{
			return new Ftp();
		}
	}
}
