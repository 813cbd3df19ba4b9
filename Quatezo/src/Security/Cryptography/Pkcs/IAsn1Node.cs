/*
 * Contract for an ASN.1 node built from a type, constructed flag and position, child nodes and raw
 * bytes, then written to an Asn1Encoder.
 */
namespace Quatezo.Security.Cryptography.Pkcs
{
    internal interface IAsn1Node
    {
        void Begin(Asn1Type type, bool constructed, int position);
        IAsn1Node NewNode(Asn1Type type, bool constructed, int position);
        void End();
        void AppendData(byte[] buffer, int offset, int count);
        void Write(Asn1Encoder output);
    }
}
