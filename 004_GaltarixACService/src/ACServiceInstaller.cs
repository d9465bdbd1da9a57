/*
 * Installs the host process as an automatically started service running as LocalSystem, under the
 * same service name that ACService sets. The display name comes from the resources, and on Windows
 * NT version 6 or later the service also depends on CryptSvc, so the service control manager
 * starts that first.
 */
using System;
using System.Configuration.Install;
using System.ServiceProcess;
using System.ComponentModel;

namespace Galtarix.ACService
{
    [RunInstaller(true)]
    public class ACServiceInstaller : System.Configuration.Install.Installer
    {
        #region Methods
        #region Initializations
        private System.ServiceProcess.ServiceProcessInstaller m_oServiceProcessInstaller;
        private System.ServiceProcess.ServiceInstaller m_oServiceInstaller;
        
        #region Component Designer generated code
        private System.ComponentModel.Container components = null;
        #endregion

        public ACServiceInstaller()
        {
            InitializeComponent();
            m_oServiceInstaller.DisplayName = new ACServiceRes().GetString(ACServiceRes.cm_strDisplayName);

            // Added to make the service dependent on CyptSvc in Vista/7.
            if ((Environment.OSVersion.Platform == PlatformID.Win32NT) && (Environment.OSVersion.Version.Major >= 6))
            {
                m_oServiceInstaller.ServicesDependedOn = new string[] { "CryptSvc" };
            }
        }

        void InitializeComponent()
        {
            m_oServiceProcessInstaller = new System.ServiceProcess.ServiceProcessInstaller();
            m_oServiceInstaller = new System.ServiceProcess.ServiceInstaller();

            //
            // serviceProcessInstaller1
            //
            this.m_oServiceProcessInstaller.Account = System.ServiceProcess.ServiceAccount.LocalSystem;
            this.m_oServiceProcessInstaller.Password = null;
            this.m_oServiceProcessInstaller.Username = null;

            //
            // serviceInstaller1
            //

            this.m_oServiceInstaller.ServiceName = "Ascent Capture Service";
            this.m_oServiceInstaller.StartType = System.ServiceProcess.ServiceStartMode.Automatic;

            //
            // ProjectInstaller
            //
            this.Installers.AddRange(new System.Configuration.Install.Installer[] { this.m_oServiceProcessInstaller, this.m_oServiceInstaller });
        }
        #endregion
        #endregion
    }
}
