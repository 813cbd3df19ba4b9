/*
 * Checks NtlmAuthentication's NTLMv2 functions against fixed expected byte values instead of
 * against a live proxy. The key hashed from user, domain and password is checked, then the
 * response to a server challenge with an 8-byte client challenge, then the first 16 bytes of the
 * response computed over a blob built from 0, the client challenge and target info.
 */
using System;
using System.Linq;
using Xunit;

namespace Quatezo.Net.Tests
{
    // squid's ntlm_fake_auth (tests/servers/proxies.sh) takes any password, so the responses are
    // checked against the example values of the NTLM specification (MS-NLMP 4.2.4: NTLMv2
    // authentication).
    public class NtlmTests
    {
        static byte[] Hex(string hex)
        {
            // Spaces are removed, then each pair of digits is parsed in base 16, so "0a ff" gives
            // {0x0a, 0xff}. A trailing odd digit is dropped by the integer division.
            hex = hex.Replace(" ", "");
            return Enumerable.Range(0, hex.Length / 2).Select(i => Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray();
        }

        [Fact]
        public void TheNtlmV2ResponsesMatchTheSpecificationsExample()
        {
            byte[] serverChallenge = Hex("0123456789abcdef");
            byte[] clientChallenge = Hex("aaaaaaaaaaaaaaaa");
            byte[] targetInfo = Hex("02000c0044006f006d00610069006e00 01000c00530065007200760065007200 00000000");

            byte[] key = NtlmAuthentication.NtOwfV2("User", "Domain", "Password");
            Assert.Equal(Hex("0c868a403bfd7a93a3001ef22ef02e3f"), key);
            // The expected value is 16 bytes followed by the client challenge itself.
            Assert.Equal(Hex("86c35097ac9cec102554764a57cccc19 aaaaaaaaaaaaaaaa"), NtlmAuthentication.Response(key, serverChallenge, clientChallenge));
            byte[] blob = NtlmAuthentication.Blob(0, clientChallenge, targetInfo);
            Assert.Equal(Hex("68cd0ab851e51c96aabc927bebef6a1c"), NtlmAuthentication.Response(key, serverChallenge, blob).Take(16).ToArray());
        }
    }
}
