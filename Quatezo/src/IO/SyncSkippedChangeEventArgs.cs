using System;
using Quatezo;

namespace Quatezo.IO
{
    /// <summary>
    /// Provides data for skipped synchronization change events.
    /// </summary>
    [Serializable]
    public class SyncSkippedChangeEventArgs : EventArgs
    {
        #region implementation

        /// <summary>
        /// Created only inside this assembly. The change type and both file infos are stored as
        /// given and cannot be changed afterwards.
        /// </summary>
        internal SyncSkippedChangeEventArgs(SyncChangeType changeType, IFileInfo newFile, IFileInfo currentFile)
        {
            this._changeType = changeType;
            this._newFile = newFile;
            this._currentFile = currentFile;
        }

        readonly SyncChangeType _changeType;
        readonly IFileInfo _newFile;
        readonly IFileInfo _currentFile;
        #endregion

        #region interface

        /// <summary>
        /// Type of change skipped.
        /// </summary>
        public SyncChangeType ChangeType
        {
            get
            {
                return this._changeType;
            }
        }

        /// <summary>
        /// New file to overwrite old file.
        /// </summary>
        public IFileInfo NewFile
        {
            get
            {
                return this._newFile;
            }
        }
        /// <summary>
        /// Existing file.
        /// </summary>
        public IFileInfo CurrentFile
        {
            get
            {
                return this._currentFile;
            }
        }
        #endregion
    }

}
