// Stand-in for Galtarix.AC_RENLETEC.KdoFileSemaphore of the outside library Galtarix.AC_RENLETEC: a lock on a
// folder that holds across processes. It is a lock file beside the folder ("<folder>.lock"), created exclusively
// and holding the owner's process id; a lock file whose process is gone is taken over.
using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Threading;

namespace Galtarix.AC_RENLETEC
{
	public class KdoFileSemaphore : IDisposable
	{
		private const int cm_nTimeoutSeconds = 60;
		private const int cm_nPauseMs = 50;

		private readonly string m_strLockFile;
		private FileStream m_oLock;

		public KdoFileSemaphore(string strFolder)
		{
			m_strLockFile = strFolder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + ".lock";
		}

		// Takes the lock, waiting for another holder up to a minute; false if it could not be had.
		public bool Seize()
		{
			if (m_oLock != null)
				return true;

			Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(m_strLockFile)));
			DateTime dtGiveUp = DateTime.UtcNow.AddSeconds(cm_nTimeoutSeconds);
			while (true)
			{
				try
				{
					m_oLock = new FileStream(m_strLockFile, FileMode.CreateNew, FileAccess.Write, FileShare.Read);
					byte[] abPid = Encoding.ASCII.GetBytes(Process.GetCurrentProcess().Id.ToString());
					m_oLock.Write(abPid, 0, abPid.Length);
					m_oLock.Flush();
					return true;
				}
				catch (IOException)
				{
					if (HolderIsGone())
					{
						try { File.Delete(m_strLockFile); } catch (IOException) { }
						continue;
					}
				}
				if (DateTime.UtcNow > dtGiveUp)
					return false;
				Thread.Sleep(cm_nPauseMs);
			}
		}

		public void Dispose()
		{
			if (m_oLock != null)
			{
				m_oLock.Dispose();
				m_oLock = null;
				File.Delete(m_strLockFile);
			}
		}

		// True when the lock file names a process that no longer runs.
		private bool HolderIsGone()
		{
			string strPid;
			try
			{
				strPid = File.ReadAllText(m_strLockFile).Trim();
			}
			catch (IOException)
			{
				return false;
			}
			int nPid;
			if (!int.TryParse(strPid, out nPid))
				return File.Exists(m_strLockFile) && (DateTime.UtcNow - File.GetLastWriteTimeUtc(m_strLockFile)).TotalSeconds > 5;
			try
			{
				return Process.GetProcessById(nPid).HasExited;
			}
			catch (ArgumentException)
			{
				return true;
			}
		}
	}
}
