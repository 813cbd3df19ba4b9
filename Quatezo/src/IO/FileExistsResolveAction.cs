namespace Quatezo.IO
{
	/// <summary>
	/// Confirm is 0 and is the value of an unset field.
	/// </summary>
	public enum FileExistsResolveAction
	{
		Confirm,
		SkipAll,
		OverwriteAll,
		OverwriteOlderFiles,
		OverwriteFilesWithDifferentSizes,
		CustomCompare,
		ResumeFileTransfer,
		// The names other callers use.
		Overwrite = OverwriteAll,
		Replace = OverwriteAll,
		/// <summary>
		/// Ignores the existing file unless the TransferOptions Comparer finds it different.
		/// </summary>
		Ignore = CustomCompare
	}
}
