namespace Quatezo.Net
{
    /// <summary>
    /// Whether the connection is alive, and if not, the socket error code that tells why (0 when
    /// the component is not connected at all).
    /// </summary>
    internal class SftpConnectionState
    {
        public static readonly SftpConnectionState Ok = new SftpConnectionState(true, 0);

        private readonly bool _connected;
        private readonly int _nativeErrorCode;

        public SftpConnectionState(bool connected, int nativeErrorCode)
        {
            _connected = connected;
            _nativeErrorCode = nativeErrorCode;
        }

        public bool Connected
        {
            get { return _connected; }
        }

        public int NativeErrorCode
        {
            get { return _nativeErrorCode; }
        }
    }
}
