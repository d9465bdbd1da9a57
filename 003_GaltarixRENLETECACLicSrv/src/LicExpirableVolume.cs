/*
 * Holds a fixed snapshot of a volume limit, its expiry time and the current usage, copied once
 * from an IExpirableVolumeImp and exposed read-only through IExpirableVolume; the Serializable
 * attribute lets the snapshot be serialized as a whole.
 */
using System;
using ACLicInf;
using Galtarix.ACLicImpLib;

namespace Galtarix.RENLETEC.ACLicSrv
{
    [Serializable()]
    class LicExpirableVolume : IExpirableVolume
    {
        /// <summary>
        /// The three values are copied into fields here, so later changes to the source object are
        /// not reflected in this instance.
        /// </summary>
        internal LicExpirableVolume(IExpirableVolumeImp oExpirableVolume)
        {
            m_nVolumeMax = oExpirableVolume.VolumeMax;
            m_dtmExpires = oExpirableVolume.Expires;
            m_nVolumeCurrent = oExpirableVolume.VolumeCurrent;
        }

        public int VolumeMax
        {
            get
            {
                return m_nVolumeMax;
            }
        }

        public DateTime Expires
        {
            get
            {
                return m_dtmExpires;
            }
        }

        public int VolumeCurrent
        {
            get
            {
                return m_nVolumeCurrent;
            }
        }

        private int m_nVolumeMax;
        private DateTime m_dtmExpires;
        private int m_nVolumeCurrent;
    }
}
