/*
 * Delegate type for handlers of SFTP listing events.
 */
namespace Quatezo.Net {
	public delegate void SftpListingEventHandler(object sender, SftpListingEventArgs e);
}
