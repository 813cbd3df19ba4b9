/*
 * Declares the handler signature for events that carry FtpListingEventArgs.
 */
namespace NorraTix.Net {
	public delegate void FtpListingEventHandler(object sender, FtpListingEventArgs e);
}
