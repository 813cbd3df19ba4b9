/*
 * Carries the file system whose thread finished and the last exception it recorded. The
 * constructor is internal, so only the library creates these.
 */
using System;

namespace Quatezo.IO
{
	public class ThreadCompletedEventArgs : EventArgs
	{
		private readonly Exception _lastException;
		private readonly IFileSystem _fileSystem;
		internal ThreadCompletedEventArgs(IFileSystem fileSystem, Exception lastException)
		{
			_fileSystem = fileSystem;
			_lastException = lastException;
		}

		public IFileSystem FileSystem { get { return _fileSystem; } }
		public Exception LastException { get { return _lastException; } }
	}
}
