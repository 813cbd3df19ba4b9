/*
 * Chooses which chain certificates to include; LeaveExisting is -1, outside the 0–3 range of the
 * rest.
 */
namespace Quatezo.Security.Cryptography.Pkcs
{
    enum CertificateIncludeOption
    {
        EndCertificateOnly = 2, 
        ExcludeRoot = 1, 
        LeaveExisting = -1, 
        None = 0, 
        WholeChain = 3
    }
}
