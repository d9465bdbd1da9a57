/*
 * Holds one batch class's ID, name and description with its modules in the order AddModule
 * receives them. The copy constructor builds a deep copy, passing each module through ACModule's
 * copy constructor.
 */
using System;
using System.Collections;

namespace Galtarix.ACIS.ACISConfiguration
{
    /// <summary>
    /// A batch class of the capture system (its BatchDef row) with the modules of its queues, in queue order.
    /// </summary>
    public class ACBatchClass
    {
        private int m_nBatchClassID;
        private string m_strBatchClassName = string.Empty;
        private string m_strDescription = string.Empty;
        /// <summary>
        /// Starts empty; the first constructor leaves it empty, the copy constructor fills it.
        /// </summary>
        private ArrayList m_oModuleList = new ArrayList();

        public ACBatchClass(int nBatchClassID, string strBatchClassName, string strDescription)
        {
            m_nBatchClassID = nBatchClassID;
            m_strBatchClassName = strBatchClassName;
            m_strDescription = strDescription;
        }

        public ACBatchClass(ACBatchClass oBatchClass)
        {
            m_nBatchClassID = oBatchClass.BatchClassID;
            m_strBatchClassName = oBatchClass.BatchClassName;
            m_strDescription = oBatchClass.Description;
            foreach (ACModule oModule in oBatchClass.ModuleList)
            {
                // Copies each module, so changing the copy's modules leaves the original's
                // untouched.
                m_oModuleList.Add(new ACModule(oModule));
            }
        }

        public int BatchClassID
        {
            get { return m_nBatchClassID; }
        }

        public string BatchClassName
        {
            get { return m_strBatchClassName; }
        }

        public string Description
        {
            get { return m_strDescription; }
        }

        /// <summary>
        /// Returns the list itself, not a copy, so modules added later show up in it.
        /// </summary>
        public ICollection ModuleList
        {
            get { return m_oModuleList; }
        }

        public void AddModule(ACModule oModule)
        {
            m_oModuleList.Add(oModule);
        }
    }
}
