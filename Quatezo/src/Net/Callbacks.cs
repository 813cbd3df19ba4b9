/*
 * Declares the event-handler signatures for host-key checks, authentication banners and
 * password-change requests; each takes the sender and its matching EventArgs type.
 */
using System.Security.Cryptography;

using Quatezo.IO;
using Quatezo.Security.Cryptography;

namespace Quatezo.Net
{
	#region Event handlers

	public delegate void HostKeyVerifyingEventHandler(object sender, HostKeyVerifyingEventArgs e);
	
	public delegate void BannerEventHandler(object sender, BannerEventArgs e);

	public delegate void PasswordChangeRequestEventHandler(object sender, PasswordChangeRequestEventArgs e);

	#endregion
}
