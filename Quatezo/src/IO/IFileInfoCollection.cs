/*
 * A listing that also reports how many entries existed before filtering.
 */
using System.Collections;

namespace Quatezo.IO
{
	public interface IFileInfoCollection : ICollection
	{
		int UnfilteredCount { get; }
	}
}
