/*
 * Failure flags from checking a signature and its certificate. Valid is zero, so a result is valid
 * only when no bit is set, and failures combine, e.g. CertNotValid|InvalidSignature = 0x11.
 */
using System;

namespace Quatezo.Security.Cryptography.Pkcs
{
    [Flags]
    internal enum SignatureCertificateVerificationStatus : long
    {
        Valid = 0x0000000000000000,
        CertNotAvailable = 0x0000000000000002,
        CertNotValid = 0x0000000000000001,
        ContentTypeMismatch = 0x0000000000000040,
        InvalidKeyUsage = 0x0000000000000020,
        InvalidSignature = 0x0000000000000010,
        DigestAlgorithmNotSupported = 0x0000000000000004,
        SignatureAlgorithmNotSupported = 0x0000000000000008
    }
}
