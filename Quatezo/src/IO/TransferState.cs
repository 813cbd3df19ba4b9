namespace Quatezo.IO
{
	/// <summary>
	/// Aliases share a value and cannot be told apart. For example, Uploading == Storing == 4, so a
	/// FileUploaded check also matches FileStored, and ToString may return either name.
	/// </summary>
	public enum TransferState
	{
		None = 0,
		BuildingDirectoryStructure = 1,
		DirectoryStructureBuilt = 2,
		StartUploadFile = 3,
		StartStoringFile = 3,
		Uploading = 4,
		Storing = 4,
		FileUploaded = 5,
		FileStored = 5,
		StartDownloadFile = 6,
		StartCopyingFile = 6,
		StartExtractingFile = 6,
		Downloading = 7,
		Extracting = 7,
		Copying = 7,
		FileDownloaded = 8,
		FileCopied = 8,
		FileExtracted = 8,
		DeletingFile = 9,
		DeletingDirectory = 10,
		Comparing = 12,
		StartComparingFile = 13,
		FileCompared = 14,
		StartMovingItem = 15,
		ItemMoved = 16,
		// The names other callers use: aliases of the state raised at the same step, and new
		// states where none fits (the engine raises none of the new ones).
		Unknown = None,
		StartingFile = StartUploadFile,
		StartUploadingFile = StartUploadFile,
		PreparingForUpload = StartUploadFile,
		Starting = StartUploadFile,
		SendingFile = Uploading,
		Transferring = Uploading,
		Transferred = FileUploaded,
		UploadedDirectory = FileUploaded,
		Prepare = StartDownloadFile,
		StartDownloadingFile = StartDownloadFile,
		ReceivingFile = Downloading,
		Download = Downloading,
		ReceivedFile = FileDownloaded,
		Finish = FileDownloaded,
		ReceivingAbortRequested = 17,
		FileIsNewerOrSameDateSize = 18,
		CreatingDirectory = 19,
		Cancelling = 20,
		Canceled = 21
	}
}
