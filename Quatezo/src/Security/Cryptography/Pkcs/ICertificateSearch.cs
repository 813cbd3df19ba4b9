/*
 * Finds a certificate chain for a subject identifier, with an extra store to search.
 */
using Quatezo.Security.Certificates;

namespace Quatezo.Security.Cryptography.Pkcs
{
    internal interface ICertificateSearch
    {
        X509CertificateChain Find(SubjectId subjectIdentifier, CertificateStore additionalStore);
    }
}
