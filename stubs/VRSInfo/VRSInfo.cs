// Stand-in for VRSInfo.dll of the scanner driver software ("VRS") in the driver's install folder (bin/VRS/).
// Callers only read its version resource (5.0, set in VRSInfo.csproj: fully compatible), so it holds no code;
// the driver's interface itself is the Galtarix.VrsInfo stand-in.
