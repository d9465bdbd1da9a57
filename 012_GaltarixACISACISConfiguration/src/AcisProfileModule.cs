using System;
using Galtarix.ACIS.ACISInterface;
using Galtarix.IKdoLib;

namespace Galtarix.ACIS.ACISConfiguration
{
    /// <summary>
    /// A capture module of a site profile and where it runs: at the site the batch comes from, at the
    /// central site, or at the remote site SiteGUID.
    /// </summary>
    public class AcisProfileModule
    {
        private string m_strUniqueID = "";
        private string m_strProfileID = "";
        private ACIProcessLocationEnum m_eLocation = ACIProcessLocationEnum.OriginalSite;
        private string m_strSiteGUID = "";

        public AcisProfileModule(string strUniqueID, ACIProcessLocationEnum eLocation, string strSiteGUID)
        {
            m_strUniqueID = strUniqueID;
            m_eLocation = eLocation;
            m_strSiteGUID = strSiteGUID ?? "";
        }

        public AcisProfileModule(AcisProfileModule oModule)
        {
            m_strUniqueID = oModule.UniqueID;
            m_strProfileID = oModule.ProfileID;
            m_eLocation = oModule.Location;
            m_strSiteGUID = oModule.SiteGUID;
        }

        internal AcisProfileModule(IKdoRecordset oRds)
        {
            m_strUniqueID = oRds.get_FieldValueString(AcisConstant.Module_Fld_UniqueID.FieldName);
            m_strProfileID = oRds.get_FieldValueString(AcisConstant.Module_Fld_ProfileID.FieldName);
            m_eLocation = (ACIProcessLocationEnum)oRds.get_FieldValueLong(AcisConstant.Module_Fld_Location.FieldName);
            m_strSiteGUID = oRds.get_FieldValueString(AcisConstant.Module_Fld_SiteGUID.FieldName);
        }

        public string UniqueID
        {
            get { return m_strUniqueID; }
        }

        public string ProfileID
        {
            get { return m_strProfileID; }
            set { m_strProfileID = value; }
        }

        public ACIProcessLocationEnum Location
        {
            get { return m_eLocation; }
            set { m_eLocation = value; }
        }

        /// <summary>The remote site the module runs at when Location is SpecifiedSite.</summary>
        public string SiteGUID
        {
            get { return m_strSiteGUID; }
        }

        /// <summary>Writes the module as a row of the profile (nBatchClassID 0) or of one of its batch classes.</summary>
        internal void Update(IKdoRecordset oRds, string strProfileID, int nBatchClassID)
        {
            oRds.set_FieldValue(AcisConstant.Module_Fld_ID.FieldName, AcisConstant.NewGuid());
            oRds.set_FieldValue(AcisConstant.Module_Fld_ProfileID.FieldName, strProfileID);
            oRds.set_FieldValue(AcisConstant.Module_Fld_BatchClassID.FieldName, nBatchClassID);
            oRds.set_FieldValue(AcisConstant.Module_Fld_UniqueID.FieldName, m_strUniqueID);
            oRds.set_FieldValue(AcisConstant.Module_Fld_Location.FieldName, (int)m_eLocation);
            oRds.set_FieldValue(AcisConstant.Module_Fld_SiteGUID.FieldName, m_strSiteGUID);
        }
    }
}
