using System;

namespace Quatezo.Net
{
    /// <summary>
    /// An SCP failure; Status tells its kind. A refusal that the remote scp sends is a
    /// ProtocolError carrying the remote message.
    /// </summary>
    public class ScpException : Exception
    {
        private readonly ScpExceptionStatus _status;

        public ScpException(string message)
            : this(message, null, ScpExceptionStatus.UnknownError)
        {
        }

        public ScpException(string message, ScpExceptionStatus status)
            : this(message, null, status)
        {
        }

        public ScpException(string message, Exception innerException, ScpExceptionStatus status)
            : base(message, innerException)
        {
            _status = status;
        }

        /// <summary>
        /// A failure of the SSH connection under the SCP channel.
        /// </summary>
        internal ScpException(SshException exception)
            : base(exception.Message, exception)
        {
            SshClientException client = exception as SshClientException;
            if (client != null && client.Status == SshExceptionStatus.Timeout)
                _status = ScpExceptionStatus.Timeout;
            else if (client != null && client.Status == SshExceptionStatus.ConnectionClosed || exception.Reason == DisconnectReason.ConnectionLost)
                _status = ScpExceptionStatus.ConnectionClosed;
            else
                _status = ScpExceptionStatus.ProtocolError;
        }

        public ScpExceptionStatus Status
        {
            get { return _status; }
        }
    }
}
