/*
 * Tests of the transport layer: host-key checking during Negotiate, choosing algorithms through
 * SshSecuritySettings, a key exchange with no common algorithm, and keep-alive. The host-key tests
 * build the session by hand so that they control the HostKeyVerifying handler. The other tests use
 * TestServer.Connect or Login and close the session at the end.
 */
using System;
using Quatezo.Net;
using Xunit;

namespace Quatezo.Ssh.Tests
{
    public class TransportTests
    {
        [Fact]
        public void NegotiateShowsTheHostKeyToTheHandler()
        {
            INetworkSocket socket = new WebProxyEx().CreateSocket();
            socket.Connect("127.0.0.1", TestServer.Port);
            var session = new SshCom(socket);
            string shown = null;
            // The handler records the identification it is shown and accepts the key.
            session.HostKeyVerifying += (sender, e) => { shown = e.ServerIdentification; e.IsValid = true; };
            session.Negotiate();

            // The value shown to the handler and the session's Fingerprint must both equal
            // TEST_SSH_HOSTKEY_FINGERPRINT.
            Assert.Equal(TestServer.Fingerprint, shown);
            Assert.Equal(TestServer.Fingerprint, session.Fingerprint);
            Assert.Contains("OpenSSH", session.ServerId);
            session.Close();
        }

        [Fact]
        public void ARejectedHostKeyEndsTheSession()
        {
            INetworkSocket socket = new WebProxyEx().CreateSocket();
            socket.Connect("127.0.0.1", TestServer.Port);
            var session = new SshCom(socket);
            session.HostKeyVerifying += (sender, e) => e.IsValid = false;

            // Rejecting the key makes Negotiate throw with HostKeyNotVerifiable.
            var x = Assert.Throws<SshException>(() => session.Negotiate());
            Assert.Equal(DisconnectReason.HostKeyNotVerifiable, x.Reason);
            // After that failure the session cannot open a channel.
            Assert.Throws<SshException>(() => session.OpenSession());
        }

        /// <summary>
        /// Each algorithm the settings allow alone is agreed on and carries a command.
        /// </summary>
        [Theory]
        [InlineData(KeyExchangeAlgorithm.DiffieHellmanGroup1Sha1, SshHostKeyAlgorithm.Rsa, SshEncryption.Aes, SshMacAlgorithm.SHA1, "diffie-hellman-group1-sha1, ssh-rsa, aes128-ctr, hmac-sha1")]
        [InlineData(KeyExchangeAlgorithm.DiffieHellmanGroupExchangeSha1, SshHostKeyAlgorithm.Dss, SshEncryption.TripleDes, SshMacAlgorithm.MD5, "diffie-hellman-group-exchange-sha1, ssh-dss, 3des-cbc, hmac-md5")]
        public void SettingsChooseTheAlgorithms(KeyExchangeAlgorithm kex, SshHostKeyAlgorithm hostKey, SshEncryption cipher, SshMacAlgorithm mac, string agreed)
        {
            // Each setting allows a single algorithm, so it is the only one that can be agreed on.
            // Cipher then reports the four names joined by ", ", in the order key exchange, host
            // key, cipher, MAC.
            var settings = new SshSecuritySettings
            {
                AllowedKeyExchangeAlgorithms = kex,
                AllowedHostKeyAlgorithms = hostKey,
                AllowedEncryptionAlgorithms = cipher,
                AllowedMacAlgorithms = mac
            };
            SshCom session = TestServer.Connect(settings);
            Assert.Equal(agreed, session.Cipher);
            session.Authenticate(TestServer.User, TestServer.Password, null);
            SecureChannel channel;
            // A command that runs shows that the agreed algorithms carry data after login.
            Assert.Equal("ok\n", TestServer.Execute(session, "echo ok", out channel));
            session.Close();
        }

        [Fact]
        public void NoCommonAlgorithmFailsTheKeyExchange()
        {
            // The server offers no Rc4 cipher.
            var x = Assert.Throws<SshException>(() => TestServer.Connect(new SshSecuritySettings { AllowedEncryptionAlgorithms = SshEncryption.Rc4 }));
            // The key exchange fails before the session is returned, with KeyExchangeFailed.
            Assert.Equal(DisconnectReason.KeyExchangeFailed, x.Reason);
        }

        [Fact]
        public void KeepAliveGetsAnAnswer()
        {
            SshCom session = TestServer.Login();
            session.KeepAlive();
            SecureChannel channel;
            // A command that runs after KeepAlive shows that the session is still usable.
            Assert.Equal("alive\n", TestServer.Execute(session, "echo alive", out channel));
            session.Close();
        }
    }
}
