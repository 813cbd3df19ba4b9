/*
 * Certificate revocation reasons; the values match the X.509 CRL reason codes, where 7 is unused.
 */
namespace Quatezo.Security.Cryptography.Pkcs
{
    internal enum RevocationReason
    {
        Unspecified = 0,
        KeyCompromise = 1,
        CACompromise = 2,
        AffiliationChanged = 3,
        Superseded = 4,
        CessationOfOperation = 5,
        CertificateHold = 6,
        RemoveFromCrl = 8
    }
}
