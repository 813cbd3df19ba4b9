/*
 * Carries the state a remote file system left and the state it entered, both fixed at construction
 * and read through OldState and NewState.
 */
using System;

namespace Quatezo.IO
{
    /// <summary>
    /// Provides data for the StateChanged event of a remote file system.
    /// </summary>
    public class RemoteFileSystemStateChangedEventArgs : EventArgs
    {
        private readonly RemoteFileSystemState _oldState;
        private readonly RemoteFileSystemState _newState;

        /// <summary>
        /// Both values are stored as given; nothing checks that they differ.
        /// </summary>
        public RemoteFileSystemStateChangedEventArgs(RemoteFileSystemState oldState, RemoteFileSystemState newState)
        {
            _oldState = oldState;
            _newState = newState;
        }

        public RemoteFileSystemState OldState
        {
            get { return _oldState; }
        }

        public RemoteFileSystemState NewState
        {
            get { return _newState; }
        }
    }
}
