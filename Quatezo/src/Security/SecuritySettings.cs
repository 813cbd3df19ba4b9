using System.Security.Cryptography;

namespace Quatezo.Security
{
	/// <summary>
	/// Process-wide cryptography settings.
	/// </summary>
	public static class SecuritySettings
	{
		private static bool _fipsAlgorithmsOnly = CryptoConfig.AllowOnlyFipsAlgorithms;

		/// <summary>
		/// When set, signatures are made and checked by the framework's providers rather than the
		/// library's own (AltRsa, AltDsa). It starts from the system's FIPS policy.
		/// </summary>
		public static bool FipsAlgorithmsOnly
		{
			get { return _fipsAlgorithmsOnly; }
			set { _fipsAlgorithmsOnly = value; }
		}
	}
}
