namespace Quatezo.Net
{
	/// <summary>
	/// The algorithms a session may agree on; each flag set allows the algorithms of that family
	/// that SshCom knows (see SshCom.KexNames and SshCom.Allowed).
	/// </summary>
	internal class SshSecuritySettings
	{
		private bool _compression;
		private SshHostKeyAlgorithm _hostKeyAlgorithms = SshHostKeyAlgorithm.Auto;
		private KeyExchangeAlgorithm _keyExchangeAlgorithms = KeyExchangeAlgorithm.Any;
		private SshMacAlgorithm _macAlgorithms = SshMacAlgorithm.Any;
		private SshEncryption _encryptionAlgorithms = SshEncryption.Auto;

		public SshSecuritySettings()
		{
		}

		/// <summary>
		/// Asks for zlib compression. Only "none" is offered: the framework's DeflateStream
		/// cannot flush a packet's worth of data on its own (Mono's writes nothing until it is
		/// closed), which SSH's zlib needs.
		/// </summary>
		public bool Compression
		{
			get { return _compression; }
			set { _compression = value; }
		}

		public SshHostKeyAlgorithm AllowedHostKeyAlgorithms
		{
			get { return _hostKeyAlgorithms; }
			set { _hostKeyAlgorithms = value; }
		}

		public KeyExchangeAlgorithm AllowedKeyExchangeAlgorithms
		{
			get { return _keyExchangeAlgorithms; }
			set { _keyExchangeAlgorithms = value; }
		}

		public SshMacAlgorithm AllowedMacAlgorithms
		{
			get { return _macAlgorithms; }
			set { _macAlgorithms = value; }
		}

		public SshEncryption AllowedEncryptionAlgorithms
		{
			get { return _encryptionAlgorithms; }
			set { _encryptionAlgorithms = value; }
		}
	}
}
