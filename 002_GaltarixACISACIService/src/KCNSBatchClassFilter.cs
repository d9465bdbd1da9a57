/*
 * Rewrites a batch class XML element so that it routes correctly for one remote site. The
 * constructor finds the site's profile from the remote info, reads the batch definition's
 * OriginalBatchDefID, and checks whether that batch class overrides the profile's routing.
 * FilterFile then writes the local site's identity into the database variables. It sets rescan
 * location and retain-images from the override or from the profile. For each queue, it finds the
 * matching process's program name and uses it to look up a module, whose location decides the
 * queue's site GUID and name. The result is the batch class serialized as an XML string after
 * these edits.
 */
using System;
using System.Collections;

using Galtarix.RENLETEC;
using Galtarix.RENLETEC.Xml;

using Galtarix.ACIS.ACISData;
using Galtarix.ACIS.ACISConfiguration;
using Galtarix.ACIS.ACISInterface;

namespace Galtarix.ACIS.ACIService
{
    /// <summary>
    /// Summary description for KCNSBatchClassFilter.
    /// </summary>
    internal class KCNSBatchClassFilter
    {
        private const string cm_strSiteGUID = "SiteGUID";
        private const string cm_strSiteName = "SiteName";

        private IACIRemoteInfo m_oRemoteInfo = null;
        private IAcisSiteProfile m_oProfile = null;
        private DataElement m_delBatchClass = null;

        /// <summary>
        /// When true, the batch class in m_oBatchClass supplies modules, rescan location and
        /// retain-images; when false, the site profile does.
        /// </summary>
        private bool m_bOverridden = false;
        private AcisProfileBatchClass m_oBatchClass = null;


        internal KCNSBatchClassFilter(DataElement delBatchClass, IACIRemoteInfo oInfo)
        {
            m_delBatchClass = delBatchClass;
            m_oRemoteInfo = oInfo;
            m_oProfile = (ACISProfileManager.GetACISRemoteSiteInfo(m_oRemoteInfo)).Profile;

            DataElement delBatchDef = this.GetChildElement(m_delBatchClass, IAcisXmlFile.cm_strBatchDef);
            // The ID text must parse as an integer or construction throws.
            int nBatchDefID = Int32.Parse(this.GetChildElementText(delBatchDef, "OriginalBatchDefID"));

            m_bOverridden = m_oProfile.IsBatchRoutingOverridden(nBatchDefID);
            m_oBatchClass = m_oProfile.GetBatchClass(nBatchDefID);
        }


        internal string FilterFile()
        {
            DataElement delDatabaseVars = this.GetChildElement(m_delBatchClass, IAcisXmlFile.cm_strDatabaseVars);

            // set the site GUID and site name for the local batch
            this.SetChildElementText(delDatabaseVars, KCNSBatchClassFilter.cm_strSiteGUID, m_oRemoteInfo.SiteGuidString);
            this.SetChildElementText(delDatabaseVars, KCNSBatchClassFilter.cm_strSiteName, m_oRemoteInfo.SiteName);
            // SiteID is written as its decimal text.
            this.SetChildElementText(delDatabaseVars, "SiteID", m_oRemoteInfo.SiteID.ToString());

            DataElement delBatchDef = this.GetChildElement(m_delBatchClass, IAcisXmlFile.cm_strBatchDef);

            // set the rescan location and retain images properties based on the site profile
            this.SetChildElementText(delBatchDef, IAcisXmlFile.cm_strRescanLocation, ((int) this.RescanLocation).ToString());
            this.SetChildElementBooleanText(delBatchDef, IAcisXmlFile.cm_strRetainImages, this.RetainImages);

            string strSiteName = ACISData.ACISData.CentralSiteName;
            // The "B" format gives the braces-enclosed, hyphenated GUID text.
            string strSiteGUID = ACISData.ACISData.CentralSiteGUID.ToString("B");
            IEnumerator enumQueue = m_delBatchClass.FindChildElementsByName("Queue");

            while (enumQueue != null && enumQueue.MoveNext())
            {
                DataElement delQueue = (DataElement)enumQueue.Current;
                // The Processes enumerator is fetched again for each queue because
                // GetProcessUniqueID consumes it with MoveNext. A shared one would leave later
                // queues searching only from where the previous search stopped.
                IEnumerator enumProcs = m_delBatchClass.FindChildElementsByName("Processes");
                // The queue's ProcessID is matched to a process, and that process's Program text
                // becomes the module key. It is an empty string when no process matches.
                string strProcUniqueID = this.GetProcessUniqueID(enumProcs, Int32.Parse(this.GetChildElementText(delQueue, IAcisXmlFile.cm_strProcessID)));

                AcisProfileModule oModule = null;
                
                if (m_bOverridden)
                {
                    oModule = m_oBatchClass.GetOverriddenModuleByID(strProcUniqueID);
                }
                else
                {
                    oModule = m_oProfile.GetModuleByID(strProcUniqueID);
                }

                // A queue with no module found, or with a location other than local, central or
                // remote, keeps its existing site GUID and name.
                if (oModule != null)
                {
                    // If process is at local site, set GUID and SiteName of that process to local site GUID and Name.
                    // If process is at central site, set GUID and SiteName to central site GUID and Name.
                    // Else, take the name and GUID from the profile for that process.
                    if (oModule.Location == ACIProcessLocationEnum.ACI_PROC_LOCAL)
                    {
                        this.SetChildElementText(delQueue, cm_strSiteGUID, m_oRemoteInfo.SiteGuidString);
                        this.SetChildElementText(delQueue, cm_strSiteName, m_oRemoteInfo.SiteName);
                    }
                    else if (oModule.Location == ACIProcessLocationEnum.ACI_PROC_CENTRAL)
                    {
                        this.SetChildElementText(delQueue, cm_strSiteGUID, strSiteGUID);
                        this.SetChildElementText(delQueue, cm_strSiteName, strSiteName);
                    }
                    else if (oModule.Location == ACIProcessLocationEnum.ACI_PROC_REMOTE)
                    {
                        string strRemoteSiteGUID = oModule.SiteGUID;
                        // The module's GUID is written unchanged, and the site found for it
                        // supplies only the name.
                        IAcisRemoteSiteInfo oInfo = ACISProfileManager.GetSiteByID(strRemoteSiteGUID);
                        this.SetChildElementText(delQueue, cm_strSiteGUID, strRemoteSiteGUID);
                        this.SetChildElementText(delQueue, cm_strSiteName, oInfo.SiteName);
                    }
                }
            }

            return m_delBatchClass.GetXmlString(false);
        }

        /// <summary>
        /// Linear search that returns the Program text of the first process whose ProcessID equals
        /// nProcessID. It returns an empty string when none match or the enumerator is null, and it
        /// leaves the enumerator advanced.
        /// </summary>
        private string GetProcessUniqueID(IEnumerator oProcesses, int nProcessID)
        {
            while (oProcesses != null && oProcesses.MoveNext())
            {
                DataElement delProcess = (DataElement) oProcesses.Current;
                int nID = Int32.Parse(this.GetChildElementText(delProcess, IAcisXmlFile.cm_strProcessID));

                if (nID == nProcessID)
                {
                    return this.GetChildElementText(delProcess, IAcisXmlFile.cm_strProgram);
                }
            }

            return "";
        }

        /// <summary>
        /// Rescan location comes from the batch class override when routing is overridden,
        /// otherwise from the site profile.
        /// </summary>
        private ACIProcessLocationEnum RescanLocation
        {
            get
            {
                if (m_bOverridden)
                {
                    return m_oBatchClass.RescanLocation;
                }
                else
                {
                    return m_oProfile.RescanLocation;
                }
            }
        }

        /// <summary>
        /// Retain-images follows the same choice between the batch class override and the site
        /// profile.
        /// </summary>
        private bool RetainImages
        {
            get
            {
                if (m_bOverridden)
                {
                    return m_oBatchClass.RetainImages;
                }
                else
                {
                    return m_oProfile.RetainImages;
                }
            }
        }

        // Convenience Methods
        private void SetChildElementText(DataElement delParent, string strChildName, string strElementText)
        {
            this.GetChildElement(delParent, strChildName).ElementText = strElementText;
        }

        /// <summary>
        /// The element's existing format is kept. If it currently holds "1" or "0", a digit is
        /// written, so "0" with true becomes "1". Any other text is replaced by "true" or "false",
        /// so "False" with true becomes "true".
        /// </summary>
        private void SetChildElementBooleanText(DataElement delParent, string strChildName, bool bValue)
        {
            DataElement delChild = this.GetChildElement(delParent, strChildName);

            if (delChild.ElementText.Equals("1") || delChild.ElementText.Equals("0"))
            {
                delChild.ElementText = (bValue ? "1" : "0");
            }
            else
            {
                delChild.ElementText = bValue.ToString().ToLower();
            }
        }

        private string GetChildElementText(DataElement delParent, string strChildName)
        {
            return this.GetChildElement(delParent, strChildName).ElementText;
        }

        /// <summary>
        /// Every helper dereferences this result without a check, so each named child must exist in
        /// the parent.
        /// </summary>
        private DataElement GetChildElement(DataElement delParent, string strChildName)
        {
            return delParent.FindChildElementByName(strChildName);
        }
    }

}
