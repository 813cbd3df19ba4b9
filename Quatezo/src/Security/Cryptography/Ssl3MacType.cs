/*
 * Tells whether an SSL 3 MAC is for a record or a handshake.
 */
namespace Quatezo.Security.Cryptography
{
    internal enum Ssl3MacType
    {
        [UltimateEntity]
        Record = 0,
        [UltimateEntity]
        Handshake = 1
    }
}
