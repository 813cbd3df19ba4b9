/*
 * Holds the message texts for the library's exceptions as constants. Those containing {0} or {1}
 * are composite format strings for String.Format, as DiskFileSystem does when it fills
 * NotSupportedOperation with the name of the property whose setter it refuses.
 */
namespace Quatezo
{
	internal static class FileSystemMessages
	{
		public const string OperationWasCancelled = "The operation was cancelled.";
		public const string UnableToCreateDirectory = "Unable to create directory '{0}'.";
		public const string UnableToTransferFile = "Unable to transfer file '{0}'.";
		public const string FileAlreadyExists = "File '{0}' already exists.";
		public const string SymlinkDetected = "Link '{0}' found.";
		public const string RecursiveLinkDetected = "Recursive link or duplicate item '{0}' detected. This might be caused my an incorrect setting in the TransferOptions object, please make sure there is no duplicate item in the list of files to transfer and the buildTree parameter does cause any confliction.";
		public const string LinkNotFound = "Link '{0}' not found.";
		public const string ComparerNotSpecified = "CustomCompare mode selected but the custom Comparer is null reference.";
		public const string SyncComparerNotSpecified = "Comparer in SyncOptions is null reference.";
		public const string ArgumentIllegalPath = "Illegal characters in path.";
		public const string ArgumentEmptyPath = "Path cannot be empty.";
		public const string ArgumentNullPath = "Path cannot be null.";
		public const string AndSearchConditionRequiresTwoParameters = "An AndSearchCondition requires at least two conditions.";
		public const string FileMasksIsEmpty = "The fileMasks is an empty string, or contains only whitespace.";
		public const string FileMasksContainsPath = "The fileMasks contains a path.";
		public const string NotSupportedOperation = "The '{0}' operation is not supported.";
		/// <summary>
		/// Takes two arguments in order: the property name for {0} and the file path for {1}.
		/// Passing only one makes String.Format throw a FormatException.
		/// </summary>
		public const string FileNotAvailable = "This '{0}' property is not available for file '{1}' because it does not exist or inaccessible.";
		public const string AsyncCallError = "Asynchronous call exception.";
		/// <summary>
		/// The {0} placeholder directly follows "End", so callers pass the bare operation name;
		/// passing "Upload" yields "EndUpload can only be called once...".
		/// </summary>
		public const string EndAlreadyCalled = "End{0} can only be called once for each asynchronous operation.";
		public const string InvalidAsyncCall = "Unable to asynchronously call non-existant method {0}.";
		/// <summary>
		/// Uses {0} twice, after "End" and after "Begin", so one argument fills both method names.
		/// </summary>
		public const string InvalidEndCall = "The IAsyncResult object supplied to End{0} was not returned from the corresponding Begin{0} method on this class.";
		public const string FileOrDirectoryNotFound = "File or directory '{0}' not found";
	}
}
