/*
 * A three-way state. No is zero, so it is the default.
 */
namespace Quatezo.Net {
	internal enum YesNoUnknownState {
		No,
		Yes,
		Unknown
	}
}
