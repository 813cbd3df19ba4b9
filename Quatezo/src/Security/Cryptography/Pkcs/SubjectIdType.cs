/*
 * Signer identifier kinds; values are distinct bits although the enum has no Flags attribute.
 */
namespace Quatezo.Security.Cryptography.Pkcs
{
    internal enum SubjectIdType
    {
        Unknown = 0x0000000000000000,
        IssuerAndSerialNumber = 0x0000000000000001,
        SubjectKeyIdentifier = 0x0000000000000002,
        PublicKey = 0x0000000000000004
    }
}
