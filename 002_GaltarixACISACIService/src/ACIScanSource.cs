using System;
using System.IO;
using System.Reflection;
using Galtarix.RENLETEC.Log;
using Galtarix.RENLETEC.Configuration;

namespace Galtarix.ACIS.ACIService
{
    /// <summary>
    /// This class can be used to load and invoke ScanSource class methods.
    /// It basically load ScanSource class dynamically and call the respective methods.
    /// </summary>
    internal class ACIScanSource
    {
        #region Member Data Declaration

        private static ACIScanSource sm_oInstance = null;
        private static Assembly sm_oAssembly = null;
        private static object sm_oAssemblyInstance = null;

        #endregion

        #region Constructors/Destructor

        protected ACIScanSource()
        {

        }

        public static ACIScanSource Instance()
        {
            if (sm_oInstance == null)
            {
                sm_oInstance = new ACIScanSource();
                if (!LoadReferencedAssemblies())
                {
                    sm_oInstance = null;
                }
            }
            return sm_oInstance;
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Method used to get the XML string of SharedProfile. it basically calls
        /// ScanSource class's GetSharedProfileXMLString method.
        /// </summary>
        /// <returns>XML String of SharedProfile</returns>
        public string GetSharedProfileXMLString()
        {
            string strXml = null;
            try
            {
                if (sm_oAssemblyInstance != null)
                {
                    Type oScanSourceType = sm_oAssemblyInstance.GetType();
                    if(null != oScanSourceType)
                    {
                        strXml = (string)oScanSourceType.InvokeMember(
											@"GetSharedProfileXMLString",
											BindingFlags.DeclaredOnly | BindingFlags.Instance | BindingFlags.Public | 
											BindingFlags.NonPublic | BindingFlags.InvokeMethod,
											null,
											sm_oAssemblyInstance,
											null
											);
                    }
                }
            }
            catch(Exception ex)
            {
                if(ex.InnerException != null && ex.InnerException is System.IO.InvalidDataException)
                {
                    string strUserMsg   = string.Format(new ACIServiceRes().GetString("IDS_8023"), ex.InnerException.Message);
                    throw new Exception( strUserMsg );
                }
                else
                    throw;
            }

            return( strXml );
        }

		/// <summary>
		/// Updates the source with new settings from the remote.
		/// </summary>
		/// <param name="strUploadFolder">the folder uploaded from the server.</param>
		public void UpdateFromRemote(string strUploadFolder)
		{
			if(sm_oAssemblyInstance != null)
			{
				Type oScanSourceType = sm_oAssemblyInstance.GetType();
				if(null != oScanSourceType)
				{
					oScanSourceType.InvokeMember(
						@"UpdateFromRemote",
						BindingFlags.DeclaredOnly | BindingFlags.Instance | BindingFlags.Public | 
						BindingFlags.NonPublic | BindingFlags.InvokeMethod,
						null,
						sm_oAssemblyInstance,
						new object[] {strUploadFolder}
						);
				}
			}
		}

		/// <summary>
		/// Copies the dmp files to the upload folder for transfer to the remote.
		/// </summary>
		/// <param name="strScanSourceFolderName">the folder that will be uploaded.</param>
		/// <returns>the location from which the files were copied.</returns>
		public string CopySourceProfilesForTransfer(string strScanSourceFolderName)
		{
			string strSourceDMPFolderName = null;
			if(sm_oAssemblyInstance != null)
			{
				Type oScanSourceType = sm_oAssemblyInstance.GetType();
				if(null != oScanSourceType)
				{
					strSourceDMPFolderName = (string)oScanSourceType.InvokeMember(
						@"CopySourceProfilesForTransfer",
						BindingFlags.DeclaredOnly | BindingFlags.Instance | BindingFlags.Public | 
						BindingFlags.NonPublic | BindingFlags.InvokeMethod,
						null,
						sm_oAssemblyInstance,
						new object[] {strScanSourceFolderName}
						);
				}
			}
			return strSourceDMPFolderName;
		}

		#endregion

		#region Private Methods

		/// <summary>
		/// Method to load ScanSource.dll on service startup.
		/// </summary>
		/// <returns>Flag to denote whether all the needed assembly loaded properly or not.
		/// retuns true if successfully loaded else false..
		/// </returns>
		private static bool LoadReferencedAssemblies()
		{
			bool bRetVal	= false;
			string strScanSourcePath	= Path.Combine(AscentInfo.ExePath, "ScanSource.dll" );
			try
			{		
				sm_oAssembly = Assembly.LoadFrom(strScanSourcePath);
				if(sm_oAssembly != null)
				{
				    sm_oAssemblyInstance = sm_oAssembly.CreateInstance("Galtarix.AscentCapture.ScanSource.ScanSource");
					bRetVal = true;
				}
			}
			catch(Exception ex)
			{
				LogException( ex );
			}
			return bRetVal;
		}

		/// <summary>
		/// Method to log the exception
		/// </summary>
		/// <param name="oException">Exception object which is to be logged.</param>
		private static void LogException( Exception oException )
		{
			using(KdbLog oLog = new KdbLog())
			{
				ACIServerLog.LogError(oException,oLog,null);
			}
		}

		#endregion
	}
}
