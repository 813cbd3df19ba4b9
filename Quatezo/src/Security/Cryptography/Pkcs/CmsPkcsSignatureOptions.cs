/*
 * Flags that turn off parts of CMS signing; each option is its own bit in a long, so they combine,
 * e.g. 1|8 = 9.
 */
using System;

namespace Quatezo.Security.Cryptography.Pkcs
{
    [Flags]
    internal enum CmsPkcsSignatureOptions : long
    {
        None = 0x0000000000000000,
        DisableSignedAttributes = 0x0000000000000001,
        DisableMicrosoftExtensions = 0x0000000000000002,
        DisableSMimeCapabilities = 0x0000000000000004,
        SkipCertificateUsageCheck = 0x0000000000000008
    }
}
