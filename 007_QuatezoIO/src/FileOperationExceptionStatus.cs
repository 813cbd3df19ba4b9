namespace Quatezo.IO
{
	/// <summary>
	/// Members take implicit values in declaration order. Adding new members at the end keeps the
	/// numbers of existing ones, which matters for serialized exceptions.
	/// </summary>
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
		FileOrDirectoryNotFound
	}
}
