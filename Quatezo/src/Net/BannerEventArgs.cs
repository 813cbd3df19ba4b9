/*
 * Carries a server banner's message text and language tag to BannerEventHandler subscribers;
 * because the constructor is internal, only the library creates one.
 */
using System;

namespace Quatezo.Net
{
	public class BannerEventArgs : EventArgs
	{
		private string _message;
		private string _language;

		internal BannerEventArgs(string message, string language)
		{
			this._message = message;
			this._language = language;
		}

		public string Message { get { return this._message; } }

		public string Language { get { return this._language; } }
	}
}
