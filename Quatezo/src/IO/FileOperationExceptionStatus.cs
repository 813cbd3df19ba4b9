/*
 * Reasons carried by FileOperationException.Status. Aliases share their target's value, so
 * InvalidOperation compares equal to NotSupported, and ToString may print either name.
 */
namespace Quatezo.IO
{
	public enum FileOperationExceptionStatus
	{
		UnknownError,
		OperationCancelled,
		BothSourceAndDestinationDoNotSupportDataTransfer,
		InvalidOperation,
		AsyncCallError,
		FileAlreadyExists,
		LinkNotFound,
		CannotCreateDirectory,
		OperationFailed,
		LinkDetected,
		RecursiveLinkDetected,
		TransferFailed,
		FileOrDirectoryNotFound,
		// The names other callers use, as aliases.
		OperationNotSupported = InvalidOperation,
		NotSupported = InvalidOperation,
		UnsupportedOperation = InvalidOperation,
		MethodNotImplemented = InvalidOperation,
		OperationAborted = OperationCancelled,
		Aborted = OperationCancelled,
		Cancelled = OperationCancelled
	}
}
