/*
 * Carries the server's password-change prompt and its language tag to a handler, which answers by
 * setting NewPassword; NewPassword stays null until then.
 */
using System;

namespace Quatezo.Net
{
	public class PasswordChangeRequestEventArgs : EventArgs
	{
		private string _message;
		private string _language;
		private string _newPassword;

		internal PasswordChangeRequestEventArgs(string message, string language)
		{
			this._message = message;
			this._language = language;
		}

		public string Message { get { return this._message; } }

		public string Language { get { return this._language; } }

		public string NewPassword
		{
			get { return this._newPassword; }
			set { this._newPassword = value; }
		}
	}
}
