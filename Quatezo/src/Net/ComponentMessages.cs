namespace Quatezo.Net {
	/// <summary>
	/// Stores common error strings.
	/// </summary>
	internal static class ComponentMessages {
		/// <summary>
		/// Error message for providing an empty hosts.
		/// </summary>
		public const string ArgumentEmptyHost = "Hostname cannot be empty.";

		/// <summary>
		/// Error message for providing an empty path.
		/// </summary>
		public const string ArgumentEmptyPath = "Path cannot be empty.";

		/// <summary>
		/// Error message for providing an empty string.
		/// </summary>
		public const string ArgumentEmptyString = "String cannot have zero length.";

		/// <summary>
		/// Error message for providing an path comprised entirely of illegal characters.
		/// </summary>
		public const string ArgumentIllegalPath = "Illegal characters in path.";

		/// <summary>
		/// Error message for providing an invalid hosts.
		/// </summary>
		public const string ArgumentInvalidHostname = "Hostname is invalid.";

		/// <summary>
		/// Error message for providing a null hosts.
		/// </summary>
		public const string ArgumentNullHostname = "Hostname cannot be null.";

		/// <summary>
		/// Error message for providing a null path.
		/// </summary>
		public const string ArgumentNullPath = "Path cannot be null.";

		/// <summary>
		/// Error message for providing a null stream.
		/// </summary>
		public const string ArgumentNullStream = "Stream cannot be null.";

		/// <summary>
		/// Error message for providing an integral argument outside of its valid range of values.
		/// </summary>
		public const string ArgumentOutOfRange = "Argument is out of range of valid values.";

		/// <summary>
		/// Error message for providing a port number &lt; IPEndPoint.MinPort or &gt; IPEndPoint.MaxPort.
		/// </summary>
		public const string ArgumentPortOutOfRange = "Port is out of range of valid values.";

		/// <summary>
		/// Error message for providing a timeout less than 0 or greater than <see cref="System.Int32.MaxValue"/> seconds.
		/// </summary>
		public const string ArgumentTimeoutOutOfRange = "Timeout is out of range of valid values.";

		/// <summary>
		/// Async callback exception message.
		/// </summary>
		public const string AsyncCallException = "Asynchronous call exception.";

		/// <summary>
		/// Error message fore trying to end an asynchronous operation that has already ended.
		/// </summary>
		public const string EndAlreadyCalled = "End{0} can only be called once for each asynchronous operation.";

		/// <summary>
		/// Error for trying to call a non-existing method asynchronously.
		/// </summary>
		public const string InvalidAsyncCall = "Unable to asynchronously call non-existant method {0}.";

		/// <summary>
		/// Error message for receiving an IAsyncResult object indicating that it was not obtained via Begin().
		/// </summary>
		public const string InvalidEndCall = "The IAsyncResult object supplied to End{0} was not returned from the corresponding Begin{0} method on this class.";

		/// <summary>
		/// Error message for an aborted operation.
		/// </summary>
		public const string OperationWasAborted = "The operation was aborted.";

		/// <summary>
		/// Error message indicating requirement for target host name while authentication is based on GSSAPI.
		/// </summary>
		public const string TargetHostNameNotSpecified = "Target host name needs to be specified for GSSAPI authentication.";

	}
}
