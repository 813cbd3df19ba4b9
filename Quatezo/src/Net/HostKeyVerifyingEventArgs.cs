using System;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace Quatezo.Net
{
	public class HostKeyVerifyingEventArgs : EventArgs
	{
		private string _serverIdentification;

		/// <summary>
		/// Rejection is the default, so the key is refused unless a handler sets IsValid to true.
		/// </summary>
		internal bool _reject = true;

		/// <summary>
		/// serverIdentification is the MD5 fingerprint of the server's host key.
		/// </summary>
		internal HostKeyVerifyingEventArgs(string serverIdentification)
		{
			this._serverIdentification = serverIdentification;
		}

		public string ServerIdentification
		{
			get { return this._serverIdentification; }
		}

		/// <summary>
		/// Inverse view of _reject.
		/// </summary>
		public bool IsValid
		{
			get { return !this._reject; }
			set { this._reject = !value; }
		}

		/// <summary>
		/// The same as IsValid: true accepts the host key.
		/// </summary>
		public bool Accept
		{
			get { return IsValid; }
			set { IsValid = value; }
		}
	}
}
