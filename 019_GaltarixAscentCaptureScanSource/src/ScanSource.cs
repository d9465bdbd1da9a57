using System;
using System.Text;
using System.Diagnostics;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using System.Collections;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Reflection;
using Microsoft.Win32;
using Galtarix.VrsInfo;
using Galtarix.RENLETEC.Log;
using Galtarix.RENLETEC.Configuration;
using Galtarix.RENLETEC.Xml;
using Galtarix.RENLETEC.Interop;
using Galtarix.AC_RENLETEC;
using Galtarix.DorvolinFileSys;

namespace Galtarix.AscentCapture.ScanSource
{
	//********************************************************************************************************************
	// PURPOSE: Class containing logic to manage scan profiles.
	//********************************************************************************************************************
	[Guid("4E16FA6D-1C34-4ba3-A739-1A8E32BBC578")]
	[ClassInterface(ClassInterfaceType.None)]
	[ComVisible(true)]
	public partial class ScanSource : IScanSource, IDisposable
	{
		//
		// Implementation of new extension interface
		//

		[DllImport("kernel32.dll", CharSet=CharSet.Auto)]
		public static extern int GetShortPathName([MarshalAs(UnmanagedType.LPTStr)] string path, [MarshalAs(UnmanagedType.LPTStr)] StringBuilder shortPath, int shortPathLength);

		//
		// Scan profile properties (IScanSource)
		//
		public string SourceName
		{
			get
			{
				return m_strSourceName;
			}
			set
			{
				m_strSourceName = (value == null) ? "" : value.Trim();
				SourceChanged();
			}
		}

		public string ProfileName
		{
			get
			{
				return m_strProfileName;
			}
			set
			{
				m_strProfileName = (value == null) ? "" : FileNameConverter.ValidName(value.Trim());
				ProfileChanged();
			}
		}

		public string ScanProfilePath
		{
			get
			{
				string strActiveProfile = "";

				if (false == string.IsNullOrEmpty(ProfileName))
				{
					try
					{
						strActiveProfile = Path.Combine(m_strLocalProfilePathShort, ProfileName+cm_strScanProfileExt);
					}
					catch (ArgumentException)
					{
					}
				}
	
				return strActiveProfile;
			}
		}

		public string VRSProfilePath
		{
			get
			{
				string strActiveProfile = "";
	
				if (false == string.IsNullOrEmpty(ProfileName))
				{
					strActiveProfile = Path.Combine(m_strLocalProfilePathShort, ProfileName+cm_strVRSProfileExt);
				}
	
				return strActiveProfile;
			}
		}

		public bool SourceIsModified
		{
			get
			{
				return m_bSourceIsModified;
			}
			set
			{
				m_bSourceIsModified = value;
			}
		}

		public bool SourceProfilesAreShared
		{
			get
			{
				return m_bSourceProfilesAreShared;
			}
		}

		//
		// Constructor / Destructor
		//
		public ScanSource()
		{
			InitRegistryData();
			m_strLocalProfileParentFolder = Path.Combine(sm_strAscentLocalFiles, cm_strLocalFolderName);
			m_strSharedProfileParentFolder = Path.Combine(sm_strAscentServerFiles, cm_strSharedFolderName);
			m_strSharedProfileXML = Path.Combine(m_strSharedProfileParentFolder, cm_strSharedXMLFileName);
		}
		~ScanSource()
		{
			Dispose(false);
		}

		//
		// Scan profile functions (IScanSource)
		//
		public void Dispose()
		{
			Dispose(true /*bIsDisposing*/);
			GC.SuppressFinalize(this);
		}

		protected virtual void Dispose(bool bIsDisposing)
		{
			if (m_bAlreadyDisposed)
			{
				return;
			}

			// Clean up VRS profile notification connection
			try 
			{
				// Close the ProfNotify connection...
				DisconnectVRSProfileNotify();
			}
			catch (Exception exc)
			{
				LogMessage( exc.Message, 0, 0 );
			}

			// Set the 'already disposed' flag...
			m_bAlreadyDisposed = true;
		}

		public bool ShowAddScannerDialog()
		{
			DialogResult oResult = DialogResult.Cancel;
			bool bSuccessfullyCreated = false;

			try
			{
				Assembly configureScannerAssembly = GetConfigureScannerAssembly();

				if (configureScannerAssembly != null)
				{
					object oConfigureScanner = configureScannerAssembly.CreateInstance("ScannerConfigUI.ConfigureScanner");

					if (oConfigureScanner != null)
					{
						Type configureScannerType = oConfigureScanner.GetType();

						if (configureScannerType != null)
						{
							configureScannerType.InvokeMember( "RunFromAscent", BindingFlags.DeclaredOnly | BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.SetProperty, null, oConfigureScanner, new object[] { true });
						
							Form dialog = oConfigureScanner as Form;

							using (dialog)
							{
								oResult = dialog.ShowDialog();
								bSuccessfullyCreated = true;
							}
						}
					}
				}
			}
			catch (Exception exc)
			{
				LogMessage( exc.Message, 0, 0 );
			}

			if (bSuccessfullyCreated == false)
			{
				MessageBox.Show(ScanSourceResources.ShowAddScannerError, ScanSourceResources.ShowAddScannerErrorTitle, MessageBoxButtons.OK,  MessageBoxIcon.Error);
			}

			// return
			if (oResult != DialogResult.OK)
			{
				return false;
			}

			return true;
		}

		public bool ShowLoadProfileDialog()
		{
			bool bSuccessful = false;

			using (ProfileMgrForm oMgrForm = new ProfileMgrForm())
			{
				oMgrForm.CurrentSource = m_strSourceName;
				oMgrForm.ProfileFolder = m_strLocalProfilePath;
				oMgrForm.SelectedProfile = FileNameConverter.OriginalName(ProfileName);

				DialogResult oResult = oMgrForm.ShowLoadDialog();

				if (oResult == DialogResult.OK)
				{
					ProfileName = oMgrForm.SelectedProfile;
					bSuccessful = true;
				}
			}

			return bSuccessful;
		}

		public bool ShowSaveProfileDialog()
		{
			bool bSuccessful = false;

			using (ProfileMgrForm oMgrForm = new ProfileMgrForm())
			{
				oMgrForm.CurrentSource = m_strSourceName;
				oMgrForm.ProfileFolder = m_strLocalProfilePath;
				oMgrForm.SelectedProfile = FileNameConverter.OriginalName(ProfileName);

				DialogResult oResult = oMgrForm.ShowSaveDialog();

				if (oResult == DialogResult.OK)
				{
					SetUsingLocalProfiles(true, DateTime.Now);
					ProfileName = oMgrForm.SelectedProfile;

					// The profile is added to KFCompression.ldd and suspended
					// if ProfileName is a different value (so the new file is
					// added to KFCompression.ldd) and the INI file is not
					// empty.  We need to make sure that the INI file has a
					// current time stamp, so it has to be saved, and the VRS
					// profile has to be saved so the INI file is saved.
					SaveVRSProfile();

					bSuccessful = true;
				}
			}

			return bSuccessful;
		}

		public bool ShowDeleteProfileDialog()
		{
			bool bSuccessful = false;

			using (ProfileMgrForm oMgrForm = new ProfileMgrForm())
			{
				oMgrForm.CurrentSource = m_strSourceName;
				oMgrForm.ProfileFolder = m_strLocalProfilePath;
				oMgrForm.SelectedProfile = FileNameConverter.OriginalName(ProfileName);

				DialogResult oResult = oMgrForm.ShowDeleteDialog();

				if (oResult == DialogResult.OK)
				{
					string strProfileFileName = FileNameConverter.ValidName(oMgrForm.SelectedProfile);
					bSuccessful = DeleteSelectedProfile(strProfileFileName);

					if (bSuccessful)
					{
						SetUsingLocalProfiles(true, DateTime.Now);

						// If it was the current profile, clear it.
						if (ProfileName.Equals(strProfileFileName))
						{
							ProfileName = "";
						}
					}
				}
			}

			return bSuccessful;
		}

		//
		// Multi-Server Profile functions (IScanSource)
		//
		public bool SaveProfilesAsShared()
		{
			if (SourceProfilesAreShared == true)
				return true;

			bool bSuccessful = false;

			try
			{
				Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass oDorvolin = new Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass();
				using (new ComDisposer(oDorvolin))
				{
					using (KdoFileSemaphore oKdoFileSemaphore = new KdoFileSemaphore(m_strSharedProfileParentFolder))
					{
						if (oKdoFileSemaphore.Seize())
						{
							// Get the temp update folder path
							string strSharedProfileUpdate = m_strSharedProfilePath + cm_strUpdateExt;

							// Preparations for managing shared profiles
							CheckSharedFolderIntegrity();

							// Load the shared profile XML with the new folder info
							SharedProfileFolders oSharedFolders = null;
							DeserializeSharedProfileXML(m_strSharedProfileXML, out oSharedFolders);

							// Copy local profile to shared temp update folder
							CopyProfileFolder(m_strLocalProfilePath, strSharedProfileUpdate, m_strFSSourceName);

							// Get new update SYNC file folder name modified date (assumes only one SYNC/LOCAL file in folder)
							DateTime dtSharedNew = oDorvolin.GetLastWriteTime(strSharedProfileUpdate);
							oSharedFolders.SetDateTime(m_strSharedProfilePath, dtSharedNew);

							// Save new shared profile XML file
							SerializeSharedProfileXML(m_strSharedProfileXML + cm_strUpdateExt, oSharedFolders);

							// Crash Recovery needs rename based waterfall Update To Save and Save to Empty.
							// Move shared profile folder in-line
							RenameProfileFolder(m_strSharedProfilePath, m_strSharedProfilePath + cm_strSaveExt);

							// Move update profile folder in-line
							RenameProfileFolder(strSharedProfileUpdate, m_strSharedProfilePath);

							// Delete previous profile folder
							oDorvolin.RemoveDirectory(m_strSharedProfilePath + cm_strSaveExt, true);

							// Move shared profile XML in-line
							oDorvolin.MoveFile(m_strSharedProfileXML, m_strSharedProfileXML + cm_strSaveExt);

							// Move update profile XML in-line
							oDorvolin.MoveFile(m_strSharedProfileXML + cm_strUpdateExt, m_strSharedProfileXML);

							// Delete previous profile XML
							oDorvolin.DeleteFile(m_strSharedProfileXML + cm_strSaveExt, true);

							// set shared profile exits flag
							m_bSharedProfilesExist = true;

							// Success, now get rid of the local profiles and replace
							SetUsingLocalProfiles(false, dtSharedNew);
							bSuccessful = true;
						}
					}
				}
			}
			catch (Exception exc)
			{
				LogMessage( exc.Message, 0, 0 );
				throw;			// rethrow same exception
			}

			return bSuccessful;
		}

		public bool RevertToSharedProfiles()
		{
			bool bSuccessful = false;

			try
			{
				UpdateLocalFromShared(true);
				bSuccessful = true;
			}
			catch (Exception exc)
			{
				LogMessage( exc.Message, 0, 0 );
				throw;			// rethrow same exception
			}

			return bSuccessful;
		}

		public bool UpdateFromRemote(string strUploadFolder)
		{
			bool bSuccessful = false;

			try
			{
				if (GetDisableSharingProfilesFromACConfig() != cm_nSharingProfilesDisabled)
				{
					Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass oDorvolin = new Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass();
					using (new ComDisposer(oDorvolin))
					{
						using (KdoFileSemaphore oKdoFileSemaphore = new KdoFileSemaphore(m_strSharedProfileParentFolder))
						{
							if (oKdoFileSemaphore.Seize())
							{
								// Preparations for managing shared profiles
								CheckSharedFolderIntegrity();

								string strRemoteSharedXML = Path.Combine(strUploadFolder, cm_strSharedXMLFileName);

								// If the remote shared xml exists, there are shared profiles to process
								if (oDorvolin.FileExists(strRemoteSharedXML, false))
								{
									// Load the shared profile remote XML
									SharedProfileFolders oSharedFoldersRemote = null;
									DeserializeSharedProfileXML(strRemoteSharedXML, out oSharedFoldersRemote);

									// Load the shared profile local XML
									SharedProfileFolders oSharedFoldersLocal = null;
									DeserializeSharedProfileXML(m_strSharedProfileXML, out oSharedFoldersLocal);

									// Process each element in the remote with a shared folder path
									foreach (SharedFolderElement oRemoteFolderElement in oSharedFoldersRemote.FolderElements)
									{
										bool bUpdateRequired = false;

										// Get remote shared profile folder modified time
										DateTime dtRemote = oSharedFoldersRemote.GetDateTime(oRemoteFolderElement.Name);

										// Set up source paths
										string strSharedSourceName = Path.GetFileName(oRemoteFolderElement.Name);
										string strSharedUploadFolder = Path.Combine(strUploadFolder, strSharedSourceName);

										// Set up destination paths
										string strSharedProfileFolder = Path.Combine(m_strSharedProfileParentFolder, strSharedSourceName);

										// Check that shared profile folder exists in upload
										if (oDorvolin.DirectoryExists(strSharedUploadFolder, false))
										{
											// Check that shared profile folder exist locally
											if (oSharedFoldersLocal.Exists(strSharedProfileFolder))
											{
												// Get local shared profile folder modified time
												DateTime dtLocal = oSharedFoldersLocal.GetDateTime(strSharedProfileFolder);

												// Compare shared profile folder modified times
												if (DateTimeCompareWithBuffer(dtRemote, dtLocal) > 0)
												{
													// update is required
													bUpdateRequired = true;
												}
											}
											else
											{
												// update is required
												bUpdateRequired = true;
											}
										}

										// Copy the profile from remote to local if update is required
										if (bUpdateRequired)
										{
											// Set up local temp update folders
											string strTempUpdateFolder = strSharedProfileFolder + cm_strUpdateExt;

											// Copy shared remote profile folder to local temp update profile folder
											CopyProfileFolder(strSharedUploadFolder, strTempUpdateFolder, strSharedSourceName);

											// Remember shared folder modified time
											oSharedFoldersLocal.SetDateTime(strSharedProfileFolder, dtRemote);

											// Save local update shared profile XML file
											SerializeSharedProfileXML(m_strSharedProfileXML + cm_strUpdateExt, oSharedFoldersLocal);

											// Crash Recovery needs rename based waterfalls Update To Save and Save to Empty.
											// Move existing shared profile folder in-line
											RenameProfileFolder(strSharedProfileFolder, strSharedProfileFolder + cm_strSaveExt);

											// Move update profile folder in-line
											RenameProfileFolder(strTempUpdateFolder, strSharedProfileFolder);

											// Delete save profile folder
											oDorvolin.RemoveDirectory(strSharedProfileFolder + cm_strSaveExt, true);

											// Move shared profile XML in-line
											oDorvolin.MoveFile(m_strSharedProfileXML, m_strSharedProfileXML + cm_strSaveExt);

											// Move remote as primary profile
											oDorvolin.MoveFile(m_strSharedProfileXML + cm_strUpdateExt, m_strSharedProfileXML);

											// Delete save profile XML
											oDorvolin.DeleteFile(m_strSharedProfileXML + cm_strSaveExt, true);
										}
									}
								}

								bSuccessful = true;
							}
						}
					}
				}
			}
			catch (Exception exc)
			{
				LogMessage( exc.Message, 0, 0 );
				throw;			// rethrow same exception
			}

			return bSuccessful;
		}

		//
		// Ascent client functions (IScanSource)
		//
		public bool ValidProfileFileExists()
		{
			bool bSuccessful = false;
			string strActiveProfile = ScanProfilePath;

			if (File.Exists(strActiveProfile) == true)
			{
				bSuccessful = true;
			}

			// return
			return bSuccessful;
		}

		public bool SpecifiedSourceIsModified(string strSourceName)
		{
			bool bSourceIsModified = false;

			// convert special (non-ASCII or non-printable) characters to ASCII/printable before using in a file path
			if (!string.IsNullOrEmpty(strSourceName))
			{
				string strFSSourceName = FileNameConverter.ValidName(strSourceName);
				string strLocalPath = Path.Combine(m_strLocalProfileParentFolder, strFSSourceName);
				string strLocalFile = Path.Combine(strLocalPath, strFSSourceName+cm_strLocalExt);
				Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass oDorvolin = new Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass();
				using (new ComDisposer(oDorvolin))
				{
					if (oDorvolin.FileExists(strLocalFile, false))
						bSourceIsModified = true;
				}
			}

			return bSourceIsModified;
		}

		public bool SharedProfilesExist()
		{
			return m_bSharedProfilesExist;
		}

		public bool VRSProfileNeedsToBeLoaded()
		{
			bool bNeedToLoad = true;
			VRSInfoClass objVRSInfo = null;

			string strFolderPath = null;
			string strDefaultProfileName = null;

			//
			// Get the default profile folder path and filename.
			//
			string strActiveProfile = null;

			try
			{
				try
				{
					objVRSInfo = new VRSInfoClass();
				}
				catch
				{
				}

				if ((objVRSInfo != null) && m_bVRSFullyCompatible)
				{
					objVRSInfo.GetFullProfilePath(ref strActiveProfile);
				}

				if (strActiveProfile != null && strActiveProfile.Length > 0)
				{
					strFolderPath = Path.GetDirectoryName(strActiveProfile);
					strDefaultProfileName = Path.GetFileNameWithoutExtension(strActiveProfile);
				}
				else if ((objVRSInfo != null) && m_bVRSPartiallyCompatible)
				{
					objVRSInfo.GetProfileFolder(ref strFolderPath);
					objVRSInfo.GetDefaultProfile(ref strDefaultProfileName);
				}
				else
				{
					// No VRSInfo at all, so use these registry values directly (VRS 4.0).
					using (RegistryKey oRegKey = Registry.CurrentUser.OpenSubKey(cm_strActiveProfileKey))
					{
						strDefaultProfileName = (string)oRegKey.GetValue(cm_strActiveProfileValue, "");
					}
					using (RegistryKey oRegKey = Registry.LocalMachine.OpenSubKey(cm_strProfileFolderKey))
					{
						strFolderPath = (string)oRegKey.GetValue(cm_strProfileFolderValue, "");
					}
				}

				// Get the full path to the current active profile.
				string strDefaultProfile = Path.Combine(strFolderPath, strDefaultProfileName + cm_strVRSProfileExt);

				// Get the full path to a local profile path for this source.
				string strNewProfile = Path.Combine(m_strLocalProfilePath, ProfileName + cm_strVRSProfileExt);

				// Normalize the paths to their full form...
				strDefaultProfile = Path.GetFullPath(strDefaultProfile);
				strNewProfile = Path.GetFullPath(strNewProfile);

				if (!string.IsNullOrEmpty(strDefaultProfileName))
				{
					//
					// Check to see if the file names are the same.
					//
					if ((string.Compare(strDefaultProfile, strNewProfile, StringComparison.OrdinalIgnoreCase) == 0) ||
						(!File.Exists(strNewProfile)))
					{
						bNeedToLoad = false;
					}
				}
			}
			finally
			{
				if (objVRSInfo != null && Marshal.IsComObject(objVRSInfo))
				{
					Marshal.ReleaseComObject(objVRSInfo);
					objVRSInfo = null;
				}
			}

			return bNeedToLoad;
		}

		public bool SetVRSProfile()
		{
			VRSInfoClass objVRSInfo = null;

			try
			{
				try
				{
					objVRSInfo = new VRSInfoClass();
				}
				catch
				{
				}

				bool bSuccessful = false;

				if (objVRSInfo != null)
				{
					if (m_bVRSFullyCompatible)
					{
						string strFolder = Path.GetDirectoryName(VRSProfilePath);
						strFolder = Path.Combine(strFolder, ProfileName);
						objVRSInfo.SetFullProfilePath(strFolder);
						bSuccessful = true;
					}

					if (!bSuccessful && m_bVRSPartiallyCompatible)
					{
						objVRSInfo.SetDefaultProfile(ProfileName);
						bSuccessful = true;
					}
				}

				if (!bSuccessful)
				{
					// Just write the default profile to the registry (VRS 4.0).
					using (RegistryKey oRegKey = Registry.CurrentUser.OpenSubKey(cm_strActiveProfileKey, true))
					{
						oRegKey.SetValue(cm_strActiveProfileValue, ProfileName);
					}
				}
			}
			finally
			{
				if (objVRSInfo != null && Marshal.IsComObject(objVRSInfo))
				{
					Marshal.ReleaseComObject(objVRSInfo);
					objVRSInfo = null;
				}
			}

			return true;
		}

		public string GetDefaultProfile()
		{
			if (string.IsNullOrEmpty(ProfileName))
			{
				string strProfileName = null;

				// Keep this in sync with SHARED_SCANNER_FOLDER_NAME_FILE in
				// Condor\Scan\Common\CStateFileAccess.h and
				// Condor\Scan\VRSService\CScanSource.cpp.
				string strStateFile = Path.Combine(m_strLocalProfilePath, cm_strStateFile);

				if (File.Exists(strStateFile))
				{
					lock (m_oLockObject)
					{
						StreamReader reader = File.OpenText(strStateFile);
						using (reader)
						{
							strProfileName = reader.ReadLine(); // could return null
						}
					}
				}

				if (string.IsNullOrEmpty(strProfileName))
				{
					return "";
				}
				else
				{
					return strProfileName;
				}
			}
			else
			{
				return ProfileName;
			}
		}

		public bool AddScannerDialogAvailable()
		{
			bool bSuccessful = false;

			if (m_bVRSFullyCompatible)
			{
				try
				{
					Assembly configureScannerAssembly = GetConfigureScannerAssembly();

					if (configureScannerAssembly != null)
					{
						//
						// ConfigureScanner dialog box is available.
						//
						bSuccessful = true;
					}
				}
				catch
				{
				}
			}

			return bSuccessful;
		}

		//
		// Ascent configure functions (IScanSource)
		//
		public void SetVRSLocation(string strVRSLocation)
		{
			m_bVRSFullyCompatible = false;
			m_bVRSPartiallyCompatible = false;

			DorvolinRobustFilesystemClass disk = new DorvolinRobustFilesystemClass();
			using (new ComDisposer(disk))
			{
				if (false == string.IsNullOrEmpty(strVRSLocation))
				{
					if (disk.DirectoryExists(strVRSLocation, false))
					{
						m_strVRSBinaryPath = strVRSLocation; 

						FileVersionInfo VRSFileVersionInfo = null;

						try
						{
							VRSFileVersionInfo = FileVersionInfo.GetVersionInfo( Path.Combine(m_strVRSBinaryPath, cm_strVRSInfoFile) );
						}
						catch (System.IO.FileNotFoundException)
						{
							m_strVRSBinaryPath = null;
						}

						if (VRSFileVersionInfo != null)
						{
							//
							// VRS is fully compatible if it is version 5 or later
							//

							if (VRSFileVersionInfo.ProductMajorPart >= 5)
							{
								m_bVRSFullyCompatible = true;
								m_bVRSPartiallyCompatible = true;
							}

							//
							// VRS 4.20.10 and later is fully compatible, other 4.20 versions partially;
							// VRS 4.10.39 and later is partially compatible
							//

							else if ((VRSFileVersionInfo.ProductMajorPart == 4) &&
									(VRSFileVersionInfo.ProductMinorPart >= 20))
							{
								if ((VRSFileVersionInfo.ProductMinorPart > 20) ||
									(VRSFileVersionInfo.ProductBuildPart >= 10))
								{
									m_bVRSFullyCompatible = true;
									m_bVRSPartiallyCompatible = true;
								}
								else
								{
									m_bVRSPartiallyCompatible = true;
								}
							}
							else if ((VRSFileVersionInfo.ProductMajorPart == 4) &&
									(VRSFileVersionInfo.ProductMinorPart >= 10))
							{
								if ((VRSFileVersionInfo.ProductMinorPart > 10) ||
									(VRSFileVersionInfo.ProductBuildPart >= 39))
								{
									m_bVRSPartiallyCompatible = true;
								}
							}
						}
					}
				}
			}
		}
	
		//
		// Implementation functions
		//

		//
		// Ascent configure functions
		//

		public string GetSharedProfileXMLString()
		{
			string strXML = "";

			try
			{
				Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass oDorvolin = new Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass();

				using (new ComDisposer(oDorvolin))
				{
					if (oDorvolin.FileExists(m_strSharedProfileXML, false))
					{
						UpdateDisableSharingProfilesSettingToXMLFile();
						strXML = oDorvolin.ReadFile(m_strSharedProfileXML);
					}
				}
			}
			catch (Exception exc)
			{
				LogMessage( exc.Message, 0, 0 );
			}

			return strXML;
		}

		public int CompareProfileFolderDateTime(string strDateTime1, string strDateTime2)
		{
			DateTime oDateTime1 = DateTime.Parse( strDateTime1 );
			DateTime oDateTime2 = DateTime.Parse( strDateTime2 );

			return DateTimeCompareWithBuffer( oDateTime1, oDateTime2 );
		}

		public string CopySourceProfilesForTransfer(string strScanSourceFolderName)
		{
			string strSharedProfileTemp = null;

			using (KdoFileSemaphore oKdoFileSemaphore = new KdoFileSemaphore(m_strSharedProfileParentFolder))
			{
				if (oKdoFileSemaphore.Seize())
				{
					try
					{
						string strSourceName = Path.GetFileName(strScanSourceFolderName);
						string strProfilePath = Path.Combine(m_strSharedProfileParentFolder, strSourceName);

						Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass oDorvolin = new Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass();
						using (new ComDisposer(oDorvolin))
						{
							if (oDorvolin.DirectoryExists(strProfilePath, false))
							{
								// Get shared profile store transfer temp folder name
								string strTempFolder = Path.Combine(m_strSharedProfileParentFolder, Guid.NewGuid().ToString());

								// Copy shared profiles to new transfer temp folder
								CopyProfileFolder(strProfilePath, strTempFolder, strSourceName);

								strSharedProfileTemp = strTempFolder;
							}
						}
					}
					catch (Exception exc)
					{
						LogMessage( exc.Message, 0, 0 );
					}
				}
			}

			return strSharedProfileTemp;
		}

		public string GetProfileFolderModifiedDateTime(string strFolder)
		{
			// Initialize to returned string to empty
			string strDateTime = "";

			using (KdoFileSemaphore oKdoFileSemaphore = new KdoFileSemaphore(m_strSharedProfileParentFolder))
			{
				if (oKdoFileSemaphore.Seize())
				{
					string strSourceName = Path.GetFileName(strFolder);
					string strProfilePath = Path.Combine(m_strSharedProfileParentFolder, strSourceName);

					// Preparations for managing shared profiles
					SharedProfileFolders oSharedFolders = null;

					// Load the shared profile XML with the new folder info
					DeserializeSharedProfileXML(m_strSharedProfileXML, out oSharedFolders);

					// Get the folder modifed date time
					DateTime oDateTime = oSharedFolders.GetDateTime(strProfilePath);

					// Convert to universal time and get the string representation
					strDateTime = oDateTime.ToUniversalTime().ToString("u");
				}
			}

			return strDateTime;
		}

		public bool SetProfileFolderModifiedDateTime(string strFolder, string strDateTime)
		{
			bool bSuccessful = false;

			using (KdoFileSemaphore oKdoFileSemaphore = new KdoFileSemaphore(m_strSharedProfileParentFolder))
			{
				if (oKdoFileSemaphore.Seize())
				{
					string strSourceName = Path.GetFileName(strFolder);
					string strProfilePath = Path.Combine(m_strSharedProfileParentFolder, strSourceName);

					// Preparations for managing shared profiles
					SharedProfileFolders oSharedFolders = null;

					// Load the shared profile XML with the new folder info
					DeserializeSharedProfileXML(m_strSharedProfileXML, out oSharedFolders);

					// Parse the given date time
					DateTime oDateTime = DateTime.Parse(strDateTime);

					// Add or update the folder modified time
					oSharedFolders.SetDateTime(strProfilePath, oDateTime);

					// Save new shared profile XML file
					SerializeSharedProfileXML(m_strSharedProfileXML, oSharedFolders);

					bSuccessful = true;
				}
			}

			return bSuccessful;
		}

		public string GetProfileFolderTransferDateTime(string strFolder)
		{
			// Initialize to returned string to empty
			string strDateTime = "";

			using (KdoFileSemaphore oKdoFileSemaphore = new KdoFileSemaphore(m_strSharedProfileParentFolder))
			{
				if (oKdoFileSemaphore.Seize())
				{
					string strSourceName = Path.GetFileName(strFolder);
					string strProfilePath = Path.Combine(m_strSharedProfileParentFolder, strSourceName);

					// Preparations for managing shared profiles
					SharedProfileFolders oSharedFolders = null;

					// Load the shared profile XML with the new folder info
					DeserializeSharedProfileXML(m_strSharedProfileXML, out oSharedFolders);

					// Get the folder transfer date time
					DateTime oDateTime = oSharedFolders.GetTransferDateTime(strProfilePath);

					// Convert to universal time and get the string representation
					strDateTime = oDateTime.ToUniversalTime().ToString("u");
				}
			}

			return strDateTime;
		}

		public bool SetProfileFolderTransferDateTime(string strFolder, string strDateTime)
		{
			bool bSuccessful = false;

			using (KdoFileSemaphore oKdoFileSemaphore = new KdoFileSemaphore(m_strSharedProfileParentFolder))
			{
				if (oKdoFileSemaphore.Seize())
				{
					string strSourceName = Path.GetFileName(strFolder);
					string strProfilePath = Path.Combine(m_strSharedProfileParentFolder, strSourceName);

					// Preparations for managing shared profiles
					SharedProfileFolders oSharedFolders = null;

					// Load the shared profile XML with the new folder info
					DeserializeSharedProfileXML(m_strSharedProfileXML, out oSharedFolders);

					// Parse the given date time
					DateTime oDateTime = DateTime.Parse(strDateTime);

					// Add or update the folder transfer time
					oSharedFolders.SetTransferDateTime(strProfilePath, oDateTime);

					// Save new shared profile XML file
					SerializeSharedProfileXML(m_strSharedProfileXML, oSharedFolders);

					bSuccessful = true;
				}
			}

			return bSuccessful;
		}

		public bool CopySharedProfileFolders(string strTargetFolder)
		{
			bool bSuccessful = false;

			using (KdoFileSemaphore oKdoFileSemaphore = new KdoFileSemaphore(m_strSharedProfileParentFolder))
			{
				if (oKdoFileSemaphore.Seize())
				{
					try
					{
						Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass oDorvolin = new Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass();
						using (new ComDisposer(oDorvolin))
						{
							// Create the target folder if needed.
							if (false == oDorvolin.DirectoryExists(strTargetFolder, false))
							{
								oDorvolin.CreateDirectory(strTargetFolder);
							}

							// Preparations for managing shared profiles
							CheckSharedFolderIntegrity();

							// load the shared profile with folder info
							SharedProfileFolders oSharedFolders = null;
							DeserializeSharedProfileXML(m_strSharedProfileXML, out oSharedFolders);

							bool bFoundFolders = false;

							// Copy Shared Folders
							foreach (SharedFolderElement oFolderElement in oSharedFolders.FolderElements)
							{
								if (oDorvolin.DirectoryExists(oFolderElement.Name, false))
								{
									// Set up source paths
									string strSourceName = Path.GetFileName(oFolderElement.Name);
									string strSharedProfileTemp = Path.Combine(strTargetFolder, strSourceName);

									// Copy shared transfer profiles to new transfer temp folder
									CopyProfileFolder(oFolderElement.Name, strSharedProfileTemp, strSourceName);

									bFoundFolders = true;
								}
							}

							if (bFoundFolders)
							{
								SerializeSharedProfileXML(Path.Combine(strTargetFolder, cm_strSharedXMLFileName), oSharedFolders);

								bSuccessful = true;
							}
						}
					}
					catch (Exception exc)
					{
						LogMessage( exc.Message, 0, 0 );
						throw;		// rethrow same exception
					}
				}
			}

			return bSuccessful;
		}

		public bool CopySharedProfileFolder(string strProfileFolder, string strTargetFolder, bool bIncludeXML)
		{
			bool bSuccessful = false;

			using (KdoFileSemaphore oKdoFileSemaphore = new KdoFileSemaphore(m_strSharedProfileParentFolder))
			{
				if (oKdoFileSemaphore.Seize())
				{
					try
					{
						Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass oDorvolin = new Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass();
						using (new ComDisposer(oDorvolin))
						{
							// Create the target folder if needed.
							if (false == oDorvolin.DirectoryExists(strTargetFolder, false))
							{
								oDorvolin.CreateDirectory(strTargetFolder);
							}

							// Preparations for managing shared profiles
							CheckSharedFolderIntegrity();

							if (false == string.IsNullOrEmpty(strProfileFolder))
							{
								string strSourceName = Path.GetFileName(strProfileFolder);
								string strSourcePath = Path.Combine(m_strSharedProfileParentFolder, strSourceName);
								string strTargetPath = Path.Combine(strTargetFolder, strSourceName);

								if (oDorvolin.DirectoryExists(strSourcePath, false))
								{
									// Copy the specified shared profile folder
									CopyProfileFolder(strSourcePath, strTargetPath, strSourceName);
								}
							}

							if (bIncludeXML)
							{
								// load the shared profile with folder info
								SharedProfileFolders oSharedFolders = null;

								DeserializeSharedProfileXML(m_strSharedProfileXML, out oSharedFolders);

								string strXMLFile = Path.Combine(strTargetFolder, cm_strSharedXMLFileName);

								SerializeSharedProfileXML(strXMLFile, oSharedFolders);
							}

							bSuccessful = true;
						}
					}
					catch (Exception exc)
					{
						LogMessage( exc.Message, 0, 0 );
						throw;		// rethrow same exception
					}
				}
			}

			return bSuccessful;
		}

		public bool SaveSharedProfileXMLFromString(string strXML, string strTargetFolder)
		{
			bool bSuccessful = false;

			try
			{
				if (false == string.IsNullOrEmpty(strXML))
				{
					Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass oDorvolin = new Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass();
					using (new ComDisposer(oDorvolin))
					{
						// Create the target folder if needed.
						if (false == oDorvolin.DirectoryExists(strTargetFolder, false))
						{
							oDorvolin.CreateDirectory(strTargetFolder);
						}

						string strXMLFile = Path.Combine(strTargetFolder, cm_strSharedXMLFileName);

						oDorvolin.WriteFile(strXMLFile, strXML);

						bSuccessful = true;
					}
				}
			}
			catch (Exception exc)
			{
				LogMessage( exc.Message, 0, 0 );
			}

			return bSuccessful;
		}

		public string[] GetAvailableProfiles()
		{
			ArrayList oAvailableProfiles = new ArrayList();

			if (System.IO.Directory.Exists(m_strLocalProfilePath))
			{
				foreach (string strProfileFileName in System.IO.Directory.GetFiles(m_strLocalProfilePath, cm_strProfileFileSearchPattern))
				{
					string strFileName = new FileInfo(strProfileFileName).Name;

					if (string.Compare(cm_strImageProfileName, strFileName, true) != 0)
					{
						strFileName = strFileName.Substring(0, strFileName.Length - (cm_strScanProfileExt.Length));
						strFileName = FileNameConverter.OriginalName(strFileName);
						oAvailableProfiles.Add(strFileName);
					}
				}
			}

			return (string[])oAvailableProfiles.ToArray(typeof(string));
		}

		//
		// Private functions
		//
		private bool SaveVRSProfile()
		{
			bool bSuccessful = false;

			if (m_bVRSFullyCompatible)
			{
				VRSInfoClass objVRSInfo = new VRSInfoClass();

				using (new ComDisposer(objVRSInfo))
				{
					try
					{
						string strFolder = Path.GetDirectoryName(VRSProfilePath);
						strFolder = Path.Combine(strFolder, ProfileName);

						objVRSInfo.SaveVRSProfile(strFolder);
					
						bSuccessful = true;
					}
					catch (Exception exc)
					{
						LogMessage( exc.Message, 0, 0 );
					}
				}
			}

			return bSuccessful;
		}

		private void OnVRSProfileModified(ref SByte svProfilePath)
		{
			SetUsingLocalProfiles(true, DateTime.Now);
		}

		private void SourceChanged()
		{
			// File safe version of the changed source name.
			m_strFSSourceName = FileNameConverter.ValidName(m_strSourceName);

			// Construct new paths based on source.
			m_strLocalProfilePath = Path.Combine(m_strLocalProfileParentFolder, m_strFSSourceName);
			m_strSharedProfilePath = Path.Combine(m_strSharedProfileParentFolder, m_strFSSourceName);

			// Create base local folder if it doesn't already exist
			InitializeLocalFolder();

			// Make sure we have a short filename equivalent to the long-name folder...
			StringBuilder oStringBuilder = new StringBuilder(m_strLocalProfilePath.Length + 1);
			if (Environment.OSVersion.Platform == PlatformID.Win32NT)
				GetShortPathName(m_strLocalProfilePath, oStringBuilder, oStringBuilder.Capacity);
			else
				oStringBuilder.Append(m_strLocalProfilePath);
			m_strLocalProfilePathShort = oStringBuilder.ToString();

			// See if shared profiles exist for new source
			UpdateSharedProfilesExist();

			// Search folders and fill source profile members
			UpdateSourceProfileStatus();

			if (SourceProfilesAreShared == true)
			{
				// Make sure local profiles are synchronized with shared profiles
				UpdateLocalFromShared(false);
			}

			//
			// Changing sources causes the profile selection to be cleared...
			//
			ProfileName = "";
		}

		private void ProfileChanged()
		{
			// Save profile selection
			try
			{
				if ((string.IsNullOrEmpty(ProfileName) == false) && (string.IsNullOrEmpty(m_strFSSourceName) == false))
				{
					Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass oDorvolin = new Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass();
					using (new ComDisposer(oDorvolin))
					{
						if (oDorvolin.DirectoryExists(m_strLocalProfilePath, false))
						{
							string strStateFile = Path.Combine(m_strLocalProfilePath, cm_strStateFile);

							lock (m_oLockObject)
							{
								StreamWriter writer = File.CreateText(strStateFile);
								using (writer)
								{
									writer.WriteLine(ProfileName);
								}
							}
						}
					}
				}
			}
			catch (IOException ioe)
			{
				LogMessage( ioe.Message, 0, 0 );
			}
		}

		private void InitializeLocalFolder()
		{
			try
			{
				Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass oDorvolin = new Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass();
				using (new ComDisposer(oDorvolin))
				{
					// Create base local folder if it doesn't already exist
					if (oDorvolin.DirectoryExists(m_strLocalProfilePath, false) == false)
					{
						oDorvolin.CreateDirectory(m_strLocalProfilePath);
					}
				}
			}
			catch (Exception exc)
			{
				LogMessage( exc.Message, 0, 0 );
				throw;			// rethrow same exception
			}
		}

		private void UpdateLocalFromShared(bool bForceUpdate)
		{
			try
			{
				Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass oDorvolin = new Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass();
				using (new ComDisposer(oDorvolin))
				{
					using (KdoFileSemaphore oKdoFileSemaphore = new KdoFileSemaphore(m_strSharedProfileParentFolder))
					{
						if (oKdoFileSemaphore.Seize())
						{
							// Make sure shared profile still exists...
							if (oDorvolin.DirectoryExists(m_strSharedProfilePath, false))
							{
								// Only update when the local profiles don't match the shared ones on disk and
								// the local profiles are different from the remote ones on disk.
								DateTime dtShared = DateTime.MinValue;
								if (LocalProfilesNeedUpdating(out dtShared) || bForceUpdate)
								{
									// Get temp update folder
									string strTempUpdateFolder = m_strLocalProfilePath + cm_strUpdateExt;

									// Copy shared profile folder to local profile temp update folder
									CopyProfileFolder(m_strSharedProfilePath, strTempUpdateFolder, m_strFSSourceName);

									// Remove local profiles from disk
									oDorvolin.RemoveDirectory(m_strLocalProfilePath, true);

									// Move temp update profile to primary local folder
									RenameProfileFolder(strTempUpdateFolder, m_strLocalProfilePath);

									// Set flags to indicate using shared profiles...
									SetUsingLocalProfiles(false, dtShared);
								}
							}
						}
					}
				}
			}
			catch (Exception exc)
			{
				LogMessage( exc.Message, 0, 0 );
				throw;			// rethrow same exception
			}
		}

		private void CheckSharedFolderIntegrity()
		{
			DorvolinRobustFilesystemClass oDorvolin = new DorvolinRobustFilesystemClass();
			using (new ComDisposer(oDorvolin))
			{
				//
				// Create the parent folder if it doesn't exist
				//
				if (!oDorvolin.DirectoryExists(m_strSharedProfileParentFolder, false))
				{
					oDorvolin.CreateDirectory(m_strSharedProfileParentFolder);
				}
				else
				{
					if (!CrashRecovery())
					{
						CrashCleanup();
					}
				}
			}
		}

		private bool CrashRecovery()
		{
			bool bCrashRecovery = false;

			// If no source name, nothing to recover
			if (string.IsNullOrEmpty(m_strFSSourceName))
			{
				return false;
			}

			Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass oDorvolin = new Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass();
			using (new ComDisposer(oDorvolin))
			{
				// No need to recover if no primary profile is found
				// Also the save/update profiles must exist
				if (!(oDorvolin.FileExists(m_strSharedProfileXML, false) &&
					  oDorvolin.FileExists(m_strSharedProfileXML + cm_strUpdateExt, false) &&
					  oDorvolin.DirectoryExists(m_strSharedProfilePath, false) &&
					  oDorvolin.DirectoryExists(m_strSharedProfilePath + cm_strUpdateExt, false)))
				{
					// Nothing to recover
					return false;
				}

				try
				{
					// Move shared profile folder out of line
					RenameProfileFolder(m_strSharedProfilePath, m_strSharedProfilePath + cm_strSaveExt);

					// Move update profile folder in-line
					RenameProfileFolder(m_strSharedProfilePath + cm_strUpdateExt, m_strSharedProfilePath);

					// Delete previous profile folder
					oDorvolin.RemoveDirectory(m_strSharedProfilePath + cm_strSaveExt, true);

					// Move shared profile XML out of line
					oDorvolin.MoveFile(m_strSharedProfileXML, m_strSharedProfileXML + cm_strSaveExt);

					// Move update profile XML in-line
					oDorvolin.MoveFile(m_strSharedProfileXML + cm_strUpdateExt, m_strSharedProfileXML);

					// Delete previous XML
					oDorvolin.DeleteFile(m_strSharedProfileXML + cm_strSaveExt, true);

					// Crash Recovery Moved Files
					bCrashRecovery = true;
				}
				catch (Exception exc)
				{
					LogMessage( exc.Message, 0, 0 );
				}
			}

			// Return whether the crash recovery was successful
			return bCrashRecovery;
		}

		private void CrashCleanup()
		{
			bool bSharedProfileFoldersModified = false;

			Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass oDorvolin = new Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass();
			using (new ComDisposer(oDorvolin))
			{
				//
				// Restore missing XML file shared profile
				//
				if (!oDorvolin.FileExists(m_strSharedProfileXML, false))
				{
					if (oDorvolin.FileExists(m_strSharedProfileXML + cm_strSaveExt, false))
					{
						oDorvolin.MoveFile(m_strSharedProfileXML + cm_strSaveExt, m_strSharedProfileXML);
					}
				}

				//
				// Recover shared profile folder only if source name is not empty
				//
				if (!string.IsNullOrEmpty(m_strSharedProfilePath))
				{
					//
					// Recover missing profile folder
					//
					if (!oDorvolin.DirectoryExists(m_strSharedProfilePath, false))
					{
						if (oDorvolin.DirectoryExists(m_strSharedProfilePath + cm_strSaveExt, false))
						{
							RenameProfileFolder(m_strSharedProfilePath + cm_strSaveExt, m_strSharedProfilePath);
						}
						else
						{
							// Need the shared XML to contain all folders
							bSharedProfileFoldersModified = true;
						}
					}
				}

				//
				// Remove Left behind update XML shared profile
				//
				if (oDorvolin.FileExists(m_strSharedProfileXML + cm_strUpdateExt, false))
				{
					oDorvolin.DeleteFile(m_strSharedProfileXML + cm_strUpdateExt, true);
				}

				//
				// Remove Left behind save XML shared profile
				//
				if (oDorvolin.FileExists(m_strSharedProfileXML + cm_strSaveExt, false))
				{
					oDorvolin.DeleteFile(m_strSharedProfileXML + cm_strSaveExt, true);
				}

				//
				// Remove Left behind update folder only if source name is not empty
				//
				if (!string.IsNullOrEmpty(m_strSharedProfilePath))
				{
					//
					// Remove Left behind update folder
					//
					if (oDorvolin.DirectoryExists(m_strSharedProfilePath + cm_strUpdateExt, false))
					{
						oDorvolin.RemoveDirectory(m_strSharedProfilePath + cm_strUpdateExt, true);
					}

					//
					// Remove Left behind save folder
					//
					if (oDorvolin.DirectoryExists(m_strSharedProfilePath + cm_strSaveExt, false))
					{
						oDorvolin.RemoveDirectory(m_strSharedProfilePath + cm_strSaveExt, true);
					}
				}
			}

			// Update the shared XML normal folders
			SharedProfileFolders oSharedFolders = null;
			DeserializeSharedProfileXML(m_strSharedProfileXML, out oSharedFolders);

			if (bSharedProfileFoldersModified == true && oSharedFolders.Exists(m_strSharedProfilePath))
			{
				oSharedFolders.Remove(m_strSharedProfilePath, false);
				SerializeSharedProfileXML(m_strSharedProfileXML, oSharedFolders);
			}
		}
 
		private void SetUsingLocalProfiles(bool bLocal, DateTime dtModified)
		{
			// If shared profiles don't exist, then you don't call this function.
			if ( ! m_bSharedProfilesExist )
				return;

			// Set the SYNC and LOCAL file paths
			string strLocalProfilePath = Path.Combine(m_strLocalProfilePath, m_strFSSourceName);
			string strSyncFilePath = strLocalProfilePath + cm_strSyncExt;
			string strLocalFilePath = strLocalProfilePath + cm_strLocalExt;

			StreamWriter sw = null;
			try
			{
				// Obtain lock since using shared member variables 
				// and checking/modifying file system files/folders...
				lock( m_oLockObject )
				{
					if ( bLocal )
					{
						// Make sure the SYNC file doesn't exist,
						// create the LOCAL file, synchronize the modified times,
						// record our local status
						if ( File.Exists( strSyncFilePath ) )
							File.Delete( strSyncFilePath );
						sw = File.CreateText( strLocalFilePath );
						sw.Close();
						sw = null; // made for reliably closing in a finally block
						File.SetLastWriteTime( strLocalFilePath, dtModified );
						m_bSourceProfilesAreShared = false;
						m_bSourceIsModified = true;
					}
					else // use shared
					{
						// Make sure the LOCAL file doesn't exist,
						// Create the SYNC file, synchronize the modified times
						// record our shared status
						if ( File.Exists( strLocalFilePath ) )
							File.Delete( strLocalFilePath );
						sw = File.CreateText( strSyncFilePath );
						sw.Close();
						sw = null; // made for reliably closing in a finally block
						File.SetLastWriteTimeUtc( strSyncFilePath, dtModified.ToUniversalTime() );
						m_bSourceProfilesAreShared = true;
						m_bSourceIsModified = false;
					}
				}
			}
			catch (Exception exc)
			{
				LogMessage( exc.Message, 0, 0 );
				throw;
			}
			finally
			{
				if ( sw != null ) // only on exceptions
					sw.Close();
			}
		}

		private bool DeleteSelectedProfile(string strProfileName)
		{
			bool bSuccessful = false;

			try
			{
				string strProfileFileName = Path.Combine(m_strLocalProfilePath, strProfileName);
	
				// Check INI
				string strINIFileName = strProfileFileName + cm_strScanProfileExt;
				if (File.Exists(strINIFileName))
				{
					File.Delete(strINIFileName);
					bSuccessful = true;
				}
	
				// Check CPS
				string strVRSFileName = strProfileFileName + cm_strVRSProfileExt;
				if (File.Exists(strVRSFileName))
				{
					File.Delete(strVRSFileName);
					bSuccessful = true;
				}
			}
			catch (Exception exc)
			{
				LogMessage( exc.Message, 0, 0 );
				throw;			// rethrow same exception
			}

			return bSuccessful;
		}

		private void UpdateSourceProfileStatus()
		{
			// Only update flags if the source name is not empty
			if (!string.IsNullOrEmpty(m_strFSSourceName))
			{
				string strLocalProfilePath = Path.Combine(m_strLocalProfilePath, m_strFSSourceName);
				string strSyncFile = strLocalProfilePath + cm_strSyncExt;
				string strLocalFile = strLocalProfilePath + cm_strLocalExt;

				// If no shared profiles then no need to compare XMLs
				if (m_bSharedProfilesExist == false)
				{
					// Clear the source profile flags
					m_bSourceProfilesAreShared = false;
					m_bSourceIsModified = false;
					return;
				}

				Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass oDorvolin = new Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass();
				using (new ComDisposer(oDorvolin))
				{
					// Check the sync and local file flags
					if (oDorvolin.FileExists(strLocalFile, false))
					{
						m_bSourceProfilesAreShared = false;
						m_bSourceIsModified = true;
					}
					else
					{
						if (oDorvolin.FileExists(strSyncFile, false))
						{
							m_bSourceProfilesAreShared = true;
							m_bSourceIsModified = false;
						}
						else
						{
							// Check to see if there are profiles in the local folder
							String[] strProfiles = null;
							oDorvolin.GetFiles(m_strLocalProfilePath, "*"+cm_strScanProfileExt, out strProfiles);
							if (strProfiles != null && strProfiles.Length > 0)
							{
								m_bSourceProfilesAreShared = false;
								SetUsingLocalProfiles(true, DateTime.Now);
							}
							else
							{
								m_bSourceProfilesAreShared = true;
								m_bSourceIsModified = false;
							}
						}
					}
				}
			}
			else
			{
				// Clear the source profile flags
				m_bSourceProfilesAreShared = false;
				m_bSourceIsModified = false;
			}
		}

		private void LogMessage( string strMsg, int nErr, int nScanSourceErr )
		{
			CaptureLog oLogger = new CaptureLog();

			// Compute the name of the caller
			string strCaller = new StackFrame( 1, true ).ToString();
			try
			{
				string strTrace = new StackTrace( 1 ).ToString().Trim( );
				string[] aTrace = strTrace.Split( new char[] { '\t' } );

				if ( aTrace.Length > 1 )
				{
					// There is a known function call
					strCaller = aTrace[1].Trim( ).Substring( 3 );
				}
			}
			catch ( Exception )
			{
				// We tried to find out who called us, but we failed
				// We'll just pretend we didn't call anyone :)
			}

			// add error
			oLogger.LogError(strCaller, 0, 0, nErr, nScanSourceErr, 0, strMsg.Replace(Environment.NewLine, string.Empty), "", "");			
		}

		private void InitRegistryData()
		{
			// Make sure we have initialized the registry data, but only do it once
			if (sm_bRegistryDataInitialized == false)
			{
				lock ( sm_oDataLock )
				{
					if (sm_bRegistryDataInitialized == false)
					{
						sm_strAscentServerFiles = AscentInfo.ServerPath;
						sm_strAscentLocalFiles = AscentInfo.LocalPath;


						sm_bRegistryDataInitialized = true;
					}
				}
			}
		}

		private void DeserializeSharedProfileXML(string strFilePath, out SharedProfileFolders oSharedFolders )
		{
			StreamReader reader = null;

			Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass oDorvolin = new Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass();
			using (new ComDisposer(oDorvolin))
			{
				// If XML file Path does not exists, then create a 
				// new empty shared profile XML
				bool bCreateNewFile = !oDorvolin.FileExists(strFilePath, false);

				// Put us in a state where we can be queried for statuses
				oDorvolin.OperationStart(strFilePath, "");

				// Repeat the operation while the file system asks for a retry.
				bool bInvokeReTry = false;
				do
				{
					try
					{
						bInvokeReTry = false;

						// On first execution, if CreateNewFile was true
						// Create the XML file and close it so we can open it...
						if (bCreateNewFile)
						{
							CreateSharedProfileXML(strFilePath);
							bCreateNewFile = false; 
						}

						// Load the Shared Profile XML document
						XmlSerializer serializer = new XmlSerializer( typeof( SharedProfileFolders ) );

						// Open read to with UTF-8 Encoding
						reader = new StreamReader(strFilePath, new UTF8Encoding( ));

						// Deserialize the XML file
						oSharedFolders = (SharedProfileFolders)serializer.Deserialize(reader);
					}
					catch (Exception exc)
					{
						// Handle error, set out param to null
						oSharedFolders = null;

						// Notify the file system lib that we encountered an error so it
						// can log and generate alarms.  At the same time check if
						// we should retry.
						bInvokeReTry = oDorvolin.OperationNeedsRetry(true);

						if (!bInvokeReTry)
						{
							LogMessage( exc.Message, 0, 0 );
							throw;		// rethrow same exception
						}
					}
					finally
					{
						if (reader != null)
							reader.Close();
					}
				}
				while (bInvokeReTry);
			}
		}

		private void SerializeSharedProfileXML(string strFilePath, SharedProfileFolders oSharedFolders)
		{
			Stream stream = null;
			XmlTextWriter writer = null;

			Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass oDorvolin = new Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass();
			using (new ComDisposer(oDorvolin))
			{
				// now just start updating the file and trap errors to the
				// file system component, and check for retry.
				oDorvolin.OperationStart("", strFilePath);

				// Repeat the operation while the file system asks for a retry.
				bool bInvokeReTry = false;
				do
				{
					try
					{
						bInvokeReTry = false;

						// Load the Shared Profile XML document
						XmlSerializer serializer = new XmlSerializer( typeof( SharedProfileFolders ) );

						// Open the file for create, read-write
						stream = new FileStream(strFilePath, FileMode.Create);

						// Creaet XML writer
						writer = new XmlTextWriter(stream, new UTF8Encoding(/*BOM*/));

						// get current VRS Disable/Enable shared profiles from ACConfig
						oSharedFolders.DisableSharingProfiles	= GetDisableSharingProfilesFromACConfig();

						// Format the resulting XML
						writer.Formatting = Formatting.Indented;

						// Serialize the XML file
						serializer.Serialize(writer, oSharedFolders);
					}
					catch (Exception exc)
					{
						// Notify the file system lib that we encountered an error so it
						// can log and generate alarms.  At the same time check if
						// we should retry.
						bInvokeReTry = oDorvolin.OperationNeedsRetry(true);

						if (!bInvokeReTry)
						{
							LogMessage( exc.Message, 0, 0 );
							throw;		// rethrow same exception
						}
					}
					finally
					{
						if (writer != null)
						{
							writer.Close();
							writer = null;
						}

						if (stream != null)
							stream.Close();
					}
				}
				while (bInvokeReTry);
			}
		}

		private void CreateSharedProfileXML(string strFilePath)
		{
			// Setup data structure
			SharedProfileFolders oSharedFolders = new SharedProfileFolders();

			// Set data structure values based on folders present.
			string[] astrSharedFolders = System.IO.Directory.GetDirectories(m_strSharedProfileParentFolder);
			foreach (string strFolder in astrSharedFolders)
			{
				oSharedFolders.SetDateTime(strFolder, System.IO.Directory.GetLastWriteTimeUtc(strFolder));
			}

			// Serialize and write the new empty profile info
			SerializeSharedProfileXML(strFilePath, oSharedFolders);
		}

		private bool LocalProfilesNeedUpdating(out DateTime dtShared)
		{
			bool bNeedsUpdating = false;

			// Get the SYNC file name
			string strLocalProfilePath = Path.Combine(m_strLocalProfilePath, m_strFSSourceName);
			string strSyncFilePath = strLocalProfilePath + cm_strSyncExt;

			// Sync with the local profile time in UTC
			DateTime dtSync = File.GetLastWriteTimeUtc(strSyncFilePath);

			SharedProfileFolders oSharedFolders = null;
			DeserializeSharedProfileXML(m_strSharedProfileXML, out oSharedFolders);
			dtShared = oSharedFolders.GetDateTime(m_strSharedProfilePath);

			// Compare date times
			if (DateTimeCompareWithBuffer(dtSync,dtShared) < 0)
			{
				bNeedsUpdating = true;
			}

			return bNeedsUpdating;
		}
		
		private void CopyProfileFolder(string strFromPath, string strToPath, string strSourceName)
		{
			Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass oDorvolin = new Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass();
			using (new ComDisposer(oDorvolin))
			{
				// Copy source to destination
				oDorvolin.CopyDirectory(strFromPath, strToPath);

				// Update local and sync flag
				if (false == string.IsNullOrEmpty(strSourceName))
				{
					string filePath = Path.Combine(strToPath, strSourceName + cm_strLocalExt);
					if (oDorvolin.FileExists(filePath, false))
					{
						oDorvolin.DeleteFile(filePath, true);
					}

					filePath = Path.Combine(strToPath, strSourceName + cm_strSyncExt);
					if (oDorvolin.FileExists(filePath, false))
					{
						oDorvolin.DeleteFile(filePath, true);
					}
				}
			}
		}

		private void RenameProfileFolder(string strFromPath, string strToPath)
		{
			Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass oDorvolin = new Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass();
			using (new ComDisposer(oDorvolin))
			{
				// Copy from Path to To Path
				oDorvolin.CopyDirectory(strFromPath, strToPath);

				// Delete from path
				oDorvolin.RemoveDirectory(strFromPath, true);
			}
		}

		private void UpdateSharedProfilesExist()
		{
			m_bSharedProfilesExist = false;
			try
			{
				Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass oDorvolin = new Galtarix.DorvolinFileSys.DorvolinRobustFilesystemClass();
				using (new ComDisposer(oDorvolin))
				{
					if (oDorvolin.DirectoryExists(m_strSharedProfilePath, false))
					{
						string[] asFileNames;
						oDorvolin.GetFiles(m_strSharedProfilePath, "*"+cm_strScanProfileExt, out asFileNames);

						if ((asFileNames != null) && (asFileNames.GetLength(0) > 0))
						{
							m_bSharedProfilesExist = true;
						}
					}
				}
			}
			catch (UnauthorizedAccessException uae)
			{
				LogMessage( uae.Message, 0, 0 );
			}
			catch (DirectoryNotFoundException)
			{
			}
		}

		private Assembly GetConfigureScannerAssembly()
		{
			Assembly oConfigureScannerAssembly = null;
 
			if (false == string.IsNullOrEmpty(m_strVRSBinaryPath))
			{
				string strVRSConfigAssembly = Path.Combine(m_strVRSBinaryPath, cm_strVRSConfigAssemblyFile);

				try
				{
					oConfigureScannerAssembly = Assembly.LoadFrom( strVRSConfigAssembly );
				}
				catch (FileNotFoundException fnfe)
				{
					LogMessage( fnfe.Message, 0, 0 );
				}
			}

			return oConfigureScannerAssembly;
		}

		private int DateTimeCompareWithBuffer(DateTime oDateTime1, DateTime oDateTime2)
		{
			TimeSpan oBuffer = new TimeSpan(0, 0, 0, 1, 0); // 1 second buffer between DateTimes before considered identical
			TimeSpan oSpan = oDateTime1.Subtract(oDateTime2).Duration();

			if (oSpan <= oBuffer)
			{
				return 0;
			}

			return DateTime.Compare( oDateTime1, oDateTime2 );
		}

		private int GetDisableSharingProfilesFromACConfig()
		{
			int nRetDisableSharingProfiles = 0;
			try
			{
				ACConfiguration.ACConfig acConfig = new ACConfiguration.ACConfig();
				acConfig.Initialize("","");
				DataElement configXml = new DataElement();
				configXml.SetXmlString(acConfig.Read());
				DataElement oACIServerElement = configXml.FindChildElementByName(AC_CONFIG_ACISERVER_ATTR);	// find ACIServer element
				if (oACIServerElement!=null && !oACIServerElement.IsNull())
				{	// Get Server element
					nRetDisableSharingProfiles = oACIServerElement.GetIntAttribute(AC_CONFIG_SHARING_PROFILES_ATTR, 0);	// get DisableSharingProfiles attribute
				}			
			}
			catch (Exception)
			{
				// Failed to read ACConfig.xml, just assume that the DisableSharingProfiles is 0
				nRetDisableSharingProfiles = 0;
			}
			return nRetDisableSharingProfiles;
		}

		private bool UpdateDisableSharingProfilesSettingToXMLFile()
		{
			bool bRet = true;
			try
			{
				// Read DisableSharingProfiles from the registry that is upadated by
				// CVRSProfileMigrator and then updates CVRSProfileMigrator Article COM Data (which is acMultiSeverProfile.xml)
				// When Scan Station application starts, the VRSService reads the Disable Sharing profile setting in
				// HKCU\Software\Galtarix\Scan\1.0\VRSService\IACServerUploadInfo\{GUID} registry and use it in code
				SharedProfileFolders oSharedFolders = new SharedProfileFolders();
				DeserializeSharedProfileXML(m_strSharedProfileXML, out oSharedFolders);
				oSharedFolders.DisableSharingProfiles	= GetDisableSharingProfilesFromACConfig();
				SerializeSharedProfileXML(m_strSharedProfileXML, oSharedFolders);
			}
			catch(Exception  )
			{
				bRet = false;
			}
			return bRet;
		}

		//
		// Implementation data
		//
		private string m_strLocalProfileParentFolder;
		private string m_strSharedProfileParentFolder;

		// The real full, possibly unicode source name.
		string m_strSourceName;
		// FS - File Safe Version of m_strSourceName
		string m_strFSSourceName;

		// A validated profile name; relative to the source folder.
		private string	m_strProfileName;
		// Full local path to profile path
		string	m_strLocalProfilePath;
		// Full shared path to profile path
		string	m_strSharedProfilePath;
		// Full shared path to XML file path.
		string	m_strSharedProfileXML;
		// Source is modified
		bool	m_bSourceIsModified;
		// Source profiles are shared
		bool	m_bSourceProfilesAreShared;
		// Short name version of m_strLocalProfilePath
		string  m_strLocalProfilePathShort;
		// Shared profiles exist for current source to use
		bool	m_bSharedProfilesExist = false;

		private ProfNotifyClass  m_oVRSProfNotify;

		private string m_strVRSBinaryPath;
		private bool m_bVRSFullyCompatible;
		private bool m_bVRSPartiallyCompatible;
		private const string cm_strProfileFileSearchPattern	= "*.ini";
		private const string cm_strScanProfileExt			= ".ini";
		private const string cm_strVRSProfileExt			= ".cps";
		private const string cm_strLocalFolderName			= "ScannerProfiles";
		private const string cm_strSharedFolderName			= "SharedScannerProfiles";
		private const string cm_strSharedXMLFileName		= "SharedProfileMod.xml";
		private const string cm_strUpdateExt				= ".update";
		private const string cm_strSaveExt					= ".save";
		private const string cm_strLocalExt					= ".local";
		private const string cm_strSyncExt					= ".sync";
		private const string cm_strStateFile				= "state.txt";
		private const string cm_strImageProfileName			= "__ImageAddress__.ini";
		private const string cm_strVRSInfoFile				= "VRSInfo.dll";
		private const string cm_strVRSConfigAssemblyFile	= "ScannerConfigUI.dll";
		private const string cm_strActiveProfileKey			= "Software\\Galtarix\\Condor\\1.0\\Settings";
		private const string cm_strActiveProfileValue		= "Active profile name";
		private const string cm_strProfileFolderKey			= "Software\\Galtarix\\Condor";
		private const string cm_strProfileFolderValue		= "Path";
		private const string AC_CONFIG_ACISERVER_ATTR		= "ACIServer";
		private const string AC_CONFIG_SHARING_PROFILES_ATTR	= "DisableSharingProfiles";
		internal const int cm_nSharingProfilesDisabled		= 1;

		//
		// Registry data
		//
		private object m_oLockObject = new object();

		private static bool sm_bRegistryDataInitialized	= false;
		private static object sm_oDataLock				= new object();
		private static string sm_strAscentServerFiles;
		private static string sm_strAscentLocalFiles;

		private bool m_bAlreadyDisposed;
	}

} // end of namespace: Galtarix.AscentCapture.ScanSource
