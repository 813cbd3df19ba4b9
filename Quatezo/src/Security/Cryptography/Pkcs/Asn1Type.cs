/*
 * Lists ASN.1 element kinds. Each non-negative value equals the ASN.1 universal tag number for
 * that type, such as Integer 2 and Sequence 16. The negative values stand for kinds with no single
 * tag. Members are in alphabetical order, not value order, so only the numbers matter.
 */
using System;

namespace Quatezo.Security.Cryptography.Pkcs
{
    internal enum Asn1Type
    {
        /// <summary>
        /// The values -4 to -1 lie outside the universal tag numbers, so they can never clash with
        /// a real tag byte.
        /// </summary>
        [UltimateEntity]
        AnyString = -4,
        [UltimateEntity]
        AnyTime = -3,
        [UltimateEntity]
        BitString = 3,
        [UltimateEntity]
        BmpString = 30,
        [UltimateEntity]
        Boolean = 1,
        [UltimateEntity]
        Enumerated = 10,
        [UltimateEntity]
        GeneralizedTime = 24,
        [UltimateEntity]
        GeneralString = 27,
        [UltimateEntity]
        GraphicString = 25,
        [UltimateEntity]
        IA5String = 22,
        [UltimateEntity]
        Integer = 2,
        [UltimateEntity]
        Null = 5,
        [UltimateEntity]
        OctetString = 4,
        [UltimateEntity]
        Oid = 6,
        [UltimateEntity]
        PrintableString = 19,
        /// <summary>
        /// Sequence (16) and Set (17) are the universal types encoded as constructed.
        /// </summary>
        [UltimateEntity]
        Sequence = 16,
        [UltimateEntity]
        Set = 17,
        [UltimateEntity]
        T61String = 20,
        [UltimateEntity]
        Tagged = -1,
        [UltimateEntity]
        UniversalString = 28,
        [UltimateEntity]
        Unknown = -2,
        [UltimateEntity]
        UtcTime = 23,
        [UltimateEntity]
        Utf8String = 12,
        [UltimateEntity]
        VisibleString = 26
    }
}
