// Stand-in for the outside library CabLib (a wrapper over the Windows cabinet API): compresses a folder into
// a .CAB file and extracts a .CAB file into a folder, handed on to Debian's gcab program.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;

namespace CabLib
{
	public class Compress
	{
		// Puts the files of s_Folder that match s_Filter (and of its sub-folders when b_IncludeSubFolders) into
		// s_CabFile, each under its path relative to s_Folder (only its name when b_StorePath is false).
		// s32_SplitSize (splitting into several cabinets) is not supported: 0 means one cabinet.
		public void CompressFolder(string s_Folder, string s_CabFile, string s_Filter, bool b_IncludeSubFolders, bool b_StorePath, int s32_SplitSize)
		{
			string strFolder = Path.GetFullPath(s_Folder);
			if (!Directory.Exists(strFolder))
				throw new DirectoryNotFoundException("The folder to compress does not exist: " + s_Folder);
			string strCab = Path.GetFullPath(s_CabFile);
			Directory.CreateDirectory(Path.GetDirectoryName(strCab));

			List<string> oArgs = new List<string> { "-c" };
			if (!b_StorePath)
				oArgs.Add("-n");
			oArgs.Add(strCab);
			SearchOption eOption = b_IncludeSubFolders ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly;
			foreach (string strFile in Directory.GetFiles(strFolder, string.IsNullOrEmpty(s_Filter) ? "*.*" : s_Filter, eOption))
				oArgs.Add(strFile.Substring(strFolder.Length).TrimStart(Path.DirectorySeparatorChar));
			if (File.Exists(strCab))
				File.Delete(strCab);
			Gcab.Run(strFolder, oArgs);
		}
	}

	public class Extract
	{
		// Extracts every file of s_CabFile into s_TargetFolder (created if missing), keeping stored sub-folders.
		public void ExtractFile(string s_CabFile, string s_TargetFolder)
		{
			string strCab = Path.GetFullPath(s_CabFile);
			if (!File.Exists(strCab))
				throw new FileNotFoundException("The cabinet file does not exist.", s_CabFile);
			string strTarget = Path.GetFullPath(s_TargetFolder);
			Directory.CreateDirectory(strTarget);
			Gcab.Run(strTarget, new List<string> { "-x", strCab });
		}
	}

	internal static class Gcab
	{
		internal static void Run(string strWorkingFolder, List<string> oArgs)
		{
			ProcessStartInfo oStart = new ProcessStartInfo("gcab");
			oStart.WorkingDirectory = strWorkingFolder;
			oStart.UseShellExecute = false;
			oStart.RedirectStandardError = true;
			oStart.RedirectStandardOutput = true;
			List<string> oQuoted = new List<string>();
			foreach (string strArg in oArgs)
				oQuoted.Add("\"" + strArg.Replace("\\", "\\\\").Replace("\"", "\\\"") + "\"");
			oStart.Arguments = string.Join(" ", oQuoted);
			using (Process oProcess = Process.Start(oStart))
			{
				string strOut = oProcess.StandardOutput.ReadToEnd();
				string strError = oProcess.StandardError.ReadToEnd();
				oProcess.WaitForExit();
				if (oProcess.ExitCode != 0)
					throw new IOException("gcab failed (" + oProcess.ExitCode + "): " + strError + strOut);
			}
		}
	}
}
