/*
 * The outcome a file comparer reports for a pair of entries.
 */
namespace Quatezo.IO
{
	public enum FileComparisonResult
	{
		Default,
		Equal,
		NotEqual,
		Resumable
	}
}
