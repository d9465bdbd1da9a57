// Stand-in for the outside COM library Galtarix.DorvolinFileSys (the "robust" file system): file and folder
// operations over System.IO that retry transient I/O failures for a while. This file holds the members the scan
// source (019) calls; the class is partial so that other callers' members live in their own file.
using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Threading;

namespace Galtarix.DorvolinFileSys
{
	public partial class DorvolinRobustFilesystemClass
	{
		// How long an operation is retried after a transient failure, and the pause between tries.
		protected int m_nRetrySeconds = 10;
		protected const int cm_nRetryPauseMs = 200;

		// The operation started by OperationStart, for OperationNeedsRetry.
		private DateTime m_dtOperationStart = DateTime.MinValue;
		private string m_strOperationRead = "";
		private string m_strOperationWrite = "";

		public bool DirectoryExists(string strPath, bool bRetry)
		{
			return Directory.Exists(strPath);
		}

		public bool FileExists(string strPath, bool bRetry)
		{
			return File.Exists(strPath);
		}

		public void CreateDirectory(string strPath)
		{
			Robust(() => Directory.CreateDirectory(strPath));
		}

		// Removes a folder; a folder that is not there is already removed.
		public void RemoveDirectory(string strPath, bool bRecursive)
		{
			Robust(() => { if (Directory.Exists(strPath)) Directory.Delete(strPath, bRecursive); });
		}

		// Moves a file, replacing the target.
		public void MoveFile(string strFrom, string strTo)
		{
			Robust(() =>
			{
				if (File.Exists(strTo) && File.Exists(strFrom))
					File.Delete(strTo);
				File.Move(strFrom, strTo);
			});
		}

		// Deletes a file (bForce: also when it is read-only); a file that is not there is already deleted.
		public void DeleteFile(string strPath, bool bForce)
		{
			Robust(() =>
			{
				if (!File.Exists(strPath))
					return;
				if (bForce)
					File.SetAttributes(strPath, FileAttributes.Normal);
				File.Delete(strPath);
			});
		}

		// Copies a folder with its sub-folders into the target (created if missing), replacing files of the same name.
		// A missing source folder copies nothing.
		public void CopyDirectory(string strFrom, string strTo)
		{
			if (!Directory.Exists(strFrom))
				return;
			Robust(() => Directory.CreateDirectory(strTo));
			foreach (string strFile in Directory.GetFiles(strFrom))
			{
				string strTarget = Path.Combine(strTo, Path.GetFileName(strFile));
				Robust(() => { File.Copy(strFile, strTarget, true); File.SetLastWriteTimeUtc(strTarget, File.GetLastWriteTimeUtc(strFile)); });
			}
			foreach (string strDir in Directory.GetDirectories(strFrom))
			{
				CopyDirectory(strDir, Path.Combine(strTo, Path.GetFileName(strDir)));
			}
		}

		// Last write time (UTC) of a folder or a file.
		public DateTime GetLastWriteTime(string strPath)
		{
			if (Directory.Exists(strPath))
				return Directory.GetLastWriteTimeUtc(strPath);
			if (!File.Exists(strPath))
				throw new FileNotFoundException("The file or folder does not exist.", strPath);
			return File.GetLastWriteTimeUtc(strPath);
		}

		public string ReadFile(string strPath)
		{
			string strText = null;
			Robust(() => strText = File.ReadAllText(strPath, Encoding.UTF8));
			return strText;
		}

		public void WriteFile(string strPath, string strText)
		{
			Robust(() => File.WriteAllText(strPath, strText, new UTF8Encoding(false)));
		}

		public void GetFiles(string strFolder, string strPattern, out string[] astrFiles)
		{
			string[] astrFound = null;
			Robust(() => astrFound = Directory.GetFiles(strFolder, strPattern));
			astrFiles = astrFound;
		}

		// Starts an operation that the caller does itself on the given read and/or write path.
		public void OperationStart(string strReadPath, string strWritePath)
		{
			m_dtOperationStart = DateTime.UtcNow;
			m_strOperationRead = strReadPath ?? "";
			m_strOperationWrite = strWritePath ?? "";
		}

		// The caller's operation failed: true (after a pause) while the retry time since OperationStart lasts.
		public bool OperationNeedsRetry(bool bLogError)
		{
			bool bRetry = (DateTime.UtcNow - m_dtOperationStart).TotalSeconds < m_nRetrySeconds;
			if (bLogError)
				Trace.WriteLine(string.Format("File operation failed (read '{0}', write '{1}'){2}", m_strOperationRead, m_strOperationWrite, bRetry ? ", retrying" : ""));
			if (bRetry)
				Thread.Sleep(cm_nRetryPauseMs);
			return bRetry;
		}

		// Runs an operation, retrying it on I/O failures other than a missing file or folder while the retry time lasts.
		protected void Robust(Action oOperation)
		{
			DateTime dtStart = DateTime.UtcNow;
			while (true)
			{
				try
				{
					oOperation();
					return;
				}
				catch (IOException exc) when (!(exc is FileNotFoundException) && !(exc is DirectoryNotFoundException)
					&& (DateTime.UtcNow - dtStart).TotalSeconds < m_nRetrySeconds)
				{
					Thread.Sleep(cm_nRetryPauseMs);
				}
			}
		}
	}
}
