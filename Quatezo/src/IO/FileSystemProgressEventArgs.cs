/*
 * Carries a snapshot of one transfer progress step: per-file byte counts, offsets, streams and
 * paths given at construction, plus batch totals copied from a file system's last transfer
 * statistics. The transfer rate is computed lazily on the first read of BytesPerSecond. It uses
 * the per-transfer history that the file system keeps under the user object key, and the new rate
 * is written back to that history. RemainingTime and TotalRemainingTime read the cached rate, so
 * they depend on BytesPerSecond having been read first. The paths, Skip and ComparisonResult stay
 * writable after the object is created.
 */
using System;
using Quatezo;
using System.IO;

namespace Quatezo.IO
{
    /// <summary>
    /// Provides data for transfer progress events.
    /// </summary>
    [Serializable]
    public class FileSystemProgressEventArgs : EventArgs
    {
        #region implementation

        internal FileSystemProgressEventArgs(object id, TransferState state, long bytesTransferred, int bytesSinceLastEvent, FileSystem sourceFileSystem, string sourcePath, IFileInfo sourceFileInfo, FileSystem destinationFileSystem, string destinationPath, IFileInfo destinationFileInfo, Stream sourceStream, long sourceOffset, long destinationOffset, long length, Stream outputStream)
        {
            this._id = id;
            this._state = state;
            this._bytesTransferred = bytesTransferred;
            this._bytesSinceLastEvent = bytesSinceLastEvent;
            // -1 marks the rate as not yet computed; BytesPerSecond replaces it on its first read.
            this._bytesPerSecond = -1;
            this._sourceSystem = sourceFileSystem;
            this._destinationSystem = destinationFileSystem;
            this._destPath = destinationPath;
            this._destFileInfo = destinationFileInfo;
            this._sourcePath = sourcePath;
            this._sourceFileInfo = sourceFileInfo;
            this._sourceStream = sourceStream;
            this._sourceOffset = sourceOffset;
            this._destOffset = destinationOffset;
            this._length = length;
            this._outputStream = outputStream;

            // Totals come from the source file system when one is given, otherwise from the
            // destination file system. They are copied only while that system reports being in a
            // loop or has a positive thread id; otherwise they stay zero.
            if (sourceFileSystem != null)
            {
                if (sourceFileSystem.IsInLoop() || sourceFileSystem.ThreadId > 0)
                {
                    this._totalSize = sourceFileSystem.LastTransferStatistics._totalSize;
                    this._totalBytesTransferred = sourceFileSystem.LastTransferStatistics._totalBytesTransferred;
                    this._totalBytesSkipped = sourceFileSystem.LastTransferStatistics._totalBytesSkipped;
                    this._totalFiles = sourceFileSystem.LastTransferStatistics._totalFiles;
                    this._filesTransferred = sourceFileSystem.LastTransferStatistics._filesTransferred;
                    this._filesSkipped = sourceFileSystem.LastTransferStatistics._filesSkipped;
                }
            }
            else
            {
                if (destinationFileSystem.IsInLoop() || destinationFileSystem.ThreadId > 0)
                {
                    this._totalSize = destinationFileSystem.LastTransferStatistics._totalSize;
                    this._totalBytesTransferred = destinationFileSystem.LastTransferStatistics._totalBytesTransferred;
                    this._totalBytesSkipped = destinationFileSystem.LastTransferStatistics._totalBytesSkipped;
                    this._totalFiles = destinationFileSystem.LastTransferStatistics._totalFiles;
                    this._filesTransferred = destinationFileSystem.LastTransferStatistics._filesTransferred;
                    this._filesSkipped = destinationFileSystem.LastTransferStatistics._filesSkipped;
                }
            }
        }


        /// <summary>
        /// Not readonly and internal, so code in the assembly can adjust the per-event byte count
        /// after construction.
        /// </summary>
        internal int _bytesSinceLastEvent;

        readonly long _bytesTransferred;

        readonly FileSystem _sourceSystem;
        readonly FileSystem _destinationSystem;
        readonly object _id;
        readonly long _length;
        readonly long _destOffset;
        readonly Stream _outputStream;
        readonly long _sourceOffset;
        /// <summary>
        /// Path fields are mutable because the SourcePath and DestinationPath setters can replace
        /// them.
        /// </summary>
        string _destPath;
        readonly IFileInfo _destFileInfo;
        string _sourcePath;
        readonly IFileInfo _sourceFileInfo;
        readonly Stream _sourceStream;
        readonly TransferState _state;
        long _bytesPerSecond;
        readonly long _totalSize;
        readonly long _totalBytesTransferred;
        readonly long _totalBytesSkipped;
        readonly int _totalFiles;
        readonly int _filesTransferred;
        readonly int _filesSkipped;
        bool _skip;
        FileComparisonResult _comparisonResult;
        /// <summary>
        /// Set by the path setters even when the assigned value equals the old one.
        /// </summary>
        bool _sourcePathChanged = false;
        bool _destPathChanged = false;
        #endregion

        #region interface

        public FileComparisonResult ComparisonResult
        {
            get
            {
                return _comparisonResult;
            }
            set
            {
                _comparisonResult = value;
            }
        }

        public TimeSpan RemainingTime
        {
            get
            {
                // Reads the cached rate field directly, not the BytesPerSecond property, so while
                // the field is still -1 (or zero) the estimate is zero.
                long remaining = this._bytesPerSecond;
                if (remaining <= 0L)
                {
                    remaining = 0L;
                }
                else
                {
                    // Bytes left in the current file, times 1000, divided by bytes per second
                    // gives milliseconds; e.g. length 10,000,000 with 4,000,000 transferred at
                    // 1,000,000 B/s gives 6000 ms.
                    remaining = (this._length - this._bytesTransferred) * 1000L / remaining;
                }
                return new TimeSpan(0, 0, 0, 0, (int)remaining);
            }
        }

        public TimeSpan TotalRemainingTime
        {
            get
            {
                long remaining = this._bytesPerSecond;
                if (remaining <= 0L)
                {
                    remaining = 0L;
                }
                else
                {
                    // Same calculation over the whole batch, using the current file's rate;
                    // _totalBytesTransferred holds only earlier files, e.g. 50,000,000 total,
                    // 20,000,000 done, 3,000,000 B/s gives 10,000 ms.
                    remaining = (this._totalSize - this._totalBytesTransferred) * 1000L / remaining;
                }

                return new TimeSpan(0, 0, 0, 0, (int)remaining);
            }
        }
        /// <summary>
        /// transfer speed.
        /// </summary>
        public long BytesPerSecond
        {
            get
            {
                // Computed at most once per instance; later reads return the stored value.
                if (this._bytesPerSecond == -1L)
                {
                    // Only these three states measure a rate; any other state yields zero.
                    if ((this._state == TransferState.Uploading) || (this._state == TransferState.Downloading) || (this._state == TransferState.Comparing))
                    {
                        int lastTick;
                        long lastBytesPerSecond;
                        long lastBytesTransferred;
                        int tickCount = Environment.TickCount;
                        if (this._sourceSystem != null)
                        {
                            // Fetches the last tick, rate and byte count stored for this
                            // transfer's user object.
                            this._sourceSystem.GetProgressInfo(this._id, out lastTick, out lastBytesPerSecond, out lastBytesTransferred);
                        }
                        else
                        {
                            this._destinationSystem.GetProgressInfo(this._id, out lastTick, out lastBytesPerSecond, out lastBytesTransferred);
                        }
                        int elapsed = tickCount - lastTick;
                        // The positive check keeps the division below from dividing by zero. Below
                        // the update interval the previous rate is reused, so a new rate is
                        // calculated only after at least that many milliseconds.
                        if ((elapsed > 0) && (elapsed >= FileSystem.BytesPerSecondUpdateInterval))
                        {
                            long bytesDelta = this._bytesTransferred - lastBytesTransferred;
                            // Bytes since the stored sample, scaled to a per-second figure; e.g.
                            // 50,000 bytes over 500 ms gives 100,000 B/s.
                            long currentRate = (bytesDelta * 1000L) / elapsed;
                            if (lastBytesPerSecond == 0L)
                            {
                                this._bytesPerSecond = currentRate;
                            }
                            else
                            {
                                // Blends six parts of the previous rate with four parts of the new
                                // one, then scales the sum by the hexadecimal constant over 1000.
                                // With no previous rate (zero), the raw rate is used unchanged.
                                this._bytesPerSecond = (((lastBytesPerSecond * 6L) + (currentRate * 4L)) * 0x66L) / 1000L;
                            }
                            // The new sample is stored on every non-null side, so both file
                            // systems keep the same history for this user object.
                            if (this._sourceSystem != null)
                            {
                                this._sourceSystem.SetProgressInfo(this._id, tickCount, this._bytesPerSecond, this._bytesTransferred);
                            }
                            if (this._destinationSystem != null)
                            {
                                this._destinationSystem.SetProgressInfo(this._id, tickCount, this._bytesPerSecond, this._bytesTransferred);
                            }
                        }
                        else
                        {
                            this._bytesPerSecond = lastBytesPerSecond;
                        }
                    }
                    else
                    {
                        this._bytesPerSecond = 0L;
                    }
                }
                return this._bytesPerSecond;
            }
        }

        /// <summary>
        /// Transferred bytes since last progress event.
        /// </summary>
        public long LastBytesTransferred
        {
            get
            {
                return this._bytesSinceLastEvent;
            }
        }

        /// <summary>
        /// Current file transferred bytes.
        /// </summary>
        public long BytesTransferred
        {
            get
            {
                return this._bytesTransferred;
            }
        }

        /// <summary>
        /// User object to identify transfer.
        /// </summary>
        public object UserObject
        {
            get
            {
                return this._id;
            }
        }
        /// <summary>
        /// Current transfer state.
        /// </summary>
        public TransferState State
        {
            get
            {
                return this._state;
            }
        }

        public FileSystem SourceFileSystem
        {
            get
            {
                return this._sourceSystem;
            }
        }

        public FileSystem DestinationFileSystem
        {
            get
            {
                return this._destinationSystem;
            }
        }

        public string DestinationPath
        {
            get
            {
                return this._destPath;
            }
            // Assigning a path also raises the matching changed flag that SourcePathChanged or
            // DestinationPathChanged reports.
            set
            {
                this._destPath = value;
                this._destPathChanged = true;
            }
        }

        public IFileInfo DestinationFileInfo
        {
            get
            {
                return this._destFileInfo;
            }
        }

        public string SourcePath
        {
            get
            {
                return this._sourcePath;
            }
            set
            {
                this._sourcePath = value;
                this._sourcePathChanged = true;
            }
        }
        public IFileInfo SourceFileInfo
        {
            get
            {
                return this._sourceFileInfo;
            }
        }

        public bool SourcePathChanged
        {
            get { return _sourcePathChanged; }
        }
        public bool DestinationPathChanged
        {
            get { return _destPathChanged; }
        }

        /// <summary>
        /// Where transfer of source stream is started.
        /// </summary>
        public long SourceOffset
        {
            get
            {
                return this._sourceOffset;
            }
        }
        /// <summary>
        /// Where transfer of destination stream started.
        /// </summary>
        public long DestinationOffset
        {
            get
            {
                return this._destOffset;
            }
        }
        /// <summary>
        /// True to skip file.
        /// </summary>
        public bool Skip
        {
            get
            {
                return this._skip;
            }
            set
            {
                this._skip = value;
            }
        }

        /// <summary>
        /// Source stream being transferred.
        /// </summary>
        public Stream SourceStream
        {
            get
            {
                return this._sourceStream;
            }
        }

        /// <summary>
        /// Current transferred stream bytes.
        /// </summary>
        public long Length
        {
            get
            {
                return this._length;
            }
        }
        /// <summary>
        /// Destination stream being written.
        /// </summary>
        public Stream OutputStream
        {
            get
            {
                return this._outputStream;
            }
        }

        /// <summary>
        /// Total size of files to transfer.
        /// </summary>
        public long TotalSize
        {
            get
            {
                return this._totalSize;
            }
        }
        /// <summary>
        /// total bytes transferred for all files (totaly + current).
        /// </summary>
        public long TotalBytesTransferred
        {
            get
            {
                // Adds the current file's bytes to the earlier files' total copied at
                // construction.
                return (this._totalBytesTransferred + this._bytesTransferred);
            }
        }

        /// <summary>
        /// Count of files to transfer.
        /// </summary>
        public int TotalFiles
        {
            get
            {
                return this._totalFiles;
            }
        }
        /// <summary>
        /// Totaly files transferred.
        /// </summary>
        public int FilesTransferred
        {
            get
            {
                return this._filesTransferred;
            }
        }
        /// <summary>
        /// Files skipped.
        /// </summary>
        public int FilesSkipped
        {
            get
            {
                return _filesSkipped;
            }
        }
        /// <summary>
        /// Total bytes skipped.
        /// </summary>
        public long TotalBytesSkipped
        {
            get
            {
                return this._totalBytesSkipped;
            }
        }

        public float TotalPercentage
        {
            get
            {
                if (this._totalSize > 0L)
                {
                    // Earlier, current and skipped bytes together as a share of total size, capped
                    // at 100; e.g. total 200, earlier 50, current 30, skipped 20 gives 50. A total
                    // size of zero returns 0.
                    float percentage = ((this._totalBytesTransferred + this._bytesTransferred) + this._totalBytesSkipped) * 100f / this._totalSize;
                    if (percentage <= 100f)
                    {
                        return percentage;
                    }
                    return 100f;
                }
                return 0f;
            }
        }

        /// <summary>
        /// Current file transferring percentage (0 - 100).
        /// </summary>
        public float Percentage
        {
            get
            {
                if (this._length > 0L)
                {
                    // E.g. 250 of 1000 bytes gives 25; a length of zero or less returns 0, and any
                    // overshoot is capped at 100.
                    float percentage = this._bytesTransferred * 100f / this._length;
                    if (percentage <= 100f)
                    {
                        return percentage;
                    }
                    return 100f;
                }
                return 0f;
            }
        }
        #endregion
    }

}
