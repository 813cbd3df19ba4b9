/*
 * Runs the TLS/SSL handshake for one connection, as client or server depending on
 * Parameters.Entity. BeginHandshake starts negotiation, and the client sends its hello there.
 * Every later incoming handshake message reaches OnHandshakeReceived, which passes it to the
 * client or server branch. That branch stores received messages in fields and queues replies
 * through Enqueue and SendQueue. Three running MD5/SHA-1 transcripts, shared by all steps, absorb
 * handshake bytes for the Finished and CertificateVerify checks, and each is cleared and nulled
 * once used. After the peer's Finished matches, SetSecureState activates the keys, and the static
 * TlsSslSession cache lets later handshakes resume a session.
 */
using System;
using System.Net.Sockets;

using Quatezo.Helpers;
using Quatezo.Security.Certificates;
using Quatezo.Security.Cryptography;

namespace Quatezo.Net
{
    /// <summary>
    /// Uses the base class for the queueing Enqueue overload, SendQueue, the pending and current
    /// read/write states and SetSecureState. This class decides which messages are exchanged and in
    /// what order.
    /// </summary>
    internal class HshkTlsSslHandshakeGen : FrgTlsSslGenBase
    {
        /// <summary>
        /// True when a cached session is resumed. Certificate and key exchange are then skipped,
        /// and the server sends its ChangeCipherSpec and Finished before the client does.
        /// </summary>
        bool _abbreviated;
        /// <summary>
        /// Hello, certificate, key-exchange and done messages are kept when sent or received, so
        /// later steps (ServerHelloDone, ClientKeyExchange, Finished) can read their randoms,
        /// cipher, session ID and keys.
        /// </summary>
        HshkClientHello _clientHello;
        FrgServerHello _serverHello;
        FrgHandshakeCert _serverCertificate;
        FrgServerKeyXchange _serverKeyExchange;
        HshkCertRequest _serverCertificateRequest;
        FrgServerHelloDone _serverHelloDone;
        FrgHandshakeCert _clientCertificate;
        HshkClientKeyXchange _clientKeyExchange;
        /// <summary>
        /// Cache entry matching the offered session ID; stays null when nothing was found or the
        /// client did not look it up.
        /// </summary>
        TlsSslSession _session;
        /// <summary>
        /// Server-side ephemeral Diffie-Hellman instance, created while answering ClientHello and
        /// used again when ClientKeyExchange arrives to compute the shared secret.
        /// </summary>
        AltDiffieHellmanAlgorithm _dh;
        /// <summary>
        /// Transcript for this end's own Finished. UpdateHash skips null hashes, so nulling a
        /// transcript after use also stops it from absorbing later messages.
        /// </summary>
        Md5Sha1HashAlgorithm _localHash;
        /// <summary>
        /// Transcript for checking the peer's Finished; it keeps absorbing this end's own Finished,
        /// which the peer's Finished must cover when this end finishes first.
        /// </summary>
        Md5Sha1HashAlgorithm _remoteHash;
        /// <summary>
        /// Transcript for CertificateVerify. The client signs it before sending CertificateVerify;
        /// the server takes it out before hashing the received CertificateVerify.
        /// </summary>
        Md5Sha1HashAlgorithm _certHash;
        /// <summary>
        /// Holds the cipher, both randoms, the master secret and the derived key states. It is
        /// created on resumption, at ServerHelloDone on the client, or at ClientKeyExchange on the
        /// server.
        /// </summary>
        HshkSecuritySettings _securityParameters;
        /// <summary>
        /// Server's temporary RSA key, used only for exportable RSA suites whose certificate key is
        /// too large; it decrypts ClientKeyExchange and is then cleared.
        /// </summary>
        AltRsa _rsa;
        readonly TlsSslSocket _owner;
        /// <summary>
        /// Set only after the peer's Finished verifies; SessionID treats null as a handshake that
        /// has not completed.
        /// </summary>
        TlsSslCipher _cipher;

        /// <summary>
        /// TlsSslSession.RemoveUnused runs on every construction, so the session cache is pruned
        /// each time a handshake object is made.
        /// </summary>
        public HshkTlsSslHandshakeGen(TlsSslSocket owner, INetworkSocket socket, TlsSslSecuritySettings parameters)
            : base(owner, socket, parameters)
        {
            _owner = owner;
            TlsSslSession.RemoveUnused();
        }

        /// <summary>
        /// Starts a handshake only if StartNegotiating returns true; otherwise the call does
        /// nothing. It is also called again on HelloRequest to renegotiate.
        /// </summary>
        protected override void BeginHandshake()
        {
            if (StartNegotiating())
            {
                // All three transcripts restart empty before anything is queued, so the
                // ClientHello is their first input.
                _localHash = new Md5Sha1HashAlgorithm();
                _remoteHash = new Md5Sha1HashAlgorithm();
                _certHash = new Md5Sha1HashAlgorithm();
                // Only the client speaks first; a server just flushes the queue and waits for
                // ClientHello.
                if (Parameters.Entity == TlsSslConnectionEnd.Client)
                {
                    // A null ID and a cipher of -1 mean a fresh handshake with no resumption
                    // offer.
                    byte[] sessionId = null;
                    int cipher = -1;
                    // Resumption is tried only when a session ID is supplied and NoCache is clear;
                    // a cache miss keeps the defaults.
                    if (Parameters.SessionId != null && (Parameters.ConnectionSettings & TlsSslConnectionSettings.NoCache) == 0)
                    {
                        _session = TlsSslSession.Find(Parameters.SessionId);
                        if (_session != null)
                        {
                            sessionId = _session.SessionID;
                            cipher = _session.PreferredCipher;
                            // The cached client certificate is reused, so a later
                            // CertificateRequest skips the certificate provider, which only runs
                            // when _clientCertificate is null.
                            _clientCertificate = _session.ClientCertificate;
                        }
                    }
                    TlsSslProtocolVersionFlag protocolVersion = Parameters.ProtocolVersion;
                    // The highest enabled version is offered: TLS 1.1, then TLS 1.0. When neither
                    // flag is set, SSL 3.0 is offered even if its flag is clear.
                    if ((protocolVersion & TlsSslProtocolVersionFlag.TLS11) != 0)
                        _clientHello = new HshkClientHello(TlsSslProtocol.TLS11, Parameters.Suites, sessionId, cipher);
                    else if ((protocolVersion & TlsSslProtocolVersionFlag.TLS10) != 0)
                        _clientHello = new HshkClientHello(TlsSslProtocol.TLS10, Parameters.Suites, sessionId, cipher);
                    else
                        _clientHello = new HshkClientHello(TlsSslProtocol.SSL30, Parameters.Suites, sessionId, cipher);

                    // Enqueue also feeds the hello into all three transcripts.
                    Enqueue(_clientHello);
                }
                SendQueue();
            }

        }

        /// <summary>
        /// Serializes a message and queues it through the base overload. Only handshake content is
        /// fed to the transcripts, so alerts and ChangeCipherSpec queued here never affect Finished
        /// or CertificateVerify data.
        /// </summary>
        private void Enqueue(Fragment fragment)
        {
            byte[] buffer = fragment.ToArray();
            if (fragment.ContentType == CommContType.Handshake)
            {
                UpdateHash(buffer, 0, buffer.Length);
            }
            Enqueue(fragment.ContentType, buffer, 0, buffer.Length);
        }

        /// <summary>
        /// Reads the level and description from the first two bytes. A fatal alert aborts with an
        /// exception, a CloseNotify warning is answered with a CloseNotify warning, and any other
        /// warning is ignored.
        /// </summary>
        protected override void OnAlertReceived(byte[] buffer, int offset, int count)
        {
            FrgAlt alert = new FrgAlt(buffer[offset], buffer[offset + 1]);
            if (alert.Level == FrgAltLevel.Fatal)
                throw new SecureSocketException(true, String.Format("The remote connection end has reported a fatal error: {0}.", (FrgAltDescription)alert.Description));
            if (alert.Description == FrgAltDescription.CloseNotify)
                Alert(FrgAltLevel.Warning, alert.Description, false);
        }

        /// <summary>
        /// Parses one handshake message and passes it to the branch for this end's role; a message
        /// that cannot be parsed becomes an UnexpectedMessage failure.
        /// </summary>
        protected override void OnHandshakeReceived(byte[] buffer, int offset, int count)
        {
            FrgHandshake frg = FrgHandshake.Parse(buffer, offset, count);
            if (frg == null)
            {
                throw new SecureSocketException(FrgAltDescription.UnexpectedMessage, "Received unknown handshake message.");
            }
            if (Parameters.Entity == TlsSslConnectionEnd.Client)
            {
                OnHandshakeReceivedClient(buffer, offset, count, frg);
            }
            else
            {
                OnHandshakeReceivedServer(buffer, offset, count, frg);
            } 
        }

        /// <summary>
        /// Client side. Each server message is stored as it arrives. The main work happens on
        /// ServerHelloDone (key exchange and sending the client's messages) and on Finished
        /// (verification and activation).
        /// </summary>
        private void OnHandshakeReceivedClient(byte[] buffer, int offset, int count, FrgHandshake h)
        {
            // HelloRequest is kept out of the transcripts. The server's Finished is also left out
            // here, because it must be checked against a transcript that does not yet include it.
            switch (h.Type)
            {
                case HshkMessageType.HelloRequest:
                case HshkMessageType.Finished:
                    break;
                default:
                    UpdateHash(buffer, offset, count);
                    break;
            }

            switch (h.Type)
            {
                case HshkMessageType.HelloRequest:
                    // Renegotiation restarts through BeginHandshake, which replaces the
                    // transcripts.
                    BeginHandshake();
                    return;
                case HshkMessageType.ClientHello:
                    throw new SecureSocketException(FrgAltDescription.UnexpectedMessage, String.Format("Received {0} from a server.", "ClientHello"));
                case HshkMessageType.ServerHello:
                    _serverHello = h as FrgServerHello;
                    // The server may choose a lower version than offered, and it is accepted only
                    // if that version's flag is enabled. Example: offering TLS 1.1 with only TLS11
                    // enabled and receiving 0x301 fails, because the TLS10 flag is clear.
                    if (_serverHello.ProtocolVersion != _clientHello.ProtocolVersion)
                    {
                        switch (_serverHello.ProtocolVersion)
                        {
                            case 0x300:
                                if ((Parameters.ProtocolVersion & TlsSslProtocolVersionFlag.SSL30) == 0)
                                    throw new SecureSocketException(FrgAltLevel.Fatal, FrgAltDescription.ProtocolVersion, "Disallowed TLS/SSL protocol version.");
                                break;
                            case 0x301:
                                if ((Parameters.ProtocolVersion & TlsSslProtocolVersionFlag.TLS10) == 0)
                                    throw new SecureSocketException(FrgAltLevel.Fatal, FrgAltDescription.ProtocolVersion, "Disallowed TLS/SSL protocol version.");
                                break;
                            case 0x302:
                                if ((Parameters.ProtocolVersion & TlsSslProtocolVersionFlag.TLS11) == 0)
                                    throw new SecureSocketException(FrgAltLevel.Fatal, FrgAltDescription.ProtocolVersion, "Disallowed TLS/SSL protocol version.");
                                break;
                            default:
                                throw new SecureSocketException(FrgAltLevel.Fatal, FrgAltDescription.ProtocolVersion, "Unsupported TLS/SSL protocol version.");
                        }
                    }

                    // Resumption is detected when the server echoes back the non-empty session ID
                    // the client offered. The cached master secret then takes the place of the key
                    // exchange, and keys are derived at once.
                    if (_clientHello.SessionId.Length > 0 && RndHelper.Compare(_clientHello.SessionId, _serverHello.SessionId))
                    {
                        _serverCertificate = _session.ServerCertificate;
                        _securityParameters = new HshkSecuritySettings(_serverHello.Cipher, TlsSslConnectionEnd.Client, _clientHello.Random, _serverHello.Random);
                        _securityParameters.MasterSecret = _session.MasterSecret;
                        _securityParameters.GenerateKeys();
                        // Pending states are installed now so the server's ChangeCipherSpec can
                        // promote them before its Finished arrives.
                        PendingReadState = _securityParameters.ReadState;
                        PendingWriteState = _securityParameters.WriteState;
                        _abbreviated = true;
                    }
                    break;
                case HshkMessageType.Certificate:
                    _serverCertificate = h as FrgHandshakeCert;
                    // Anonymous DH has no server certificate, so receiving one fails the handshake
                    // after the message has been stored.
                    if (_serverHello.Cipher.KeyExchangeAlgorithm == TlsSslKeyExchangeAlgorithm.DHanon)
                        throw new SecureSocketException(FrgAltDescription.UnexpectedMessage, "Received unexpected Certificate while negotiating anonymous cipher.");
                    break;
                case HshkMessageType.ServerKeyExchange:
                    _serverKeyExchange = h as FrgServerKeyXchange;
                    break;
                case HshkMessageType.CertificateRequest:
                    _serverCertificateRequest = h as HshkCertRequest;
                    break;
                case HshkMessageType.ServerHelloDone:
                    _serverHelloDone = h as FrgServerHelloDone;

                    TlsSslKeyExchangeAlgorithm keyExchange = _serverHello.Cipher.KeyExchangeAlgorithm;
                    // Pending states already set, as after a resumption, mean this ServerHelloDone
                    // does not fit the current exchange.
                    if (PendingReadState != null || PendingWriteState != null)
                        throw new SecureSocketException(FrgAltDescription.UnexpectedMessage, "Received ServerHelloDoneHandshake, but another handshake is already pending.");
                    X509Certificate cert;
                    bool mustDownloadServerKeys;
                    // A missing certificate is allowed only for anonymous DH, which then requires
                    // a ServerKeyExchange.
                    if (_serverCertificate == null)
                    {
                        if (keyExchange != TlsSslKeyExchangeAlgorithm.DHanon)
                            throw new SecureSocketException(FrgAltDescription.UnexpectedMessage, "Received ServerHelloDoneHandshake, but the certificate was not received from the server.");
                        else
                        {
                            cert = null;
                            mustDownloadServerKeys = true;
                        }
                    }
                    else
                    {
                        // The chain is validated against the expected host name before its first
                        // certificate's key is used.
                        VerifyCertificate(Parameters.CommonName, _serverCertificate.Certificates);
                        cert = _serverCertificate.Certificates[0];
                        // Keys must come from ServerKeyExchange unless the suite is plain RSA. RSA
                        // also needs one when the cipher is exportable and the certificate key is
                        // larger than ExportableSize. Example: an exportable suite with a limit of
                        // 512 and a 1024-bit certificate requires a temporary key.
                        mustDownloadServerKeys = _serverHello.Cipher.KeyExchangeAlgorithm != TlsSslKeyExchangeAlgorithm.Rsa ||
                                                  (_serverHello.Cipher.Exportable && cert.KeySize > _serverHello.Cipher.ExportableSize);
                    }

                    AltRsa server_rsa = null;
                    byte[] shared = null;
                    byte[] server_pub = null;
                    // Without ServerKeyExchange the RSA key comes from the certificate. This path
                    // always has a certificate, because anonymous DH forces mustDownloadServerKeys
                    // and so throws first.
                    if (_serverKeyExchange == null)
                    {
                        if (mustDownloadServerKeys)
                            throw new SecureSocketException(FrgAltDescription.HandshakeFailure, "ServerKeyExchangeHandshake message was not sent by the server.");
                        if (cert.Algorithm != X509SignatureAlgorithm.RSA)
                            throw new SecureSocketException(FrgAltDescription.BadCertificate);
                        server_rsa = new AltRsa();
                        System.Security.Cryptography.RSAParameters p = cert.GetRsaParameters();
                        server_rsa.ImportParameters(p);
                    }
                    else
                    {
                        if (!mustDownloadServerKeys)
                            throw new SecureSocketException(FrgAltDescription.HandshakeFailure, "Received unexpected {0}.");
                        // The signature over both randoms is checked only when there is a
                        // certificate; anonymous DH parameters arrive unsigned.
                        if (cert != null &&
                            !_serverKeyExchange.VerifySignature(cert, _clientHello.Random, _serverHello.Random)
                        )
                            throw new SecureSocketException(FrgAltDescription.DecryptError, "Unable to verify ServerKeyExchange signature.");
                        if (keyExchange == TlsSslKeyExchangeAlgorithm.Rsa)
                        {
                            server_rsa = new AltRsa();
                            System.Security.Cryptography.RSAParameters p = _serverKeyExchange.GetRSAParameters();
                            // The temporary key must fit the export limit: the GetSize result is
                            // multiplied by 8 before comparing. Example: a 64-byte modulus gives
                            // 512 and passes a limit of 512.
                            if (_serverHello.Cipher.Exportable && (RndHelper.GetSize(p.Modulus) * 8) > _serverHello.Cipher.ExportableSize)
                                throw new SecureSocketException(FrgAltDescription.ExportRestriction, "Invalid key length for exportable cipher.");
                            server_rsa.ImportParameters(p);
                        }
                        else
                        {
                            // For DH the client imports the server's P, G and Y, takes its own
                            // public value for ClientKeyExchange, and computes the shared secret
                            // from the server's Y.
                            AltDiffieHellmanAlgorithm dh = new AltDiffieHellmanAlgorithm();
                            DiffieHellmanAlgorithmParams p = _serverKeyExchange.GetDHParameters();
                            byte[] serverY = p.Y;
                            dh.ImportParameters(p);
                            server_pub = dh.GetPublicKey();
                            shared = dh.GetSharedSecretKey(serverY);
                            // Trailing zeros are stripped from the shared secret here and on the
                            // server side at ClientKeyExchange, so both ends derive the master
                            // secret from equally trimmed bytes.
                            RndHelper.StripTrailingZeros(ref shared);
                        }
                    }

                    // A CertificateRequest makes the client send a Certificate message, or an
                    // alert, before ClientKeyExchange.
                    if (_serverCertificateRequest != null)
                    {
                        if (_clientCertificate == null)
                        {
                            X509CertificateChain chain = null;
                            try
                            {
                                // The provider receives the owning socket and the server's
                                // acceptable authority names; any exception it throws is wrapped.
                                chain = Parameters.CertificateProvider.GetChain(new CertificateChainProviderRequestInfo(_owner, _serverCertificateRequest.DngNames));
                            }
                            catch (Exception ex)
                            {
                                throw new SecureSocketException("An exception occurred in certificate request handler.", ex);
                            }

                            // A null or empty chain becomes an empty Certificate message instead
                            // of aborting.
                            if (chain != null && chain.Count != 0)
                            {
                                _clientCertificate = new FrgHandshakeCert(chain);
                            }
                            else
                            {
                                _clientCertificate = new FrgHandshakeCert(new X509CertificateChain());
                            }

                        }
                        // An empty list is still sent as a Certificate message at version 0x301 or
                        // later. At 0x300 (SSL 3.0) a NoCertificate warning alert is queued
                        // instead, and Enqueue does not hash it.
                        if (_clientCertificate.Certificates.Count > 0 || _serverHello.ProtocolVersion >= 0x301)
                        {
                            Enqueue(_clientCertificate);
                        }
                        else
                        {
                            FrgAlt alert = new FrgAlt(FrgAltLevel.Warning, FrgAltDescription.NoCertificate);
                            Enqueue(alert);
                        }
                        SendQueue();
                    }

                    // With an RSA key, the client's pre-master secret is encrypted for the server.
                    // Otherwise the DH public value and shared secret are carried in the message.
                    // Either way _clientKeyExchange.Random then seeds the master secret.
                    if (server_rsa != null)
                    {
                        // Built with the version the client offered, not the negotiated one; the
                        // server compares the first two bytes of the decrypted secret with its
                        // ClientHello version.
                        _clientKeyExchange = new HshkClientKeyXchange(_clientHello.ProtocolVersion);
                        _clientKeyExchange.Encrypt(_serverHello.ProtocolVersion, server_rsa);
                    }
                    else
                    {
                        _clientKeyExchange = new HshkClientKeyXchange(_serverHello.ProtocolVersion, server_pub, shared);
                    }
                    Enqueue(_clientKeyExchange);
                    _securityParameters = new HshkSecuritySettings(_serverHello.Cipher, TlsSslConnectionEnd.Client, _clientHello.Random, _serverHello.Random);
                    _securityParameters.DeriveMasterSecret(_clientKeyExchange.Random);
                    _securityParameters.GenerateKeys();

                    // CertificateVerify is sent only after a non-empty client certificate. It
                    // signs _certHash, which at this point covers every handshake message through
                    // ClientKeyExchange.
                    if (_clientCertificate != null && _clientCertificate.Certificates.Count > 0)
                    {
                        byte[] buf = _securityParameters.CalculateCertificateVerifyData(_certHash);
                        byte[] data = _clientCertificate.Certificates[0].ComputeSignature(buf, HashAlgorithmType.MD5SHA1, false);
                        _certHash.Clear(); _certHash = null;
                        HshkCertVerify verify = new HshkCertVerify(data);
                        Enqueue(verify);
                    }

                    // Pending states are installed just before this end's ChangeCipherSpec and
                    // Finished are queued.
                    PendingReadState = _securityParameters.ReadState;
                    PendingWriteState = _securityParameters.WriteState;
                    FragChgCipherSpec clientChangeCipherSpec = new FragChgCipherSpec();
                    Enqueue(clientChangeCipherSpec);
                    // The client's Finished covers the transcript so far. _localHash is then
                    // nulled, so the Finished enqueued next reaches only _remoteHash, which is
                    // used to check the server's Finished.
                    byte[] verifyData = _securityParameters.CalculateVerifyData(_localHash, TlsSslConnectionEnd.Client);
                    _localHash.Clear();_localHash = null;
                    HshkFinished clientFinished = new HshkFinished(verifyData);
                    Enqueue(clientFinished);
                    SendQueue();
                    return;
                case HshkMessageType.CertificateVerify:
                    throw new SecureSocketException(FrgAltDescription.UnexpectedMessage, String.Format("Received {0} from a server.", "CertificateVerify"));
                case HshkMessageType.ClientKeyExchange:
                    throw new SecureSocketException(FrgAltDescription.UnexpectedMessage, String.Format("Received {0} from a server.", "ClientKeyExchange"));
                case HshkMessageType.Finished:
                    HshkFinished serverFinished = h as HshkFinished;
                    // The peer's ChangeCipherSpec must already have promoted the pending read
                    // state. A pending read state that is still set, or a Null current read state,
                    // means it was skipped.
                    if (PendingReadState != null || (ReadState == SecureConnState.Null))
                        throw new SecureSocketException(FrgAltDescription.UnexpectedMessage, "Received Finished, but the preceeding ChangeCipherSpec was missing.");
                    byte[] expectedData = _securityParameters.CalculateVerifyData(_remoteHash, TlsSslConnectionEnd.Server);
                    _remoteHash.Clear();_remoteHash = null;

                    if (!RndHelper.Compare(expectedData, serverFinished.VerifyData))
                        throw new SecureSocketException(FrgAltDescription.DecryptError, "Invalid Finished verify data.");
                    // When resuming, the server has finished first. The client therefore adds the
                    // server's Finished to _localHash, then sends its own ChangeCipherSpec and
                    // Finished over that transcript.
                    if (_abbreviated)
                    {
                        UpdateHash(buffer, offset, count);
                        FragChgCipherSpec resumedChangeCipherSpec = new FragChgCipherSpec();
                        Enqueue(resumedChangeCipherSpec);
                        SendQueue();

                        byte[] resumedVerifyData = _securityParameters.CalculateVerifyData(_localHash, TlsSslConnectionEnd.Client);
                        _localHash.Clear();_localHash = null;
                        HshkFinished resumedFinished = new HshkFinished(resumedVerifyData);
                        Enqueue(resumedFinished);
                        SendQueue();
                    }
                    _cipher = _securityParameters.Cipher;
                    // Empty records are enabled only for CBC ciphers at version 0x301 or lower,
                    // and only when DontSendEmptyRecord is clear.
                    _insertEmptyFragments = ((Parameters.ConnectionSettings & TlsSslConnectionSettings.DontSendEmptyRecord) == 0 && _securityParameters.Cipher.Cbc && (_serverHello.ProtocolVersion <= 0x301));
                    SetSecureState();
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Server side. ClientHello triggers the whole server reply, Certificate and
        /// CertificateVerify authenticate the client, ClientKeyExchange derives keys, and Finished
        /// verifies the client and answers it.
        /// </summary>
        private void OnHandshakeReceivedServer(byte[] buffer, int offset, int count, FrgHandshake h)
        {
            // Receives the CertificateVerify transcript before the CertificateVerify message
            // itself is hashed.
            Md5Sha1HashAlgorithm tempHash = null;

            switch (h.Type)
            {
                case HshkMessageType.HelloRequest:
                case HshkMessageType.Finished:
                    break;
                case HshkMessageType.CertificateVerify:
                    // _certHash is taken out and nulled before UpdateHash, so it stops at the
                    // message just before CertificateVerify, which is what the client signed.
                    tempHash = _certHash;
                    _certHash = null;
                    UpdateHash(buffer, offset, count);
                    break;
                default:
                    UpdateHash(buffer, offset, count);
                    break;
            }

            switch (h.Type)
            {
                case HshkMessageType.HelloRequest:
                    break;
                case HshkMessageType.ClientHello:
                    _clientHello = h as HshkClientHello;

                    byte[] sessionID = null;
                    int pCipher = -1;
                    // A non-empty offered ID found in the cache means resumption, and its ID and
                    // preferred cipher go into ServerHello.
                    if (_clientHello.SessionId.Length > 0)
                    {
                        string id = TlsSslSession.ToStringID(_clientHello.SessionId);
                        _session = TlsSslSession.Find(id);
                        if (_session != null)
                        {
                            _abbreviated = true;
                            sessionID = _session.SessionID;
                            pCipher = _session.PreferredCipher;
                        }
                    }
                    // Otherwise random 32-byte IDs are drawn until one is absent from the cache.
                    // The check and the reservation happen in one locked step, so the chosen ID is
                    // not claimed twice.
                    if (sessionID == null)
                    {
                        sessionID = new byte[32];
                        while (true)
                        {
                            RndHelper.RandomFill(sessionID, 0, 32);
                            string id = TlsSslSession.ToStringID(sessionID);
                            lock (TlsSslSession.SyncRoot)
                            {
                                if (!TlsSslSession.Exists(id))
                                {
                                    TlsSslSession.Allocate(id);
                                    break;
                                }
                            }
                        }
                    }
                    // ServerHello is built from the settings, the client's offer, the session ID
                    // and pCipher, which is -1 when not resuming.
                    _serverHello = new FrgServerHello(Parameters, _clientHello, pCipher, sessionID);
                    Enqueue(_serverHello);
                    SendQueue();

                    // Resumption: keys come from the cached master secret, and the server sends
                    // ChangeCipherSpec and Finished immediately. The client's Finished is checked
                    // later in the Finished case.
                    if (_abbreviated)
                    {
                        _serverCertificate = _session.ServerCertificate;
                        _clientCertificate = _session.ClientCertificate;
                        _securityParameters = new HshkSecuritySettings(_serverHello.Cipher, TlsSslConnectionEnd.Server, _clientHello.Random, _serverHello.Random);
                        _securityParameters.MasterSecret = _session.MasterSecret;
                        _securityParameters.GenerateKeys();
                        PendingReadState = _securityParameters.ReadState;
                        PendingWriteState = _securityParameters.WriteState;
                        FragChgCipherSpec resumedChangeCipherSpec = new FragChgCipherSpec();
                        Enqueue(resumedChangeCipherSpec);
                        SendQueue();

                        byte[] resumedVerifyData = _securityParameters.CalculateVerifyData(_localHash, TlsSslConnectionEnd.Server);
                        _localHash.Clear();_localHash = null;
                        HshkFinished resumedFinished = new HshkFinished(resumedVerifyData);
                        Enqueue(resumedFinished);

                        SendQueue();
                        return;
                    }


                    // Every suite except anonymous DH sends the configured chain.
                    if (_serverHello.Cipher.KeyExchangeAlgorithm != TlsSslKeyExchangeAlgorithm.DHanon)
                    {
                        _serverCertificate = new FrgHandshakeCert(Parameters.CertificateChain);
                        Enqueue(_serverCertificate);
                        SendQueue();
                    }

                    // Reset for each full handshake so keys from an earlier exchange on this
                    // object are not reused.
                    _rsa = null;
                    _dh = null;
                    if (_serverHello.Cipher.KeyExchangeAlgorithm == TlsSslKeyExchangeAlgorithm.Rsa)
                    {
                        // RSA suites send ServerKeyExchange only when the cipher is exportable and
                        // the certificate key is larger than the export limit; otherwise the
                        // client encrypts with the certificate key.
                        if (_serverHello.Cipher.Exportable && Parameters.CertificateChain[0].KeySize > _serverHello.Cipher.ExportableSize)
                        {
                            _rsa = new AltRsa();
                            _rsa.ImportParameters(Parameters.TemporaryRsaParameters);
                            // Only the public part of the temporary key goes into the message,
                            // which is built with the certificate and both randoms for the client
                            // to verify.
                            System.Security.Cryptography.RSAParameters p = _rsa.ExportParameters(false);
                            _serverKeyExchange = new FrgServerKeyXchange(Parameters.CertificateChain[0], p, _clientHello.Random, _serverHello.Random);
                        }
                    }
                    else
                    {
                        // Every non-RSA suite uses ephemeral DH. P and G are cloned from the
                        // settings into a new parameter set, and Y is set to this server's public
                        // value.
                        _dh = new AltDiffieHellmanAlgorithm();
                        DiffieHellmanAlgorithmParams q = new DiffieHellmanAlgorithmParams();
                        q.P = (byte[])Parameters.EphemeralDiffieHellmanParameters.P.Clone();
                        q.G = (byte[])Parameters.EphemeralDiffieHellmanParameters.G.Clone();
                        _dh.ImportParameters(q);
                        q.Y = _dh.GetPublicKey();
                        // Authenticated suites get parameters bound to the certificate and both
                        // randoms; anonymous DH sends them without a certificate.
                        if (_serverHello.Cipher.KeyExchangeAlgorithm != TlsSslKeyExchangeAlgorithm.DHanon)
                        {
                            _serverKeyExchange = new FrgServerKeyXchange(Parameters.CertificateChain[0], q, _clientHello.Random, _serverHello.Random);
                        }
                        else {
                            _serverKeyExchange = new FrgServerKeyXchange(q);
                        }
                    }
                    if (_serverKeyExchange != null)
                    {
                        Enqueue(_serverKeyExchange);
                        SendQueue();
                    }

                    // A CertificateRequest listing the configured authorities is sent unless the
                    // policy forbids client certificates.
                    if (Parameters.CertificatePolicy != TlsSslCertificatePolicy.NoClientCertificate)
                    {
                        HshkCertRequest certificateRequest = new HshkCertRequest(Parameters.Authorities);
                        Enqueue(certificateRequest);
                        SendQueue();
                    }


                    // ServerHelloDone closes the server's messages; the server then waits for the
                    // client's Certificate, ClientKeyExchange, CertificateVerify and Finished.
                    _serverHelloDone = new FrgServerHelloDone();

                    Enqueue(_serverHelloDone);
                    SendQueue();
                    break;
                case HshkMessageType.ServerHello:
                    throw new SecureSocketException(FrgAltDescription.UnexpectedMessage, String.Format("Received {0} from a client.", "ServerHelloHandshake"));
                case HshkMessageType.Certificate:
                    // An empty Certificate message is stored as null. That makes
                    // RequireClientCertificate fail at ClientKeyExchange and makes a later
                    // CertificateVerify fail with BadCertificate.
                    _clientCertificate = h as FrgHandshakeCert;
                    if (Parameters.CertificatePolicy == TlsSslCertificatePolicy.NoClientCertificate)
                        throw new SecureSocketException(FrgAltDescription.UnexpectedMessage);
                    if (_clientCertificate.Certificates.Count == 0)
                        _clientCertificate = null;
                    break;
                case HshkMessageType.CertificateVerify:
                    HshkCertVerify verify = h as HshkCertVerify;
                    if (_clientCertificate == null)
                        throw new SecureSocketException(FrgAltDescription.BadCertificate);
                    // _securityParameters exists here because ClientKeyExchange, which comes
                    // before CertificateVerify, created it. The signature is checked against the
                    // first certificate before the chain goes to the validator without a host
                    // name.
                    byte[] buf = _securityParameters.CalculateCertificateVerifyData(tempHash);
                    if (!_clientCertificate.Certificates[0].VerifySignature(buf, HashAlgorithmType.MD5SHA1, verify.Signature))
                        throw new SecureSocketException(FrgAltDescription.BadCertificate);
                    VerifyCertificate(null, _clientCertificate.Certificates);
                    break;
                case HshkMessageType.ClientKeyExchange:
                    _clientKeyExchange = h as HshkClientKeyXchange;
                    // RequireClientCertificate is enforced here, since the client's Certificate,
                    // if any, precedes ClientKeyExchange.
                    if (Parameters.CertificatePolicy == TlsSslCertificatePolicy.RequireClientCertificate && _clientCertificate == null)
                        throw new SecureSocketException(FrgAltDescription.CertificateUnknown);

                    byte[] pre_master_secret;

                    // Every non-RSA suite, anonymous DH included, combines the client's public
                    // value Yc with the _dh created at ClientHello.
                    if (_serverHello.Cipher.KeyExchangeAlgorithm != TlsSslKeyExchangeAlgorithm.Rsa)
                    {
                        try
                        {
                            byte[] yc = _clientKeyExchange.GetYc();
                            pre_master_secret = _dh.GetSharedSecretKey(yc);
                            RndHelper.StripTrailingZeros(ref pre_master_secret);
                        }
                        catch
                        {
                            // Any failure becomes a null secret, which is replaced below by random
                            // bytes.
                            pre_master_secret = null;
                        }
                    }
                    else
                    {
                        try
                        {
                            // Decrypts with the certificate key when no temporary RSA key was
                            // sent; otherwise _rsa is used and then cleared.
                            if (_serverKeyExchange == null)
                                _clientKeyExchange.Decrypt(_serverHello.ProtocolVersion, _serverCertificate.Certificates[0]);
                            else
                            {
                                _clientKeyExchange.Decrypt(_serverHello.ProtocolVersion, _rsa);
                                _rsa.Clear();
                            }
                            pre_master_secret = _clientKeyExchange.Random;
                        }
                        catch
                        {
                            pre_master_secret = null;
                        }
                        if (pre_master_secret != null)
                        {
                            // A decrypted secret that is not 48 bytes is wiped and discarded. So
                            // is one whose first two bytes differ from the ClientHello version,
                            // unless IgnoreClientVersion is set. Example: version 0x301 needs
                            // bytes 0x03 0x01, since (3 << 8) + 1 = 0x301.
                            if (pre_master_secret.Length != 48)
                            {
                                Array.Clear(pre_master_secret, 0, pre_master_secret.Length);
                                pre_master_secret = null;
                            }
                            else if ((Parameters.ConnectionSettings & TlsSslConnectionSettings.IgnoreClientVersion) == 0)
                            {
                                int p = (pre_master_secret[0] << 8) + pre_master_secret[1];
                                if (p != _clientHello.ProtocolVersion)
                                {
                                    Array.Clear(pre_master_secret, 0, pre_master_secret.Length);
                                    pre_master_secret = null;
                                }
                            }
                        }
                    }
                    // Every failure path ends with a random 48-byte secret, so no error is raised
                    // at this step. The client's Finished, computed from its own secret, will not
                    // match, and the check there fails.
                    if (pre_master_secret == null)
                    {
                        pre_master_secret = new byte[48];
                        RndHelper.RandomFill(pre_master_secret, 0, 48);
                    }
                    _securityParameters = new HshkSecuritySettings(_serverHello.Cipher, TlsSslConnectionEnd.Server, _clientHello.Random, _serverHello.Random);
                    _securityParameters.DeriveMasterSecret(pre_master_secret);
                    _securityParameters.GenerateKeys();
                    // Pending states wait for the client's ChangeCipherSpec to promote the read
                    // side.
                    PendingReadState = _securityParameters.ReadState;
                    PendingWriteState = _securityParameters.WriteState;
                    break;
                case HshkMessageType.Finished:
                    HshkFinished clientFinished = h as HshkFinished;
                    // The client's ChangeCipherSpec must already have promoted the pending read
                    // state before its Finished is accepted.
                    if (PendingReadState != null || ReadState == SecureConnState.Null)
                        throw new SecureSocketException(FrgAltDescription.UnexpectedMessage, "Received Finished, but the preceeding ChangeCipherSpec was missing.");
                    byte[] verifyData = _securityParameters.CalculateVerifyData(_remoteHash, TlsSslConnectionEnd.Client);
                    _remoteHash.Clear(); _remoteHash = null;
                    if (!RndHelper.Compare(verifyData, clientFinished.VerifyData))
                        throw new SecureSocketException(FrgAltDescription.DecryptError, "Invalid Finished verify data.");
                    // In a full handshake the server replies after verifying: ChangeCipherSpec,
                    // then a Finished over _localHash with the client's Finished added. When
                    // resuming, both were already sent after ServerHello.
                    if (!_abbreviated)
                    {
                        FragChgCipherSpec changeCipherSpec = new FragChgCipherSpec();
                        Enqueue(changeCipherSpec);
                        SendQueue();

                        UpdateHash(buffer, offset, count);
                        verifyData = _securityParameters.CalculateVerifyData(_localHash, TlsSslConnectionEnd.Server);
                        _localHash.Clear(); _localHash = null;
                        HshkFinished serverFinished = new HshkFinished(verifyData);
                        Enqueue(serverFinished);
                        SendQueue();
                    }
                    _cipher = _securityParameters.Cipher;
                    _insertEmptyFragments = ((Parameters.ConnectionSettings & TlsSslConnectionSettings.DontSendEmptyRecord) == 0 && _securityParameters.Cipher.Cbc && (_serverHello.ProtocolVersion <= 0x301));
                    // Only new full sessions are cached, keyed by the string form of the session
                    // ID, and only while NoCache is clear.
                    if (!_abbreviated && (Parameters.ConnectionSettings & TlsSslConnectionSettings.NoCache) == 0)
                    {
                        string id;
                        lock (TlsSslSession.SyncRoot)
                        {
                            id = TlsSslSession.ToStringID(_serverHello.SessionId);
                            TlsSslSession.Add(id, new TlsSslSession(id, _serverHello.SessionId, _securityParameters.MasterSecret, _serverCertificate, _clientCertificate, _serverHello.CipherID));
                        }
                    }
                    SetSecureState();
                    break;
            }
        }

        /// <summary>
        /// Feeds the same bytes to every transcript that is still live. Null transcripts are
        /// skipped, which is how a transcript stops growing once its check has been computed.
        /// </summary>
        private void UpdateHash(byte[] buffer, int offset, int count)
        {
            if (_localHash != null)
            {
                _localHash.TransformBlock(buffer, offset, count, buffer, offset);
            }

            if (_remoteHash != null)
            {
                _remoteHash.TransformBlock(buffer, offset, count, buffer, offset);
            }

            if (_certHash != null)
            {
                _certHash.TransformBlock(buffer, offset, count, buffer, offset);
            }
        }

        /// <summary>
        /// Asks the configured validator about a chain and turns any verdict other than OK into a
        /// matching alert and exception. Validator exceptions, and a null chain caught by the Count
        /// access, are wrapped in SecureSocketException. Client chains are passed with a null name.
        /// </summary>
        private void VerifyCertificate(string commonName, X509CertificateChain certificate)
        {
            TlsSslCertificateAcceptance accepted;

            try
            {
                int _ = certificate.Count; // Null reference check
                accepted = Parameters.CertificateValidator.Validate(new CertificateValidatorRequestInfo(_owner, commonName, certificate));
            }
            catch (Exception ex)
            {
                throw new SecureSocketException("An exception occurred in certificate verifier.", ex);
            }

            if (accepted != TlsSslCertificateAcceptance.OK)
            {
                String msg;
                FrgAltDescription alert;
                switch (accepted)
                {
                    case TlsSslCertificateAcceptance.BadCertificate:
                        msg = "Server's certificate was rejected by the verifier because it is bad.";
                        alert = FrgAltDescription.BadCertificate;
                        break;
                    case TlsSslCertificateAcceptance.UnsupportedCertificate:
                        msg = "Server's certificate was rejected by the verifier because it is unsuported.";
                        alert = FrgAltDescription.UnsupportedCertificate;
                        break;
                    case TlsSslCertificateAcceptance.CertificateRevoked:
                        msg = "Server's certificate was rejected by the verifier because it is revoked.";
                        alert = FrgAltDescription.CertificateRevoked;
                        break;
                    case TlsSslCertificateAcceptance.CertificateExpired:
                        msg = "Server's certificate was rejected by the verifier because it has expired.";
                        alert = FrgAltDescription.CertificateExpired;
                        break;
                    case TlsSslCertificateAcceptance.UnknownChainOrAuthority:
                        msg = "Server's certificate was rejected by the verifier because of an unknown certificate authority.";
                        // At version 0x300 an unknown authority is reported as CertificateUnknown,
                        // because UnknownCA is used only for later versions.
                        alert = _serverHello.ProtocolVersion == 0x300 ? FrgAltDescription.CertificateUnknown : FrgAltDescription.UnknownCA;
                        break;
                    case TlsSslCertificateAcceptance.NameMismatch: {
                            // Falls back to "(n/a)" when the chain is empty or the first
                            // certificate has no common name.
                            string nm = (certificate.Count > 0 ? certificate[0].CommonName : null) ?? "(n/a)";
                            msg = string.Format("Server's certificate was rejected by the verifier because the certificate's common name '{0}' does not match the hostname '{1}'.", nm, commonName);
                            alert = FrgAltDescription.CertificateUnknown;
                        }
                        break;
                    default:
                        msg = "Server's certificate was rejected by the verifier because of other problem.";
                        alert = FrgAltDescription.CertificateUnknown;
                        break;
                }
                throw new SecureSocketException(alert, msg);
            }
        }

        public TlsSslCipher Cipher
        {
            get
            {
                return _cipher;
            }
        }

        public X509CertificateChain ClientCertificate
        {
            get
            {
                // Reads the field once into a local so the null check and the access use the same
                // reference.
                FrgHandshakeCert cert = _clientCertificate;
                return cert != null ? cert.Certificates : null;
            }
        }

        public X509CertificateChain ServerCertificate
        {
            get
            {
                FrgHandshakeCert cert = _serverCertificate;
                return cert != null ? cert.Certificates : null;
            }
        }

        /// <summary>
        /// Returns the string form of the negotiated session ID, or null when caching is off, the
        /// handshake has not completed (_cipher null), or the ID is empty. It also adds the session
        /// to the cache when absent, because in this class the Finished handler caches sessions
        /// only on the server side.
        /// </summary>
        public string SessionID
        {
            get
            {
                if ((Parameters.ConnectionSettings & TlsSslConnectionSettings.NoCache) != 0)
                {
                    return null;
                }

                if (_cipher == null)
                {
                    return null;
                }

                if (_serverHello == null)
                {
                    return null;
                }

                if (_serverHello.SessionId.Length == 0)
                {
                    return null;
                }
                // Checking for the entry and adding it happen under one lock, so repeated reads
                // add the session only once.
                string id = TlsSslSession.ToStringID(_serverHello.SessionId);
                lock (TlsSslSession.SyncRoot)
                {
                    if (!TlsSslSession.Exists(id))
                    {
                        TlsSslSession.Add(id, new TlsSslSession(id, _serverHello.SessionId, _securityParameters.MasterSecret, _serverCertificate, _clientCertificate, _serverHello.CipherID));
                    }
                }
                return id;
            }
        }
    }
}
