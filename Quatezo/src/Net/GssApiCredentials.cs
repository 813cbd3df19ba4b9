namespace Quatezo.Net
{
	/// <summary>
	/// Who logs in with GSSAPI: a user name, and the password and domain to get the security
	/// package's credentials with (none of the three means the logged-on user's). TargetName is
	/// the server's host name, whose service principal is "host/TargetName".
	/// </summary>
	internal class GssApiCredentials
	{
		private readonly string _userName;
		private readonly string _password;
		private readonly string _domain;
		private string _targetName;

		public GssApiCredentials(string userName, string password, string domain)
		{
			_userName = userName;
			_password = password;
			_domain = domain;
		}

		public string UserName
		{
			get { return _userName; }
		}

		public string Password
		{
			get { return _password; }
		}

		public string Domain
		{
			get { return _domain; }
		}

		public string TargetName
		{
			get { return _targetName; }
			set { _targetName = value; }
		}

		public GssApiCredentials Clone()
		{
			return (GssApiCredentials)MemberwiseClone();
		}
	}
}
