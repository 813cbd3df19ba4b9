/*
 * Tests of logging in to the loopback test server with a password, key files, FIPS-only providers
 * and GSSAPI, and of the failures. Most tests connect through TestServer.Connect, authenticate,
 * confirm the login by running whoami through TestServer.Execute, and close the session. The key
 * tests make passphrase-protected temporary copies with ssh-keygen through
 * TestServer.ProtectedCopy and delete them afterwards.
 */
using System.IO;
using Quatezo.Net;
using Xunit;

namespace Quatezo.Ssh.Tests
{
    public class AuthenticationTests
    {
        [Fact]
        public void PasswordLoginShowsTheBanner()
        {
            SshCom session = TestServer.Connect();
            string banner = null;
            // The handler is attached before Authenticate, so it catches the banner that the
            // server sends during login.
            session.Banner += (sender, e) => banner = e.Message;
            session.Authenticate(TestServer.User, TestServer.Password, null);

            Assert.Equal("Quatezo test server\n", banner);
            SecureChannel channel;
            // whoami prints the user name and a newline, which proves the command runs as the
            // logged-in user.
            Assert.Equal(TestServer.User + "\n", TestServer.Execute(session, "whoami", out channel));
            session.Close();
        }

        [Fact]
        public void AWrongPasswordFails()
        {
            SshCom session = TestServer.Connect();
            var x = Assert.Throws<SshException>(() => session.Authenticate(TestServer.User, "wrong", null));
            // The wrong password leaves no method that can succeed, so the reason is
            // NoMoreAuthenticationMethodsAvailable; the message is expected to mention publickey.
            Assert.Equal(DisconnectReason.NoMoreAuthenticationMethodsAvailable, x.Reason);
            Assert.Contains("publickey", x.Message);
            session.Close();
        }

        /// <summary>
        /// The key formats that ssh-keygen writes: PEM as it is, PEM encrypted (AES-128-CBC under
        /// an MD5-derived key) and the OpenSSH format encrypted (aes256-ctr under bcrypt_pbkdf),
        /// and a DSA key.
        /// </summary>
        [Theory]
        [InlineData("rsa", null, null)]
        [InlineData("rsa", "pem secret", "-m PEM")]
        [InlineData("rsa", "openssh secret", "")]
        [InlineData("dsa", null, null)]
        public void KeyLogin(string type, string passphrase, string format)
        {
            string key = type == "rsa" ? TestServer.RsaKey : TestServer.DsaKey;
            // Unprotected keys are used in place; a passphrase case uses a temporary copy
            // encrypted with that passphrase, and an empty format string keeps ssh-keygen's
            // default format.
            if (passphrase != null)
                key = TestServer.ProtectedCopy(key, passphrase, format);
            SshCom session = TestServer.Connect();
            // The stream is disposed as soon as Authenticate returns, so the key has to be read by
            // then.
            using (Stream file = File.OpenRead(key))
                session.Authenticate(TestServer.User, null, new SshClientPrivateKey(file, passphrase));
            // Only the temporary copies are deleted; the original key files stay.
            if (passphrase != null)
                File.Delete(key);

            SecureChannel channel;
            Assert.Equal(TestServer.User + "\n", TestServer.Execute(session, "whoami", out channel));
            session.Close();
        }

        /// <summary>
        /// With FipsAlgorithmsOnly the framework's providers check the host key signature and
        /// sign the login.
        /// </summary>
        [Theory]
        [InlineData(SshHostKeyAlgorithm.Dss, "rsa")]
        [InlineData(SshHostKeyAlgorithm.Rsa, "dsa")]
        public void FipsProvidersLogIn(SshHostKeyAlgorithm hostKey, string type)
        {
            // FipsAlgorithmsOnly is static, so finally resets it and later tests do not run under
            // it. Each case pairs a DSS host key with an RSA client key or the reverse, which
            // exercises both algorithms for checking and for signing.
            Quatezo.Security.SecuritySettings.FipsAlgorithmsOnly = true;
            try
            {
                SshCom session = TestServer.Connect(new SshSecuritySettings { AllowedHostKeyAlgorithms = hostKey });
                session.Authenticate(TestServer.User, null, new SshClientPrivateKey(type == "rsa" ? TestServer.RsaKey : TestServer.DsaKey, null));
                session.Close();
            }
            finally
            {
                Quatezo.Security.SecuritySettings.FipsAlgorithmsOnly = false;
            }
        }

        [Theory]
        [InlineData("-m PEM")]
        [InlineData("")]
        public void AWrongPassphraseIsRefused(string format)
        {
            string key = TestServer.ProtectedCopy(TestServer.RsaKey, "right", format);
            // A wrong passphrase fails while the key is being constructed, before any connection
            // is made, in both the PEM format and the default format.
            var x = Assert.Throws<SshClientException>(() => new SshClientPrivateKey(key, "wrong"));
            // The copy is deleted before the message check, so a failure of that check leaves no
            // file behind.
            File.Delete(key);
            Assert.Contains("passphrase", x.Message);
        }

        /// <summary>
        /// The test server has no Kerberos realm: it refuses GSSAPI, which is an authentication
        /// failure that leaves the session open for another method.
        /// </summary>
        [Fact]
        public void ARefusedGssApiLoginFails()
        {
            SshCom session = TestServer.Connect();
            var credentials = new GssApiCredentials(TestServer.User, TestServer.Password, null) { TargetName = "127.0.0.1" };
            var x = Assert.Throws<SshException>(() => session.Authenticate(credentials));
            Assert.Equal(DisconnectReason.NoMoreAuthenticationMethodsAvailable, x.Reason);

            // A password login that succeeds on the same session shows that the GSSAPI refusal did
            // not close it.
            session.Authenticate(TestServer.User, TestServer.Password, null);
            session.Close();
        }
    }
}
