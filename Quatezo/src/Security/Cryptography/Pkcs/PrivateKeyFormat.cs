/*
 * Selects the private key text format: Base64 PKCS#8 or PuTTY.
 */
namespace Quatezo.Security.Cryptography.Pkcs
{
    internal enum PrivateKeyFormat
    {
        Base64Pkcs8 = 0, 
        Putty = 1
    }
}
