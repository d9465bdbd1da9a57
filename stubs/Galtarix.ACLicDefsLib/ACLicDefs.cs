// Stand-in for Galtarix.ACLicDefsLib, the type library of the licence engine's COM definitions: the engine's error
// codes (the low word of the HRESULT of each COMException it raises, in the 8000-9999 range that the licence server
// translates), the licence types the licence server asks for, and the volume period type.
namespace Galtarix.ACLicDefsLib
{
    public enum ACLicImpErrEnumTag
    {
        kernelInvalidResource = 8001,
        kernelOaClassRegistration = 8002,
        kernelNoLicenseKeys = 8003,
        kernelNoLicenseFound = 8004,
        kernelFeatureNotActivated = 8005,
        kernelMaxSessionsExceeded = 8006,
        kernelLicenseKeyHasBeenReleased = 8007,
        LicServerRemoteContextsPolicyStopsThis = 8008,
        ACLIC_SERV_ERR_SERVERDOTNETERROR = 8009,
        ACLIC_SERV_ERR_SERVERNOTDOTNETERROR = 8010
    }

    public enum ACLicTypeEnumTag
    {
        kalksUnlimitedMultiUser = 1,
        kalksUnlimitedMultiUserUpgradeDleNet = 2
    }

    // The period of a periodic volume licence; the callers only store and cast it.
    public enum ACLicPeriodEnumTag
    {
    }
}
