/*
 * Holds a profile's polling settings: a central control flag, a polling start time, and five
 * integers for intervals and retry counts. Fields start at defaults taken from AcisConstant. The
 * internal constructor reads them from a profile recordset, and Update writes them back under the
 * same field names. The copy constructor and CompareTo let callers copy a set of settings and test
 * two sets for equality field by field.
 */
using System;
using Galtarix.RENLETEC.Log;

namespace Galtarix.ACIS.ACISConfiguration
{
    /// <summary>
    /// Summary description for AcisPolling.
    /// </summary>
    public class AcisPolling
    {
        public AcisPolling()
        {
        }

        /// <summary>
        /// Sets defaults first, then overwrites every field from the recordset. CentralControl is
        /// read as a short, and any nonzero value counts as true, so both 1 and -1 give true.
        /// </summary>
        internal AcisPolling(IKdoLib.IKdoRecordset oRecordset)
        {
            m_bCentralControl = Convert.ToBoolean(AcisConstant.Profile_Fld_CentralControl.DefaultValue);
            m_dtmRSAPollingStart = (DateTime)AcisConstant.GetNullValue(AcisConstant.DataTypeT.DATETIME);
            m_nRSAPollingInterval = Convert.ToInt32(AcisConstant.Profile_Fld_RSAPollingInterval.DefaultValue);
            m_nRSARetryUpto = Convert.ToInt32(AcisConstant.Profile_Fld_RSARetryUpto.DefaultValue);
            m_nRSARetryInterval = Convert.ToInt32(AcisConstant.Profile_Fld_RSARetryInterval.DefaultValue);
            m_nRSAStatusPollingInterval = Convert.ToInt32(AcisConstant.Profile_Fld_RSAStatusPollingInterval.DefaultValue);
            m_nInteractivePollingInterval = Convert.ToInt32(AcisConstant.Profile_Fld_InteractivePollingInterval.DefaultValue);

            m_bCentralControl = (oRecordset.get_FieldValueShort(AcisConstant.Profile_Fld_CentralControl.FieldName) != 0);
            m_dtmRSAPollingStart = AcisConstant.GetDateTimeField(oRecordset, AcisConstant.Profile_Fld_RSAPollingStart.FieldName);
            m_nRSAPollingInterval = oRecordset.get_FieldValueLong(AcisConstant.Profile_Fld_RSAPollingInterval.FieldName);
            m_nRSARetryUpto = oRecordset.get_FieldValueLong(AcisConstant.Profile_Fld_RSARetryUpto.FieldName);
            m_nRSARetryInterval = oRecordset.get_FieldValueLong(AcisConstant.Profile_Fld_RSARetryInterval.FieldName);
            m_nRSAStatusPollingInterval = oRecordset.get_FieldValueLong(AcisConstant.Profile_Fld_RSAStatusPollingInterval.FieldName);
            m_nInteractivePollingInterval = oRecordset.get_FieldValueLong(AcisConstant.Profile_Fld_InteractivePollingInterval.FieldName);
        }

        /// <summary>
        /// Copies all seven values; a null argument throws NullReferenceException on the first
        /// property read.
        /// </summary>
        public AcisPolling(AcisPolling oPolling)
        {
            m_bCentralControl = oPolling.CentralControl;
            m_dtmRSAPollingStart = oPolling.RSAPollingStart;
            m_nRSAPollingInterval = oPolling.RSAPollingInterval;
            m_nRSARetryUpto = oPolling.RSARetryUpto;
            m_nRSARetryInterval = oPolling.RSARetryInterval;
            m_nRSAStatusPollingInterval = oPolling.RSAStatusPollingInterval;
            m_nInteractivePollingInterval = oPolling.InteractivePollingInterval;
        }

        public bool CentralControl
        {
            get
            {
                return m_bCentralControl;
            }
            set
            {
                m_bCentralControl = value;
            }
        }

        public DateTime RSAPollingStart
        {
            get
            {
                return m_dtmRSAPollingStart;
            }
            set
            {
                m_dtmRSAPollingStart = value;
            }
        }


        /// <summary>
        /// Derived with no setter: true unless RSAPollingInterval is -1. For example, an interval
        /// of 30 gives true and -1 gives false; change it through RSAPollingInterval.
        /// </summary>
        public bool RSAPollingFrequency
        {
            get
            {
                return (m_nRSAPollingInterval != -1);
            }
        }

        public int RSAPollingInterval
        {
            get
            {
                return m_nRSAPollingInterval;
            }
            set
            {
                m_nRSAPollingInterval = value;
            }
        }

        /// <summary>
        /// Derived only from RSARetryUpto, where -1 gives false; RSARetryInterval is not consulted.
        /// </summary>
        public bool RSARetryFrequency
        {
            get
            {
                return (m_nRSARetryUpto != -1);
            }
        }

        public int RSARetryUpto
        {
            get
            {
                return m_nRSARetryUpto;
            }
            set
            {
                m_nRSARetryUpto = value;
            }
        }

        public int RSARetryInterval
        {
            get
            {
                return m_nRSARetryInterval;
            }
            set
            {
                m_nRSARetryInterval = value;
            }
        }

        public int RSAStatusPollingInterval
        {
            get
            {
                return m_nRSAStatusPollingInterval;
            }
            set
            {
                m_nRSAStatusPollingInterval = value;
            }
        }

        public int InteractivePollingInterval
        {
            get { return m_nInteractivePollingInterval; }
            set { m_nInteractivePollingInterval = value; }
        }


        /// <summary>
        /// Returns equality, not an ordering: false at the first field that differs, true when all
        /// seven match. RSAPollingStart must match to the exact tick, since DateTime.CompareTo is
        /// used.
        /// </summary>
        public bool CompareTo(AcisPolling oPolling)
        {
            if (m_bCentralControl != oPolling.CentralControl)
            {
                return false;
            }

            if (m_dtmRSAPollingStart.CompareTo(oPolling.RSAPollingStart) != 0)
            {
                return false;
            }

            if (m_nRSAPollingInterval != oPolling.RSAPollingInterval)
            {
                return false;
            }

            if (m_nRSARetryUpto != oPolling.RSARetryUpto)
            {
                return false;
            }

            if (m_nRSARetryInterval != oPolling.RSARetryInterval)
            {
                return false;
            }

            if (m_nRSAStatusPollingInterval != oPolling.RSAStatusPollingInterval)
            {
                return false;
            }

            if (m_nInteractivePollingInterval != oPolling.InteractivePollingInterval)
            {
                return false;
            }

            return true;
        }


        /// <summary>
        /// Writes all seven values into the recordset's current row; CentralControl goes in as a
        /// bool, though the constructor reads it back as a short. The recordset is not moved or
        /// saved here.
        /// </summary>
        internal void Update(IKdoLib.IKdoRecordset oRecordset)
        {
            oRecordset.set_FieldValue(AcisConstant.Profile_Fld_CentralControl.FieldName, m_bCentralControl);
            oRecordset.set_FieldValue(AcisConstant.Profile_Fld_RSAPollingStart.FieldName, m_dtmRSAPollingStart);
            oRecordset.set_FieldValue(AcisConstant.Profile_Fld_RSAPollingInterval.FieldName, m_nRSAPollingInterval);
            oRecordset.set_FieldValue(AcisConstant.Profile_Fld_RSARetryUpto.FieldName, m_nRSARetryUpto);
            oRecordset.set_FieldValue(AcisConstant.Profile_Fld_RSARetryInterval.FieldName, m_nRSARetryInterval);
            oRecordset.set_FieldValue(AcisConstant.Profile_Fld_RSAStatusPollingInterval.FieldName, m_nRSAStatusPollingInterval);
            oRecordset.set_FieldValue(AcisConstant.Profile_Fld_InteractivePollingInterval.FieldName, m_nInteractivePollingInterval);
        }

        #region Fields

        /// <summary>
        /// These initializers supply the values used by the public parameterless constructor.
        /// </summary>
        private bool m_bCentralControl = Convert.ToBoolean(AcisConstant.Profile_Fld_CentralControl.DefaultValue);

        /// <summary>
        /// The start time begins at AcisConstant's null value for the DATETIME type.
        /// </summary>
        private DateTime m_dtmRSAPollingStart = (DateTime)AcisConstant.GetNullValue(AcisConstant.DataTypeT.DATETIME);

        private int m_nRSAPollingInterval = Convert.ToInt32(AcisConstant.Profile_Fld_RSAPollingInterval.DefaultValue);

        private int m_nRSARetryUpto = Convert.ToInt32(AcisConstant.Profile_Fld_RSARetryUpto.DefaultValue);

        private int m_nRSARetryInterval = Convert.ToInt32(AcisConstant.Profile_Fld_RSARetryInterval.DefaultValue);

        private int m_nRSAStatusPollingInterval = Convert.ToInt32(AcisConstant.Profile_Fld_RSAStatusPollingInterval.DefaultValue);

        private int m_nInteractivePollingInterval = Convert.ToInt32(AcisConstant.Profile_Fld_InteractivePollingInterval.DefaultValue);

        #endregion
    }
}
