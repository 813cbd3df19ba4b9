namespace PririTo
{
    internal enum ConnectionState
    {
        /// <summary>
        /// The unnamed members count up from zero in the order listed.
        /// </summary>
        NotConnected = 0, /// Not connected to the server
        Connecting,       /// Connecting to the server
        Ready,            /// Ready to backup or restore
        BackingUp,
        Restoring,
        Removing,
        Disconnecting
    }
}
