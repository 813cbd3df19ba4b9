/*
 * Declares handler signatures for progress, thread-completion and transfer-confirmation events,
 * and an event-argument type that carries no data.
 */
namespace Quatezo.IO
{
	using System;

	public delegate void FileSystemProgressEventHandler(object sender, FileSystemProgressEventArgs e);

	public delegate void ThreadCompletedEventHandler(object sender, ThreadCompletedEventArgs e);
	public delegate void ThreadsCompletedEventHandler(object sender, ThreadsCompletedEventArgs e);
	public delegate void TransferConfirmEventHandler(object sender, TransferConfirmEventArgs e);

	public class ThreadsCompletedEventArgs : EventArgs
	{
		/// <summary>
		/// Internal, so only this assembly can construct these arguments.
		/// </summary>
		internal ThreadsCompletedEventArgs()
		{
		}
	}
}
