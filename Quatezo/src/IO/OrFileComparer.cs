/*
 * Returns Equal as soon as any wrapped comparer does, skipping the rest. If none returns Equal,
 * including when the list is empty, the result is NotEqual.
 */
namespace Quatezo.IO
{
	public class OrFileComparer : FileComparer
	{
		private readonly FileComparer[] _comparers;
		public OrFileComparer(params FileComparer[] comparers) { _comparers = comparers; }
		public override FileComparisonResult Compare(IFileInfo x, IFileInfo y)
		{
			foreach(FileComparer comparer in _comparers)
				if(comparer.Compare(x, y) == FileComparisonResult.Equal)
					return FileComparisonResult.Equal;
			return FileComparisonResult.NotEqual;
		}
	}
}
