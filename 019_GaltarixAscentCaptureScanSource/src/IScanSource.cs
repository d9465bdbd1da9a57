/*
 * Declares a scan source contract exposed to COM as a dual interface, so clients can bind through
 * the vtable or through IDispatch. It covers the source's name and profile paths, dialogs for
 * adding scanners and managing profiles, shared profile operations, and reading, setting and
 * comparing profile folder times as strings.
 */
using System;
using System.Runtime.InteropServices;

namespace Galtarix.AscentCapture.ScanSource
{
	// The IScanSource interface is defined for COM interop.
	[Guid("00786F63-792E-425d-B3F1-2EB96B261169"), InterfaceType(ComInterfaceType.InterfaceIsDual), ComVisible(true)]
	public interface IScanSource
	{
      /// <summary>
      /// Dispose is a plain member here, so COM clients can call it through this interface.
      /// </summary>
      void Dispose();
		string SourceName { get; set;}
		string ProfileName {get; set;}
		string ScanProfilePath {get;}
		string VRSProfilePath {get;}
		bool SourceIsModified{get; set;}
		bool SourceProfilesAreShared {get;}

		bool ShowAddScannerDialog();
		bool ShowLoadProfileDialog();
		bool ShowSaveProfileDialog();
		bool ShowDeleteProfileDialog();
		bool SaveProfilesAsShared();
		bool RevertToSharedProfiles();
		bool UpdateFromRemote(string strUploadFolder);
		bool ValidProfileFileExists();
		bool SpecifiedSourceIsModified(string strSourceName);
		bool SharedProfilesExist();
		bool VRSProfileNeedsToBeLoaded();
		bool SetVRSProfile();
		string GetDefaultProfile();
		void ConnectVRSProfileNotify();
		void DisconnectVRSProfileNotify();
		bool AddScannerDialogAvailable();
		void SetVRSLocation(string strVRSLocation);
		string GetSharedProfileXMLString();
		/// <summary>
		/// Times are passed as strings here and in the folder time methods below.
		/// </summary>
		int CompareProfileFolderDateTime(string strDateTime1, string strDateTime2);
		string CopySourceProfilesForTransfer(string strScanSourceFolderName);
		string GetProfileFolderModifiedDateTime(string strFolder);
		bool SetProfileFolderModifiedDateTime(string strFolder, string strDateTime);
		string GetProfileFolderTransferDateTime(string strFolder);
		bool SetProfileFolderTransferDateTime(string strFolder, string strDateTime);
		bool CopySharedProfileFolders(string strTargetFolder);
		/// <summary>
		/// The bIncludeXML flag applies to this single-folder copy only; CopySharedProfileFolders
		/// takes no such flag.
		/// </summary>
		bool CopySharedProfileFolder(string strProfileFolder, string strTargetFolder, bool bIncludeXML);
		bool SaveSharedProfileXMLFromString(string strXML, string strTargetFolder);
	}
}
