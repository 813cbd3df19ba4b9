/*
 * A four-way support state. No is zero, so it is the default.
 */
namespace Quatezo.Net {
	internal enum SupportStates {
		No,
		Yes,
		Unknown,
		NotSupported
	}
}
