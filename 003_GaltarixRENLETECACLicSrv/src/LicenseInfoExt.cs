/*
 * Builds a serializable view of an implementation-side license record. The base class receives the
 * source object. The two non-expirable volume figures are read once into fields, and each
 * expirable volume, fetched by index, is wrapped in a LicExpirableVolume. The three properties
 * only return these stored values.
 */
using System;
using ACLicInf;
using Galtarix.ACLicImpLib;

#pragma warning disable 1591

namespace Galtarix.RENLETEC.ACLicSrv
{
  [Serializable]
  internal class LicenseInfoExt : LicenseInfo, ILicenseInfoExt
  {
    private int m_nNonExpirableAbsoluteVolumeMax;
    private int m_nNonExpirableAbsoluteVolumeCurrent;
    private IExpirableVolume[] m_arrExpirableVolumes;


    internal LicenseInfoExt(ILicenseInfoImp oLicInfo)
      : base(oLicInfo)
    {
      m_nNonExpirableAbsoluteVolumeMax = oLicInfo.NonExpirableAbsoluteVolumeMax;
      m_nNonExpirableAbsoluteVolumeCurrent = oLicInfo.NonExpirableAbsoluteVolumeCurrent;

      // A count of zero leaves an empty array rather than null.
      int nCount = oLicInfo.GetExpirableVolumeCount();
      m_arrExpirableVolumes = new LicExpirableVolume[nCount];
      for(int i=0; i<nCount; i++)
      {
        IExpirableVolumeImp oEx = oLicInfo.GetExpirableVolumeFromIndex(i);
        m_arrExpirableVolumes[i] = new LicExpirableVolume(oEx);
      }
    }

    #region ILicenseInfoExt Implementation
    #region ILicenseInfoExt Members

    public IExpirableVolume[] ExpirableVolumes
    {
      get
      {
        return m_arrExpirableVolumes;
      }
    }

    public int NonExpirableAbsoluteVolumeCurrent
    {
      get
      {
        return m_nNonExpirableAbsoluteVolumeCurrent;
      }
    }

    public int NonExpirableAbsoluteVolumeMax
    {
      get
      {
        return m_nNonExpirableAbsoluteVolumeMax;
      }
    }
    #endregion
    #endregion
  }
}
