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
		ResumeFileTransfer
	}
}
