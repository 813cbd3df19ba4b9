namespace Quatezo.Net
{
    /// <summary>
    /// The SSH_FXP_STATUS codes that the client tells apart, as FxpStatusPacket.Code carries them.
    /// </summary>
    internal static class StatusCode
    {
        public const uint Ok = 0;
        public const uint EndOfFile = 1;
        public const uint NoSuchFile = 2;
        public const uint PermissionDenied = 3;
    }
}
