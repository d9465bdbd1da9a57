/*
 * Holds one batch class's settings within a site profile, plus the module locations that replace
 * the profile's when the class is overridden. An instance is built empty from a batch class ID,
 * deep-copied from another instance, or read from a batch-class row, and Update writes it back.
 * The recordset constructor loads no modules, so they must be added afterwards with
 * AddOverriddenModule.
 */
using System;
using System.Collections;
using Galtarix.ACIS.ACISInterface;
using Galtarix.IKdoLib;

namespace Galtarix.ACIS.ACISConfiguration
{
    /// <summary>
    /// A batch class of a site profile. When overridden, its own rescan location, image retention and
    /// module locations replace the profile's for batches of the class.
    /// </summary>
    public class AcisProfileBatchClass
    {
        private int m_nBatchClassID;
        private string m_strProfileID = "";
        private bool m_bOverridden;
        /// <summary>
        /// Defaults for a class built from an ID alone: not overridden, rescanned at the original
        /// site, images retained.
        /// </summary>
        private ACIProcessLocationEnum m_eRescanLocation = ACIProcessLocationEnum.OriginalSite;
        private bool m_bRetainImages = true;
        /// <summary>
        /// Overridden modules keyed by their UniqueID; a Hashtable keeps no order, so the module
        /// list comes back unordered.
        /// </summary>
        private Hashtable m_oOverriddenModuleHash = new Hashtable();

        public AcisProfileBatchClass(int nBatchClassID)
        {
            m_nBatchClassID = nBatchClassID;
        }

        /// <summary>
        /// Deep copy: each overridden module is rebuilt through AcisProfileModule's copy
        /// constructor, so changing a module of the copy leaves the source's module objects
        /// untouched.
        /// </summary>
        public AcisProfileBatchClass(AcisProfileBatchClass oBatchClass)
        {
            m_nBatchClassID = oBatchClass.BatchClassID;
            m_strProfileID = oBatchClass.ProfileID;
            m_bOverridden = oBatchClass.IsOverriden();
            m_eRescanLocation = oBatchClass.RescanLocation;
            m_bRetainImages = oBatchClass.RetainImages;
            foreach (AcisProfileModule oModule in oBatchClass.OverriddenModuleList)
            {
                AddOverriddenModule(new AcisProfileModule(oModule));
            }
        }

        internal AcisProfileBatchClass(IKdoRecordset oRds)
        {
            m_nBatchClassID = oRds.get_FieldValueLong(AcisConstant.BatchClass_Fld_BatchClassID.FieldName);
            m_strProfileID = oRds.get_FieldValueString(AcisConstant.BatchClass_Fld_ProfileID.FieldName);
            // Flags are stored as shorts, and any nonzero value reads as true.
            m_bOverridden = oRds.get_FieldValueShort(AcisConstant.BatchClass_Fld_Overridden.FieldName) != 0;
            m_eRescanLocation = (ACIProcessLocationEnum)oRds.get_FieldValueLong(AcisConstant.BatchClass_Fld_RescanLocation.FieldName);
            m_bRetainImages = oRds.get_FieldValueShort(AcisConstant.BatchClass_Fld_RetainImages.FieldName) != 0;
        }

        public int BatchClassID
        {
            get { return m_nBatchClassID; }
        }

        public string ProfileID
        {
            get { return m_strProfileID; }
            // Pushes the new profile ID into every overridden module as well, so the modules stay
            // tied to the same profile as their class.
            set
            {
                m_strProfileID = value;
                foreach (AcisProfileModule oModule in m_oOverriddenModuleHash.Values)
                {
                    oModule.ProfileID = value;
                }
            }
        }

        /// <summary>Whether the class's own routing replaces the profile's.</summary>
        public bool Overridden
        {
            get { return m_bOverridden; }
            set { m_bOverridden = value; }
        }

        public bool IsOverriden()
        {
            return m_bOverridden;
        }

        public ACIProcessLocationEnum RescanLocation
        {
            get { return m_eRescanLocation; }
            set { m_eRescanLocation = value; }
        }

        public bool RetainImages
        {
            get { return m_bRetainImages; }
        }

        /// <summary>The module locations of the overridden routing.</summary>
        public ICollection OverriddenModuleList
        {
            // Returns the hash's live value collection rather than a copy, so adding a module
            // while enumerating it makes the enumeration throw.
            get { return m_oOverriddenModuleHash.Values; }
        }

        public void AddOverriddenModule(AcisProfileModule oModule)
        {
            // Indexer assignment, unlike Hashtable.Add, replaces an existing module with the same
            // UniqueID instead of throwing.
            m_oOverriddenModuleHash[oModule.UniqueID] = oModule;
        }

        public AcisProfileModule GetOverriddenModuleByID(string strUniqueID)
        {
            // Returns null when no overridden module has this UniqueID.
            return (AcisProfileModule)m_oOverriddenModuleHash[strUniqueID];
        }

        internal void Update(IKdoRecordset oRds, AcisSiteProfile oProfile)
        {
            // Each save gets a fresh row ID because SaveProfile deletes the profile's batch-class
            // rows and inserts them again; the profile ID is taken from the owning profile, not
            // from m_strProfileID.
            oRds.set_FieldValue(AcisConstant.BatchClass_Fld_ID.FieldName, AcisConstant.NewGuid());
            oRds.set_FieldValue(AcisConstant.BatchClass_Fld_ProfileID.FieldName, oProfile.ProfileID);
            oRds.set_FieldValue(AcisConstant.BatchClass_Fld_BatchClassID.FieldName, m_nBatchClassID);
            // Booleans are written as-is here; the recordset constructor reads them back as
            // shorts, nonzero meaning true.
            oRds.set_FieldValue(AcisConstant.BatchClass_Fld_Overridden.FieldName, m_bOverridden);
            oRds.set_FieldValue(AcisConstant.BatchClass_Fld_RescanLocation.FieldName, (int)m_eRescanLocation);
            oRds.set_FieldValue(AcisConstant.BatchClass_Fld_RetainImages.FieldName, m_bRetainImages);
        }
    }
}
