/*
 * One-byte SCP control codes, where success, warning and fatal error are 0, 1 and 2.
 */
namespace Quatezo.Net {
	internal enum ScpCommand : byte {
		[UltimateEntity]
		CreateDirectory = 68,
		[UltimateEntity]
		CreateFile = 67,
		[UltimateEntity]
		FinishDirectory = 69,
		[UltimateEntity]
		SetFatalError = 2,
		[UltimateEntity]
		SetSuccess = 0,
		[UltimateEntity]
		SetTime = 84,
		[UltimateEntity]
		SetWarning = 1
	}
}
