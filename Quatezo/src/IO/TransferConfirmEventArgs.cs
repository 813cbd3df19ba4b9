/*
 * Holds the data for a transfer confirmation request: a message, the reason, any exception, the
 * source and destination file systems and file infos, a default next action and a flag set of
 * permitted actions. A chosen NextAction is checked against the permitted flags through
 * CanPerform. A supplied NewName is checked against the destination file system's invalid path
 * characters and directory separators. All other data is fixed at construction.
 */
using System;

namespace Quatezo.IO
{
    /// <summary>
    /// Provides data for transfer confirmation events.
    /// </summary>
    [Serializable]
    public class TransferConfirmEventArgs : EventArgs
    {
        #region implementation
        internal TransferConfirmEventArgs(string message, FileSystem sourceFileSystem, IFileInfo sourceFileInfo, FileSystem destinationFileSystem, IFileInfo destinationFileInfo, TransferConfirmNextActions defaultAction, TransferConfirmNextActions possibleActions, Exception exception, TransferConfirmReason reason)
        {
            this._message = message;
            this._exception = exception;
            // The default action is stored without going through the CanPerform check that the
            // NextAction setter applies.
            this._action = defaultAction;
            this._possibleActions = possibleActions;
            _sourceFileSystem = sourceFileSystem;
            _sourceFileInfo = sourceFileInfo;
            _destinationFileSystem = destinationFileSystem;
            _destinationFileInfo = destinationFileInfo;
            _reason = reason;
        }
        TransferConfirmNextActions _action;
        readonly Exception _exception;
        readonly TransferConfirmReason _reason;
        readonly TransferConfirmNextActions _possibleActions;
        /// <summary>
        /// Null until NewName is assigned; its setter is the only writer.
        /// </summary>
        string _newName;
        readonly string _message;

        readonly FileSystem _sourceFileSystem;
        readonly IFileInfo _sourceFileInfo;
        readonly FileSystem _destinationFileSystem;
        readonly IFileInfo _destinationFileInfo;
        #endregion

        #region interface

        /// <summary>
        /// Check if the <see cref="TransferConfirmNextActions"/> passed paremeter value is possible.
        /// </summary>
        /// <param name="action"><see cref="TransferConfirmNextActions"/> to check.</param>
        /// <returns>If transfer <see cref="TransferConfirmNextActions"/> passed paremeter value is possible.</returns>
        public bool CanPerform(TransferConfirmNextActions action)
        {
            // Bitwise test: true when action shares at least one flag with the permitted set, so a
            // combined value passes if any one of its flags is allowed. E.g. with flags 1 and 4
            // permitted, 5 passes and 2 fails; an action of zero always fails.
            if ((action & _possibleActions) == 0)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Exception that was generated during last transfer operation.
        /// </summary>
        public Exception Exception
        {
            get
            {
                return this._exception;
            }
        }

        public string NewName
        {
            get
            {
                return this._newName;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("value", "Path cannot be null.");
                }

                if (value.Length == 0)
                {
                    throw new ArgumentException("Path cannot be empty.", "value");
                }

                // The invalid characters come from the destination file system, so what is
                // accepted depends on that side.
                if (value.IndexOfAny(_destinationFileSystem.InvalidPathChars) >= 0)
                {
                    throw new ArgumentException(string.Format("NewName '{0}' contains one or more invalid characters. File name cannot be change to the specified name.", value), "value");
                }
                // Separators are rejected as well, so NewName can be only a single name, not a
                // path.
                if (value.IndexOfAny(_destinationFileSystem.DirectorySeparators) >= 0)
                {
                    throw new ArgumentException(string.Format("NewName '{0}' contains one or more directory separators which are not allowed.", value), "value");
                }
                this._newName = value;
            }
        }

        /// <summary>
        /// List of possible transfer <see cref="TransferConfirmNextActions"/> that can be executed in the current state.
        /// </summary>
        public TransferConfirmNextActions PossibleNextActions
        {
            get
            {
                return this._possibleActions;
            }
        }

        /// <summary>
        /// Get or sets the value of transfer next action.
        /// </summary>
        public TransferConfirmNextActions NextAction
        {
            get
            {
                return this._action;
            }
            set
            {
                // Any value sharing no flag with PossibleNextActions throws ArgumentException and
                // leaves the previous action in place.
                if (!CanPerform(value))
                {
                    throw new ArgumentException(string.Format("The specified action ({0}) cannot be selected in the current state. "
                        + "Use Actions property or CanPerform method to determine whether an action is possible.", value), "value");
                }
                _action = value;
            }
        }


        /// <summary>
        /// Confirmation message.
        /// </summary>
        public string Message
        {
            get
            {
                return this._message;
            }
        }

        /// <summary>
        /// Confirmation reason.
        /// </summary>
        public TransferConfirmReason ConfirmReason
        {
            get
            {
                return _reason;
            }
        }
        public FileSystem SourceFileSystem
        {
            get
            {
                return this._sourceFileSystem;
            }
        }
        public IFileInfo SourceFileInfo
        {
            get
            {
                return this._sourceFileInfo;
            }
        }

        public FileSystem DestinationFileSystem
        {
            get
            {
                return this._destinationFileSystem;
            }
        }
        public IFileInfo DestinationFileInfo
        {
            get
            {
                return this._destinationFileInfo;
            }
        }
        #endregion
    }

}
