/*
 * Why a transfer stops to ask for confirmation, from invalid names to missing or recursive links.
 */
namespace Quatezo.IO
{
	public enum TransferConfirmReason
	{
		InvalidDirectoryName,
		CannotCreateDirectory,
		DirectoryNotFound,
		InaccessibleDirectory,
		InvalidFileName,
		FileNotFound,
		FileTransferFailed,
		FileAlreadyExists,
		RecursiveSymlink,
		SymlinkDetected,
		CannotResolveSymlink,
		LinkNotFound,
		NotSupported
	}
}
