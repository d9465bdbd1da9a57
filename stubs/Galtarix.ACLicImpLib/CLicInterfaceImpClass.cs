// Stand-in for Galtarix.ACLicImpLib, the COM interop of the licence engine behind the licence server:
// CLicInterfaceImpClass (start-up, flush, shutdown, licence checks and requests, remote clients) and the licence
// information interfaces ILicenseInfoImp / IExpirableVolumeImp. This engine holds no licences: it initialises,
// flushes and disposes, reports no remote clients and no serial number, and refuses every feature and volume check,
// request and release with a COMException whose HRESULT low word is the engine error (ACLicImpErrEnumTag). It never grants.
using System;
using System.Runtime.InteropServices;
using Galtarix.ACLicDefsLib;

namespace Galtarix.ACLicImpLib
{
    public interface IExpirableVolumeImp
    {
        int VolumeMax { get; }
        DateTime Expires { get; }
        int VolumeCurrent { get; }
    }

    public interface ILicenseInfoImp
    {
        int ID { get; }
        string Name { get; }
        int FeatureCountMax { get; }
        int PeriodicVolumeTime { get; }
        int PeriodicVolumeMax { get; }
        int AbsoluteVolumeMax { get; }
        DateTime Expires { get; }
        int FeatureCountCurrent { get; }
        int PeriodicVolumeCurrent { get; }
        DateTime PeriodStart { get; }
        int AbsoluteVolumeCurrent { get; }
        bool SystemLicense { get; }
        int NonExpirableAbsoluteVolumeMax { get; }
        int NonExpirableAbsoluteVolumeCurrent { get; }
        int GetExpirableVolumeCount();
        IExpirableVolumeImp GetExpirableVolumeFromIndex(int nIndex);
    }

    public class CLicInterfaceImpClass
    {
        // FACILITY_ITF severity-error HRESULT; the low word carries the engine error.
        private const int cm_nHResultBase = unchecked((int)0x80040000);

        // No licence counters are held, so starting, flushing and shutting down have nothing to load or write.
        public void Init()
        {
        }

        public void Dispose()
        {
        }

        // No background flush can fail, so there is no error to rethrow.
        public void CheckForBackgroundException()
        {
        }

        public void BackgroundFlush()
        {
        }

        public string GetDisplayAscentSerialNumber()
        {
            // No licence is installed, so there is no serial number.
            return "";
        }

        public void CheckFeatureLicense(int nLicenseID, ref int nChallenge)
        {
            throw NoLicense(nLicenseID);
        }

        public int GetLicenseEquivalencyID(int nLicenseID)
        {
            // No licence belongs to an equivalency group.
            return -1;
        }

        public int UpgradeEquivalentFeatureLicense(int nLicenseID, int nCurrentLicense, ref int nChallenge)
        {
            throw NoLicense(nLicenseID);
        }

        public void RequestFeatureLicense(int nLicenseID, ref int nChallenge)
        {
            throw NoLicense(nLicenseID);
        }

        public void ReleaseFeatureLicense(int nLicenseID)
        {
            throw NoLicense(nLicenseID);
        }

        public void RequestClusteredFeatureLicenses(int nLicenseID, int nCount, ref int nChallenge)
        {
            throw NoLicense(nLicenseID);
        }

        public void ReleaseClusteredFeatureLicenses(int nLicenseID, int nCount, ref int nChallenge)
        {
            throw NoLicense(nLicenseID);
        }

        public int GetRemoteClientCount()
        {
            return 0;
        }

        public void GetRemoteClientInfo(int nIndex, ref string strHostKey, ref string strHostName, ref string strReserved)
        {
            throw new ArgumentOutOfRangeException("nIndex", nIndex, "There is no remote client.");
        }

        public int GetRemoteClientFeatureCount(string strHostKey, string strReserved)
        {
            throw new ArgumentException("Unknown remote client: " + strHostKey, "strHostKey");
        }

        public void GetRemoteClientFeature(string strHostKey, string strReserved, int nIndex, ref int nLicenseID, ref int nVolume)
        {
            throw new ArgumentException("Unknown remote client: " + strHostKey, "strHostKey");
        }

        private static COMException NoLicense(int nLicenseID)
        {
            return Error(ACLicImpErrEnumTag.kernelNoLicenseFound, "No licence found for licence " + nLicenseID + ".");
        }

        private static COMException Error(ACLicImpErrEnumTag eError, string strMessage)
        {
            return new COMException(strMessage, cm_nHResultBase | (int)eError);
        }
    }
}
