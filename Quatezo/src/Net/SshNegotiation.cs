/*
 * Serves as the base for SSH key-exchange methods. Subclasses implement Negotiate, which takes the
 * session and four byte arrays and returns four more through out parameters. TransformBlock feeds
 * length-prefixed data into a running hash. Validate checks the server's signature over a hash
 * against the host key in the server's reply and throws when the check fails.
 */
using System.Security.Cryptography;
using Quatezo.Security;
using Quatezo.Security.Cryptography;

namespace Quatezo.Net
{
    internal abstract class SshNegotiation
    {
        protected SshNegotiation()
        {
        }

        public abstract void Negotiate(SshCom session, byte[] V_C, byte[] V_S, byte[] I_C, byte[] I_S, out byte[] K, out byte[] H, out byte[] K_S, out byte[] C_S);

        protected static void TransformBlock(HashAlgorithm hash, byte[] data)
        {
            // A 4-byte big-endian length goes before the data, so a 3-byte array is hashed as 00
            // 00 00 03 followed by its bytes. The reversal runs only on little-endian machines,
            // where BitConverter puts the low byte first.
            byte[] lengthBuffer = System.BitConverter.GetBytes(data.Length);
            if (System.BitConverter.IsLittleEndian)
            {
                System.Array.Reverse(lengthBuffer, 0, lengthBuffer.Length);
            }
            // TransformBlock only accumulates, so the caller must still call TransformFinalBlock
            // before reading the hash.
            hash.TransformBlock(lengthBuffer, 0, lengthBuffer.Length, lengthBuffer, 0);
            hash.TransformBlock(data, 0, data.Length, data, 0);
        }

        protected static void Validate(SshHostKeyAlgorithm hostKeyAlgorithm, byte[] hash, byte[] signature, PckTransportKexDhReply serverKex)
        {
            bool result;

            switch (hostKeyAlgorithm)
            {
                case SshHostKeyAlgorithm.Rsa:
                    {
                        RSAParameters parameters = serverKex.GetRSAParameters();
                        // With FipsAlgorithmsOnly set, the platform CryptoServiceProvider classes
                        // verify the signature; otherwise AltRsa or AltDsa do. Both paths use
                        // SHA-1.
                        if (SecuritySettings.FipsAlgorithmsOnly)
                        {
                            var rsa = new RSACryptoServiceProvider();
                            rsa.ImportParameters(parameters);
                            result = rsa.VerifyData(hash, SHA1.Create(), signature);
                        }
                        else
                        {
                            using (var rsa = new AltRsa())
                            {
                                rsa.ImportParameters(parameters);
                                result = rsa.VerifyData(hash, SHA1.Create(), signature);
                            }
                        }
                    }
                    break;

                case SshHostKeyAlgorithm.Dss:
                    {
                        DSAParameters parameters = serverKex.GetDSAParameters();
                        if (SecuritySettings.FipsAlgorithmsOnly)
                        {
                            var dsa = new DSACryptoServiceProvider();
                            dsa.ImportParameters(parameters);
                            result = dsa.VerifyData(hash, signature);
                        }
                        else
                        {
                            using (var dsa = new AltDsa())
                            {
                                dsa.ImportParameters(parameters);
                                result = dsa.VerifyData(hash, SHA1.Create(), signature);
                            }
                        }
                    }
                    break;

                // Any other host key algorithm counts as a failed check and ends in the same
                // exception as a bad signature.
                default:
                    result = false;
                    break;
            }

            if (!result)
            {
                throw new SshException(DisconnectReason.KeyExchangeFailed, "Invalid server signature.");
            }
        }
    }
}
