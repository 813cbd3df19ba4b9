namespace Quatezo.Net
{
    /// <summary>
    /// Describes the way a process exits.
    /// </summary>
    internal class SecureChannelExitStatus
    {
        /// <summary>
        /// Fields are filled by SetExitCode or SetExitSignal; a process reported by signal leaves
        /// the exit code at zero.
        /// </summary>
        private bool _coreDumped;
        private string _errorMessage;
        private int _exitCode;
        private string _signalName;

        internal SecureChannelExitStatus()
        {
        }

        /// <summary>
        /// Indicates whether process has been aborted with a core dump.
        /// </summary>
        public bool FailedWithACoreDumped
        {
            get
            {
                return _coreDumped;
            }
        }

        /// <summary>
        /// The error message, if the process has failed with one.
        /// </summary>
        public string ErrorMessage
        {
            get
            {
                return _errorMessage;
            }
        }

        /// <summary>
        /// Process exit code.
        /// </summary>
        public long ExitCode
        {
            get
            {
                return _exitCode;
            }
        }

        /// <summary>
        /// The received signal name.
        /// </summary>
        public string ProcessSignalName
        {
            get
            {
                return _signalName;
            }
        }

        /// <summary>
        /// The unsigned wire value is cast to int unchecked, so values above int.MaxValue come back
        /// negative through ExitCode; for example 4294967295 reads as -1.
        /// </summary>
        internal void SetExitCode(uint exitCode)
        {
            _exitCode = (int) exitCode;
        }

        /// <summary>
        /// Sets all three signal fields together, replacing any earlier signal data.
        /// </summary>
        internal void SetExitSignal(string signalName, bool coreDumped, string errorMessage)
        {
            _signalName = signalName;
            _coreDumped = coreDumped;
            _errorMessage = errorMessage;
        }
    }
}
