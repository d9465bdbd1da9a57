/*
 * Hosts the licensing service. Init stores the service utility and initializes the one
 * LicInterface, Start publishes that object over .NET Remoting under the URI LicInterface, and
 * Stop disconnects it and shuts it down, so the calls must come in that order. The remaining
 * members describe the service to its host: a display name read from resources, a fixed protocol,
 * key and help ID, and a write requirement on the local license folder. ValidateErrorResources
 * probes that folder for read and then write access, returning one localized error string or null.
 */
#region

using System;
using System.IO;
using System.Resources;
using System.Runtime.Remoting;
using Galtarix.ACService;

#endregion

namespace Galtarix.RENLETEC.ACLicSrv
{
    public class LicServer : IAscentCaptureService, IService, IServiceInfo
    {
        public LicServer()
        {
        }
        
        #region IAscentCaptureService Members
        
        /// <summary>
        /// This single instance is created along with the server, before Init, and is the same
        /// object that is later marshaled, disconnected and shut down.
        /// </summary>
        private LicInterface m_oLicInterface = new LicInterface();
        private bool m_bInitialized;
        private IServiceUtil m_oServiceUtil;
        const string cm_strDisplayName = "DisplayName";
        
        public void Init(IServiceUtil oServiceUtil)
        {
            m_bInitialized = true;
            m_oServiceUtil = oServiceUtil;
            m_oLicInterface.Init(m_oServiceUtil);
        }
        
        
        public void Start()
        {
            if (m_bInitialized == false)
            {
                throw new InvalidOperationException("LicServer.Init must be called before LicServer.Start");
            }
            // The existing instance is registered rather than a type, so every remote client
            // shares its state; its InitializeLifetimeService returns null, so the remoting lease
            // never expires.
            RemotingServices.Marshal(m_oLicInterface, "LicInterface");
        }
        
        
        public void Stop()
        {
            // GetObjectUri returns null for an object that was never marshaled, which is how this
            // detects that Start has not run.
            if (RemotingServices.GetObjectUri(m_oLicInterface) == null)
            {
                throw new InvalidOperationException("LicServer.Start must be called before LicServer.Stop");
            }
            // Disconnecting first stops new remote calls from arriving before the background
            // workers and the implementation object are shut down.
            RemotingServices.Disconnect(m_oLicInterface);
            m_oLicInterface.Shutdown();
        }
        
        
        const string cm_strNoReadAccess = "NoReadAccess";
        const string cm_strNoWriteAccess = "NoWriteAccess";
        
        /// <summary>
        /// Returns null when the folder is both readable and writable, otherwise a one-element
        /// array; write is tested only after read succeeds, so a folder with neither kind of access
        /// reports the read error.
        /// </summary>
        public string[] ValidateErrorResources()
        {
            try
            {
                // get the License folder
                var strLicenseFolder = LocalLicenseFolder;
                
                // check for read access
                var bRead = false;
                var bWrite = false;
                try
                {
                    // Read access is proven by opening the first file for reading or, for an empty
                    // folder, by listing its subfolders; any exception leaves bRead false.
                    var oDirInfo = new DirectoryInfo(strLicenseFolder);
                    var oFileInfos = oDirInfo.GetFiles();
                    if (oFileInfos.GetLength(0) > 0)
                    {
                        var oFile = new FileStream(oFileInfos[0].FullName, FileMode.Open, FileAccess.Read);
                        oFile.Close();
                    }
                    else
                    {
                        oDirInfo.GetDirectories();
                    }
                    bRead = true;
                }
                catch
                {
                }
                
                // check for write access
                if(bRead)
                {
                    try
                    {
                        // create/delete a dummy file in the License folder
                        var strTestPath = Path.Combine(strLicenseFolder, "{893E1AE3-E6B1-46f1-AA57-910E023512B9}");
                        // Creating, closing and deleting a file with a fixed name proves write
                        // access; an exception at any of these steps leaves bWrite false.
                        var oFile = new FileStream(strTestPath, FileMode.Create, FileAccess.Write);
                        oFile.Close();
                        File.Delete(strTestPath);
                        
                        bWrite = true;
                    }
                    catch
                    {
                    }
                }
                
                // validate access requirements
                if (bRead == false || bWrite == false)
                {
                    // construct error resource string for return
                    var oRes = new ACLicSrvRes();
                    // Example: a readable but unwritable folder selects the NoWriteAccess text,
                    // which is then formatted with the folder path.
                    var strPartError = (bRead == false)
                        ? oRes.GetString(cm_strNoReadAccess)
                        : oRes.GetString(cm_strNoWriteAccess);
                    return new[] {string.Format(strPartError, strLicenseFolder)};
                }
            }
            catch (Exception oException)
            {
                // Failures outside the two access probes, such as resolving the folder or loading
                // resources, are passed to WrapLicSrvException with the invalid-resource error
                // code.
                LicSrvException.WrapLicSrvException(this, oException, null, Galtarix.ACLicDefsLib.ACLicImpErrEnumTag.kernelInvalidResource);
            }

            // no error resource string to return
            return null;
        }
        
        // return null if nothing to report
        public string[] ValidateWarningResources()
        {
            // no warning resource string to return
            return null;
        }
        
        public string Protocol => "http";

        public string[] Dependencies => null;

        public string DisplayName => new ACLicSrvRes().GetString(cm_strDisplayName);

        public long HelpID => 25706;

        public string Key => "Licensing\\Licensing Service";

        public bool RequiredLogonUser => false;

        public RequiredResource[] RequiredResources
        {
            get
            {
                // A new array is built on each read, declaring write access to the same folder
                // that ValidateErrorResources probes.
                var oRes = new RequiredResource[1];
                oRes[0] = new RequiredResource(LocalLicenseFolder, AccessTypeEnum.Write);
                return oRes;
            }
        }
        
        /// <summary>
        /// Picks, in order: the shared folder under common application data when it contains
        /// Server\DB, the configured server path on a standalone install, or else the parent of the
        /// configured local path.
        /// </summary>
        private string LocalLicenseFolder
        {
            get
            {
                // get the license path
                var strLicenseFolder = "";
                var strPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Galtarix\\Ascent");

                // check if database is in shared location
                if (Directory.Exists(Path.Combine(strPath, @"Server\DB")))
                {
                    strLicenseFolder = strPath;
                }
                else
                {
                    // A standalone install returns ServerPath directly and skips the ServLib
                    // trimming below.
                    if (Configuration.AscentInfo.IsStandalone())
                    {
                        return Configuration.AscentInfo.ServerPath;
                    }

                    // client config
                    strLicenseFolder = Configuration.AscentInfo.LocalPath;
                    // Drops the last path component; a LocalPath with no separator makes
                    // LastIndexOf return -1, and Substring then throws.
                    strLicenseFolder = strLicenseFolder.Substring(0, strLicenseFolder.LastIndexOf(Path.DirectorySeparatorChar));
                    
                    // adjust path for new CaptureAdmin location
                    var nPos = strLicenseFolder.LastIndexOf("ServLib");
                    var nLastBackslashPos = strLicenseFolder.LastIndexOf(Path.DirectorySeparatorChar);
                    // Trims one more level only when the last component starts with ServLib.
                    // Example: C:\App\ServLib\Local becomes C:\App\ServLib, where nPos 7 equals 6
                    // + 1, so the result is C:\App.
                    if (nPos == nLastBackslashPos + 1)
                    {
                        strLicenseFolder = strLicenseFolder.Substring(0, nLastBackslashPos);
                    }
                }

                return strLicenseFolder;
            }
        }
        #endregion
    }
}
