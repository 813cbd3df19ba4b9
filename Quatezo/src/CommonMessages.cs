namespace Quatezo
{
    /// <summary>
    /// The Quatezo.CommonMessages class
    /// Contains common messages used in exception texts.
    /// </summary>
    internal static class CommonMessages
    {
        /// <summary>
        /// The {0} placeholder takes the operation name, so End and Begin are prefixed to form both
        /// method names.
        /// </summary>
        public const string EndAlreadyCalled = "End{0} can only be called once for each asynchronous operation.";
        public const string InvalidAsyncCall = "Unable to asynchronously call non-existant method {0}.";
        /// <summary>
        /// Passing "Read" yields "EndRead" and "BeginRead".
        /// </summary>
        public const string InvalidEndCall = "The IAsyncResult object supplied to End{0} was not returned from the corresponding Begin{0} method on this class.";
    }
}
