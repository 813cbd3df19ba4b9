/*
 * The two directions of an SCP transfer: sink and source.
 */
namespace Quatezo.Net {
	internal enum ScpTransferMode {
		[UltimateEntity]
		Sink,
		[UltimateEntity]
		Source
	}
}
