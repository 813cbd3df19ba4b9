using System;

namespace Quatezo.Net
{
    /// <summary>
    /// An SFTP failure. Status tells its kind; Code is the server's status code for a refused
    /// request (ProtocolError), and one of the local codes from 100 up, or Failure, otherwise.
    /// </summary>
    public class SftpException : Exception
    {
        private readonly SftpExceptionStatus _status;
        private readonly SftpErrorCode _code;

        public SftpException(string message, SftpExceptionStatus status)
            : this(message, null, status)
        {
        }

        public SftpException(string message, Exception innerException, SftpExceptionStatus status)
            : base(message, innerException)
        {
            _status = status;
            switch (status)
            {
                case SftpExceptionStatus.InvalidResponse:
                    _code = SftpErrorCode.InvalidPacket;
                    break;
                case SftpExceptionStatus.ConnectionClosed:
                    _code = SftpErrorCode.ConnectionClosed;
                    break;
                default:
                    _code = SftpErrorCode.Failure;
                    break;
            }
        }

        /// <summary>
        /// A request refused with the given SSH_FX_* code.
        /// </summary>
        public SftpException(int code, string message)
            : base(message)
        {
            _status = SftpExceptionStatus.ProtocolError;
            _code = (SftpErrorCode)code;
        }

        internal SftpException(FxpStatusPacket status)
            : this((int)status.Code, (status.Message.Length > 0 ? status.Message.Trim(' ', '.') : ((SftpErrorCode)status.Code).ToString()) + " (" + status.Code + ").")
        {
        }

        /// <summary>
        /// A failure of the SSH connection under the SFTP channel.
        /// </summary>
        internal SftpException(SshException exception)
            : base(exception.Message, exception)
        {
            _code = SftpErrorCode.TunnelError;
            SshClientException client = exception as SshClientException;
            if (client != null && client.Status == SshExceptionStatus.Timeout)
                _status = SftpExceptionStatus.Timeout;
            else if (client != null && client.Status == SshExceptionStatus.ConnectionClosed || exception.Reason == DisconnectReason.ConnectionLost)
                _status = SftpExceptionStatus.ConnectionClosed;
            else
                _status = SftpExceptionStatus.ProtocolError;
        }

        public SftpExceptionStatus Status
        {
            get { return _status; }
        }

        public SftpErrorCode Code
        {
            get { return _code; }
        }
    }
}
