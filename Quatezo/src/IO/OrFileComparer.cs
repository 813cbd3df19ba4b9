namespace Quatezo.IO
{
	/// <summary>
	/// Reports Equal as soon as any inner comparer reports Equal, and skips the remaining
	/// comparers. With no comparers, or when every one answers Default, NotEqual or Resumable, the
	/// result is NotEqual.
	/// </summary>
	public class OrFileComparer : FileComparer
	{
		private readonly FileComparer[] _fs;
		public OrFileComparer(params FileComparer[] comparers) { _fs = comparers; }
		public override FileComparisonResult Compare(IFileInfo x, IFileInfo y)
		{
			foreach(FileComparer c in _fs)
				if(c.Compare(x, y) == FileComparisonResult.Equal)
					return FileComparisonResult.Equal;
			return FileComparisonResult.NotEqual;
		}
	}
}
