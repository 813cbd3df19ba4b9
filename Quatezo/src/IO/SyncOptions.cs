/*
 * Settings for synchronising folders: a comparer, a search condition and two switches. By default,
 * file times are synced, subfolders are included, names are compared with
 * FileSystem.FileNameComparer, and every entry is matched by "*.*".
 */
using Quatezo;

namespace Quatezo.IO
{
	public class SyncOptions
	{
		private bool _syncFileDateTime = true;
		/// <summary>
		/// Internal only; no property here exposes it.
		/// </summary>
		internal bool _setRemoteDateTime = true;
		private bool _recursive = true;
		private FileComparer _fileComparisonMethod = FileSystem.FileNameComparer;
		private SearchCondition _searchConditions = new NameSearchCondition("*.*");

		public FileComparer Comparer
		{
			get { return _fileComparisonMethod; }
			set { _fileComparisonMethod = value; }
		}

		public bool SyncFileDateTime
		{
			get { return _syncFileDateTime; }
			set { _syncFileDateTime = value; }
		}

		public bool Recursive
		{
			get { return _recursive; }
			set { _recursive = value; }
		}

		public SearchCondition SearchConditions
		{
			get { return _searchConditions; }
			set { _searchConditions = value; }
		}
	}
}
