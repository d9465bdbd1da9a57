// Stand-in for VRSInfo.dll of the scanner driver software ("VRS") in the driver's install folder (bin/VRS/).
// Callers only read its version resource (5.0, set in VRSInfo.csproj: fully compatible); the driver's interface
// itself is the Galtarix.VrsInfo stand-in.
namespace VRSInfo
{
	internal static class VersionInfo
	{
		internal const string Version = "5.0.0.0";
	}
}
