namespace Quatezo.Net
{
    /// <summary>
    /// A file or directory handle that the server returned for an open request; it is only sent
    /// back in later requests.
    /// </summary>
    internal class SftpHandle
    {
        private readonly byte[] _value;

        public SftpHandle(byte[] value)
        {
            _value = value;
        }

        public byte[] Value
        {
            get { return _value; }
        }
    }
}
