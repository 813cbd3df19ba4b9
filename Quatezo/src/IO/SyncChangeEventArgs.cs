using System;

namespace Quatezo.IO
{
    /// <summary>
    /// Provides data for the SyncApplyingChange event, raised before a synchronization change is
    /// applied. Setting <see cref="SkipChange"/> leaves the change out and raises SyncSkippedChange.
    /// </summary>
    [Serializable]
    public class SyncApplyingChangeEventArgs : SyncAppliedChangeEventArgs
    {
        internal SyncApplyingChangeEventArgs(SyncChangeType changeType, IFileInfo newFile, IFileInfo currentFile)
            : base(changeType, newFile, currentFile)
        {
        }

        public bool SkipChange { get; set; }
    }

    /// <summary>
    /// Provides data for the SyncAppliedChange event, raised after a synchronization change has
    /// been applied. NewFile is the master's item (null for a deletion), CurrentFile the item it
    /// replaces or deletes (null for a creation).
    /// </summary>
    [Serializable]
    public class SyncAppliedChangeEventArgs : EventArgs
    {
        private readonly SyncChangeType _changeType;
        private readonly IFileInfo _newFile;
        private readonly IFileInfo _currentFile;

        internal SyncAppliedChangeEventArgs(SyncChangeType changeType, IFileInfo newFile, IFileInfo currentFile)
        {
            _changeType = changeType;
            _newFile = newFile;
            _currentFile = currentFile;
        }

        public SyncChangeType ChangeType
        {
            get { return _changeType; }
        }

        public IFileInfo NewFile
        {
            get { return _newFile; }
        }

        public IFileInfo CurrentFile
        {
            get { return _currentFile; }
        }
    }
}
