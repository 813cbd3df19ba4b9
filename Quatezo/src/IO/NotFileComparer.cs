/*
 * Inverts a comparer: only NotEqual becomes Equal, while Equal, Default and Resumable all become
 * NotEqual.
 */
namespace Quatezo.IO
{
	public class NotFileComparer : FileComparer
	{
		private readonly FileComparer _comparer;

		public NotFileComparer(FileComparer comparer) { _comparer = comparer; }

		public override FileComparisonResult Compare(IFileInfo x, IFileInfo y)
		{
			if(_comparer.Compare(x, y) == FileComparisonResult.NotEqual)
				return FileComparisonResult.Equal;
			return FileComparisonResult.NotEqual;
		}
	}
}
