// Stand-in for the outside COM library Galtarix.DorvolinFileSys (the "robust" file system), second part: the
// interfaces through which the ACI service (002) reaches the class, as the COM interop assembly shapes them
// (DorvolinRobustFilesystem can be created with new), and the members only 002 calls.
using System;
using System.IO;
using System.Runtime.InteropServices;

namespace Galtarix.DorvolinFileSys
{
	public interface IDorvolinRobustFilesystem
	{
		bool FileExists(string strPath, bool bRetry);
		bool DirectoryExists(string strPath, bool bRetry);
		void OperationStart(string strReadPath, string strWritePath);
		bool OperationNeedsRetry(bool bLogError);
		void CopyDirectory(string strFrom, string strTo);
		void CopyFile(string strFrom, string strTo);
		void CreateDirectory(string strPath);
		void DeleteFile(string strPath, bool bForce);
		void RemoveDirectory(string strPath, bool bRecursive);
		void SetRetrySeconds(int nSeconds);
		void SetFileAttributes(string strPath, int nAttributes);
	}

	[ComImport, Guid("5B1C2E4A-7D3F-4E61-9A2B-0C8D7E6F5A41"), CoClass(typeof(DorvolinRobustFilesystemClass))]
	public interface DorvolinRobustFilesystem : IDorvolinRobustFilesystem
	{
	}

	public partial class DorvolinRobustFilesystemClass : DorvolinRobustFilesystem
	{
		// How long later operations retry a transient failure.
		public void SetRetrySeconds(int nSeconds)
		{
			m_nRetrySeconds = nSeconds;
		}

		// Copies a file, replacing the target; the target's folder is created if missing.
		public void CopyFile(string strFrom, string strTo)
		{
			Robust(() =>
			{
				string strFolder = Path.GetDirectoryName(Path.GetFullPath(strTo));
				Directory.CreateDirectory(strFolder);
				if (File.Exists(strTo))
					File.SetAttributes(strTo, FileAttributes.Normal);
				File.Copy(strFrom, strTo, true);
			});
		}

		// Sets a file's attributes (the FileAttributes bits).
		public void SetFileAttributes(string strPath, int nAttributes)
		{
			Robust(() => File.SetAttributes(strPath, (FileAttributes)nAttributes));
		}
	}
}
