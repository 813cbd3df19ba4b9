/*
 * Actions a confirmation may offer. Each is its own bit, so several can be combined with |.
 */
using System;
namespace Quatezo.IO
{
	[Flags]
	public enum TransferConfirmNextActions
	{
		FollowLink = 1,
		Overwrite = 1 << 1,
		CheckAndOverwriteFilesWithDifferentSizes = 1 << 2,
		CheckAndOverwriteOlderFiles = 1 << 3,
		Rename = 1 << 4,
		Retry = 1 << 5,
		Skip = 1 << 6,
		Cancel = 1 << 7,
		ResumeFileTransfer = 1 << 8
	}
}
