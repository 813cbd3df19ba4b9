namespace Quatezo.IO
{
    /// <summary>
    /// Statistics.
    /// </summary>
    public class FileSystemTransferStatistics
    {
        /// <summary>
        /// Total size of files to transfer.
        /// </summary>
        public long TotalSize { get { return this._totalSize; } }

        /// <summary>
        /// Count of files to transfer.
        /// </summary>
        public int TotalFiles { get { return this._totalFiles; } }

        /// <summary>
        /// Totaly files transferred.
        /// </summary>
        public int FilesTransferred { get { return this._filesTransferred; } }

        /// <summary>
        /// total bytes transferred for all files (totaly + current).
        /// </summary>
        public long BytesTransferred { get { return this._totalBytesTransferred; } }
        /// <summary>
        /// Files skipped.
        /// </summary>
        public int FilesSkipped { get { return _filesSkipped; } }
        /// <summary>
        /// Total bytes skipped.
        /// </summary>
        public long BytesSkipped { get { return this._totalBytesSkipped; } }

        /// <summary>
        /// elapsed milliseconds.
        /// </summary>
        public int ElapsedTime { get { return this._transferTime; } }

        /// <summary>
        /// Avarage bytes per second rate.
        /// </summary>
        public int BytesPerSecond
        {
            get
            {
                return _lastTransferBytesPerSecond;
            }
        }


        /// <summary>
        /// Filled by the transfer code in this assembly and copied into FileSystemProgressEventArgs
        /// while a transfer runs. The public properties only read them.
        /// </summary>
        internal long _totalSize;
        internal int _totalFiles;
        internal int _filesTransferred;
        internal int _filesSkipped;
        internal long _totalBytesSkipped;
        internal long _totalBytesTransferred;
        /// <summary>
        /// Elapsed time in milliseconds, read by ElapsedTime.
        /// </summary>
        internal int _transferTime;

        /// <summary>
        /// Exposed as BytesPerSecond. It is held as an int, unlike the long byte counters.
        /// </summary>
        internal int _lastTransferBytesPerSecond;
    }
}
