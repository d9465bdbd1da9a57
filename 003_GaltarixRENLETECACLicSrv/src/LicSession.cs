/*
 * Splits a colon-separated host key of up to six fields into read-only properties: machine name,
 * session ID, instance ID, a Merge marker, cluster ID and user. The original key is kept unchanged
 * as the string form, so sessions match and hash by that exact text.
 */
using System;

namespace Galtarix.RENLETEC.ACLicSrv
{
    class LicSession
    {
        internal LicSession(string strHostKey)
        {
            m_strHostKey = strHostKey;

            // Example: PC1:2:0:Merge gives machine PC1, session 2, instance 0 and IsMerge true,
            // with a null cluster ID and user; any missing trailing field keeps its default.
            var astr = strHostKey.Split(':');
            m_strMachineName = astr[0];
            if (astr.Length > 1)
            {
                // TryParse sets 0 on non-numeric text instead of throwing, so a malformed ID reads
                // as 0.
                int.TryParse(astr[1], out m_nSessionID);
            }
            if (astr.Length > 2)
            {
                int.TryParse(astr[2], out m_nInstanceID);
            }
            if (astr.Length > 3)
            {
                // This is an ordinal, case-sensitive match, so only the exact text Merge sets the
                // flag.
                m_bMerge = astr[3].Equals("Merge");
            }
            if (astr.Length > 4)
            {
                m_strClusterId = astr[4];
            }
            if (astr.Length > 5)
            {
                m_strUser = astr[5];
            }
        }

        internal string MachineName
        {
            get
            {
                return m_strMachineName;
            }
        }

        internal int SessionID
        {
            get
            {
                return m_nSessionID;
            }
        }

        internal int InstanceID
        {
            get
            {
                return m_nInstanceID;
            }
        }

        internal bool IsMerge
        {
            get
            {
                return m_bMerge;
            }
        }

        internal string User
        {
            get
            {
                return m_strUser;
            }
        }

        internal string ClusterID => m_strClusterId;

        public override string ToString()
        {
            return m_strHostKey;
        }

        private string m_strHostKey;
        private string m_strMachineName;
        private int m_nSessionID;
        private int m_nInstanceID;
        private bool m_bMerge;
        private string m_strUser;
        private string m_strClusterId;
    }
}
