/*
 * Sets file attributes on an item given either as an info object or as a path.
 */
namespace Quatezo.IO
{
	using System.IO;

	public interface IDiskCompatibleFileSystem
	{
		void SetFileAttributes(IFileInfo info, FileAttributes attributes);
		void SetFileAttributes(string file, FileAttributes attributes);
	}
}
