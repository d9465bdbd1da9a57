// Stand-in for Galtarix.UnattendedModules (the framework that runs a Windows Forms program unattended, as a
// Windows service): the application state read from the command line, and the service install, uninstall and
// stop calls. The service control manager's part is its key under HKLM\SYSTEM\CurrentControlSet\Services and
// the processes started from that key's ImagePath.
using System;
using System.Collections;
using System.Configuration.Install;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.ServiceProcess;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Microsoft.Win32;

namespace Galtarix.UnattendedModules
{
    /// <summary>The program's installer class, which names its service.</summary>
    public interface IProjectInstaller
    {
        ServiceInstaller ServiceInstaller { get; }
    }

    public sealed class ApplicationState
    {
        private static readonly ApplicationState sm_oInstance = new ApplicationState();

        private ApplicationState()
        {
        }

        public static ApplicationState Instance
        {
            get { return sm_oInstance; }
        }

        /// <summary>Started by the service control manager: the service's ImagePath adds /SERVICE.</summary>
        public bool Service
        {
            get { return Regex.IsMatch(Environment.CommandLine, @"[/-]service\b", RegexOptions.IgnoreCase); }
        }

        /// <summary>/s or /silent on the command line.</summary>
        public bool Silent
        {
            get { return Regex.IsMatch(Environment.CommandLine, @"[/-](s|silent)\b", RegexOptions.IgnoreCase); }
        }

        public string ApplicationName { get; set; }

        public IProjectInstaller ProjectInstaller { get; set; }
    }

    public static class Utilities
    {
        private const string cm_strServicesKey = @"SYSTEM\CurrentControlSet\Services";

        /// <summary>Shows a message to the user; the program sets it (a message box, or nothing when unattended).</summary>
        public static Func<string, MessageBoxIcon, DialogResult> DisplayMessage = (strMessage, eIcon) => DialogResult.OK;

        /// <summary>Creates the service (its key, as the service control manager does), then runs the program's
        /// installer, which completes the key.</summary>
        public static void InstallService()
        {
            Installer oInstaller = GetInstaller();
            string strName = GetServiceName();
            using (RegistryKey oServices = Registry.LocalMachine.CreateSubKey(cm_strServicesKey))
            {
                using (RegistryKey oExisting = oServices.OpenSubKey(strName))
                {
                    if (oExisting != null)
                        throw new InvalidOperationException(string.Format("The service {0} already exists.", strName));
                }
                ServiceInstaller oService = ApplicationState.Instance.ProjectInstaller.ServiceInstaller;
                using (RegistryKey oKey = oServices.CreateSubKey(strName))
                {
                    oKey.SetValue("DisplayName", string.IsNullOrEmpty(oService.DisplayName) ? strName : oService.DisplayName);
                    oKey.SetValue("Description", oService.Description ?? "");
                    oKey.SetValue("Start", (int)oService.StartType);
                    oKey.SetValue("Type", 16);
                    oKey.SetValue("ObjectName", "LocalSystem");
                    oKey.SetValue("ImagePath", "\"" + GetExePath() + "\"");
                }
            }

            Hashtable oState = new Hashtable();
            try
            {
                oInstaller.Install(oState);
                oInstaller.Commit(oState);
            }
            catch
            {
                DeleteServiceKey(strName);
                throw;
            }
        }

        /// <summary>Removes the program's service.</summary>
        public static void UninstallService()
        {
            string strName = GetInstalledServiceName();
            if (strName == null) return;
            StopProcesses(strName);
            GetInstaller().Uninstall(null);
            DeleteServiceKey(strName);
        }

        /// <summary>Removes every service whose ImagePath starts this program (one for each instance).</summary>
        public static void UninstallAllServices()
        {
            foreach (string strName in GetProgramServices())
            {
                StopProcesses(strName);
                DeleteServiceKey(strName);
            }
        }

        /// <summary>Stops the program's service: ends the processes started from its ImagePath.</summary>
        public static void StopService()
        {
            string strName = GetInstalledServiceName();
            if (strName == null) return;
            StopProcesses(strName);
        }

        public static void StopAllServices()
        {
            foreach (string strName in GetProgramServices())
                StopProcesses(strName);
        }

        private static Installer GetInstaller()
        {
            Installer oInstaller = (Installer)ApplicationState.Instance.ProjectInstaller;
            oInstaller.Context = new InstallContext();
            oInstaller.Context.Parameters["assemblypath"] = GetExePath();
            return oInstaller;
        }

        private static string GetServiceName()
        {
            return ApplicationState.Instance.ProjectInstaller.ServiceInstaller.ServiceName;
        }

        private static string GetExePath()
        {
            return Assembly.GetEntryAssembly().Location;
        }

        // The program's service name, or null (after telling the user) when it is not installed.
        private static string GetInstalledServiceName()
        {
            string strName = GetServiceName();
            using (RegistryKey oKey = Registry.LocalMachine.OpenSubKey(cm_strServicesKey + "\\" + strName))
            {
                if (oKey != null) return strName;
            }
            DisplayMessage(string.Format("The service {0} is not installed.", strName), MessageBoxIcon.Error);
            return null;
        }

        private static void DeleteServiceKey(string strName)
        {
            using (RegistryKey oServices = Registry.LocalMachine.OpenSubKey(cm_strServicesKey, true))
                oServices?.DeleteSubKeyTree(strName, false);
        }

        private static string GetImagePath(string strName)
        {
            using (RegistryKey oKey = Registry.LocalMachine.OpenSubKey(cm_strServicesKey + "\\" + strName))
                return oKey?.GetValue("ImagePath") as string;
        }

        private static string[] GetProgramServices()
        {
            string strExe = GetExePath();
            var oNames = new System.Collections.Generic.List<string>();
            using (RegistryKey oServices = Registry.LocalMachine.OpenSubKey(cm_strServicesKey))
            {
                if (oServices == null) return oNames.ToArray();
                foreach (string strName in oServices.GetSubKeyNames())
                {
                    string strImagePath = GetImagePath(strName);
                    if (strImagePath != null && strImagePath.IndexOf(strExe, StringComparison.OrdinalIgnoreCase) >= 0)
                        oNames.Add(strName);
                }
            }
            return oNames.ToArray();
        }

        // Ends the running processes whose command line is the service's ImagePath (program and switches).
        private static void StopProcesses(string strName)
        {
            string strImagePath = GetImagePath(strName);
            if (string.IsNullOrEmpty(strImagePath) || !Directory.Exists("/proc")) return;
            string strWanted = Regex.Replace(strImagePath.Replace("\"", ""), @"\s+", " ").Trim();
            foreach (Process oProcess in Process.GetProcesses())
            {
                if (oProcess.Id == Process.GetCurrentProcess().Id) continue;
                string strCommand;
                try
                {
                    strCommand = File.ReadAllText("/proc/" + oProcess.Id + "/cmdline").Replace('\0', ' ').Trim();
                }
                catch (Exception)
                {
                    continue;
                }
                if (strCommand.EndsWith(strWanted, StringComparison.OrdinalIgnoreCase))
                {
                    try { oProcess.Kill(); } catch (Exception) { }
                }
            }
        }
    }
}
