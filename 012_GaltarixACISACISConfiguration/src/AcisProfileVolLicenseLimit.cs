/*
 * Holds one volume license limit for a site profile: a license ID, a period, a periodic limit and
 * an absolute limit. An instance can be built empty, from values, by copying another, or from a
 * recordset row, and Update writes it into a recordset row tied to a given profile.
 */
using System;
using Galtarix.RENLETEC.Log;

namespace Galtarix.ACIS.ACISConfiguration
{
    public class AcisProfileVolLicenseLimit
    {
        private int m_nLicenseID;

        /// <summary>
        /// Stays -1 until a constructor or the Period setter assigns a real period.
        /// </summary>
        private ACLicDefsLib.ACLicPeriodEnumTag m_ePeriod = (ACLicDefsLib.ACLicPeriodEnumTag)(-1);

        private int m_nPeriodicLimit;

        private int m_nAbsoluteLimit;

        public AcisProfileVolLicenseLimit()
        {
        }

        [CLSCompliant(false)]
        public AcisProfileVolLicenseLimit(int nLicenseID, ACLicDefsLib.ACLicPeriodEnumTag ePeriod, int nPeriodicLimit, int nAbsoluteLimit)
        {
            m_nLicenseID = nLicenseID;
            m_ePeriod = ePeriod;
            m_nPeriodicLimit = nPeriodicLimit;
            m_nAbsoluteLimit = nAbsoluteLimit;
        }

        /// <summary>
        /// Copies all four values; a null argument throws NullReferenceException.
        /// </summary>
        public AcisProfileVolLicenseLimit(AcisProfileVolLicenseLimit oProfileVolumeLicenseLimit)
        {
            m_nLicenseID = oProfileVolumeLicenseLimit.LicenseID;
            m_ePeriod = oProfileVolumeLicenseLimit.Period;
            m_nPeriodicLimit = oProfileVolumeLicenseLimit.PeriodicLimit;
            m_nAbsoluteLimit = oProfileVolumeLicenseLimit.AbsoluteLimit;
        }

        /// <summary>
        /// Reads only the four value columns. The row's own ID and profile ID are not kept, so
        /// Update later writes fresh ones.
        /// </summary>
        internal AcisProfileVolLicenseLimit(IKdoLib.IKdoRecordset oRds)
        {
            m_nLicenseID = oRds.get_FieldValueLong(AcisConstant.VolLicenseLimit_Fld_LicenseID.FieldName);
            m_ePeriod = (ACLicDefsLib.ACLicPeriodEnumTag)oRds.get_FieldValueLong(AcisConstant.VolLicenseLimit_Fld_Period.FieldName);
            m_nPeriodicLimit = oRds.get_FieldValueLong(AcisConstant.VolLicenseLimit_Fld_PeriodicLimit.FieldName);
            m_nAbsoluteLimit = oRds.get_FieldValueLong(AcisConstant.VolLicenseLimit_Fld_AbsoluteLimit.FieldName);
        }

        /// <summary>
        /// Each call stamps a new ID from AcisConstant.NewGuid along with the given profile's
        /// ProfileID, so writing the same object into two rows gives each row a different ID. The
        /// period is written as its enum value.
        /// </summary>
        internal void Update(IKdoLib.IKdoRecordset oRds, AcisSiteProfile oProfile)
        {
            oRds.set_FieldValue(AcisConstant.VolLicenseLimit_Fld_ID.FieldName, AcisConstant.NewGuid());
            oRds.set_FieldValue(AcisConstant.VolLicenseLimit_Fld_ProfileID.FieldName, oProfile.ProfileID);
            oRds.set_FieldValue(AcisConstant.VolLicenseLimit_Fld_LicenseID.FieldName, m_nLicenseID);
            oRds.set_FieldValue(AcisConstant.VolLicenseLimit_Fld_Period.FieldName, m_ePeriod);
            oRds.set_FieldValue(AcisConstant.VolLicenseLimit_Fld_PeriodicLimit.FieldName, m_nPeriodicLimit);
            oRds.set_FieldValue(AcisConstant.VolLicenseLimit_Fld_AbsoluteLimit.FieldName, m_nAbsoluteLimit);
        }

        public int LicenseID
        {
            get
            {
                return m_nLicenseID;
            }
            set
            {
                m_nLicenseID = value;
            }
        }

        [CLSCompliant(false)]
        public ACLicDefsLib.ACLicPeriodEnumTag Period
        {
            get
            {
                return m_ePeriod;
            }
            set
            {
                m_ePeriod = value;
            }
        }

        public int PeriodicLimit
        {
            get
            {
                return m_nPeriodicLimit;
            }
            set
            {
                m_nPeriodicLimit = value;
            }
        }

        public int AbsoluteLimit
        {
            get
            {
                return m_nAbsoluteLimit;
            }
            set
            {
                m_nAbsoluteLimit = value;
            }
        }
    }
}
