/*
 * Produces VB script projects under the admin Scripts folder. A derived generator first calls
 * CreateScriptProject. That call picks a template folder for the newest Visual Studio or VB
 * Express version found in the registry and copies it to Scripts\<id>\<name>. It then renames the
 * copied files and replaces %...% macros in every file, recursively, with fresh GUIDs and paths.
 * The generator next builds a CodeDOM namespace, adds the common imports and calls SaveScript,
 * which renders the namespace into that same folder with the shared VB provider and options.
 */
using System;
using System.Text.RegularExpressions;
using System.IO;
using System.CodeDom;
using System.CodeDom.Compiler;
using System.Text;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.FileIO;
using Microsoft.Win32;

using AscentInfo = Galtarix.RENLETEC.Configuration.AscentInfo;

namespace Galtarix.AscentCapture.Scripting.NetScript
{
	internal abstract class ScriptGeneratorBase
	{
		/// <summary>
		/// This provider is used by every SaveScript call, and its FileExtension gives the saved
		/// file's suffix.
		/// </summary>
		private CodeDomProvider m_oProvider;
		private CodeGeneratorOptions m_oOptions;

		private enum VBVersion { Unknown = 0, VB2005 = 1, VB2008 = 2, VB2010 = 3 }

		public ScriptGeneratorBase()
		{
			// hard-wired for VB!
			m_oProvider = new VBCodeProvider();

			m_oOptions = new CodeGeneratorOptions();
			// VerbatimOrder keeps members in the order they were added, so generated fields follow
			// the order of the index fields.
			m_oOptions.VerbatimOrder = true;
			m_oOptions.IndentString = "\t";
			m_oOptions.BlankLinesBetweenMembers = true;

		}

		#region Script Project Management

		protected void CreateScriptProject(string strScriptID, string strScriptName, string strProjectName, string strStartModule)
		{
			this.CreateScriptProjectUsingTemplate(strScriptID, strScriptName, strProjectName, strStartModule);
		}

		protected string GetAdminScriptsFolder()
		{
			// The result has no trailing backslash, so callers insert the separator themselves.
			return AscentInfo.ServerPath + "\\AdminDB\\Scripts";
		}

		internal static string ReplaceNonAlphanumericCharacters(string strSource)
		{
			// \W matches any character that is not a letter, digit or underscore, and each such
			// character becomes one underscore. For example, "Invoice Date-2" becomes
			// "Invoice_Date_2", and both "A-B" and "A B" become "A_B".
			Regex oRegex = new Regex(@"\W");
			return oRegex.Replace(strSource, "_");
		}

		#endregion

        #region Namespace Generation

        /// <summary>
        /// These imports appear at the top of each generated source file, so script code can use
        /// types from these namespaces without qualification.
        /// </summary>
        protected void AddCommonImports(ref CodeNamespace oNamespace)
		{
			oNamespace.Imports.Add(new CodeNamespaceImport("System"));
			oNamespace.Imports.Add(new CodeNamespaceImport("System.Collections.Generic"));
			oNamespace.Imports.Add(new CodeNamespaceImport("System.Text"));
			oNamespace.Imports.Add(new CodeNamespaceImport("Galtarix.AscentCapture.Scripting"));
			oNamespace.Imports.Add(new CodeNamespaceImport("Galtarix.AscentCaptureModule"));
		}

		protected void SaveScript(string strScriptID, string strScriptName, string strFilename, CodeNamespace oNamespace)
		{
			// The target folder is the one CreateScriptProjectUsingTemplate copied the template
			// into. Callers pass names that are already sanitised, and sanitising them again there
			// leaves them unchanged. If the project was not created first, the folder does not
			// exist and StreamWriter fails.
			string strPath = String.Format("{0}\\{1}\\{2}\\{3}.{4}",
				this.GetAdminScriptsFolder(),
				strScriptID,
				strScriptName,
				strFilename,
				m_oProvider.FileExtension);

			TextWriter tw = null;
			try
			{
				// Passing false overwrites any existing file of the same name instead of appending
				// to it.
				tw = new StreamWriter(strPath, false);
				m_oProvider.GenerateCodeFromNamespace(oNamespace, tw, m_oOptions);
			}
			finally
			{
				if (tw != null)
				{
					tw.Close();
				}
			}
		}

        #endregion

        private void CreateScriptProjectUsingTemplate(string strScriptID, string strScriptName, string strProjectName, string strStartModule)
		{
#pragma warning disable 219
			string strSafeProjectName = ReplaceNonAlphanumericCharacters(strProjectName);
#pragma warning restore 219
			string strSafeScriptName = ReplaceNonAlphanumericCharacters(strScriptName);

			string strScriptsDir = this.GetAdminScriptsFolder();

			string strSourceDir;

			// The newest installed version wins. If none is found, Unknown reaches the default
			// branch and throws before anything is copied.
			switch (GetInstalledVBVersion())
			{
				case VBVersion.VB2010:
					strSourceDir = Path.Combine(strScriptsDir, "VB2010Template");
					break;
				case VBVersion.VB2008:
					strSourceDir = Path.Combine(strScriptsDir, "VB2008Template");
					break;
				case VBVersion.VB2005:
					strSourceDir = Path.Combine(strScriptsDir, "VB2005Template");
					break;
				default:
					throw new InvalidOperationException();
			}


			string strDestDir = String.Format(@"{0}\{1}\{2}", strScriptsDir, strScriptID, strSafeScriptName);
			// Passing true overwrites files already in the destination, so generating the same
			// script ID again reuses the folder.
			Microsoft.VisualBasic.FileIO.FileSystem.CopyDirectory(strSourceDir, strDestDir, true);

			// Rename & update the project & solution files
			DirectoryInfo oDirInfo = new DirectoryInfo(strDestDir);

			// Only files directly in the destination are renamed, and every name is lowercased
			// first. For example, with project name "MyScript", "Template.vbproj" becomes
			// "MyScript.vbproj".
			foreach (FileInfo oFileInfo in oDirInfo.GetFiles())
			{
				string strFilename = oFileInfo.Name.ToLowerInvariant();
				string strNewFilename = strFilename.Replace("template", strProjectName);
				oFileInfo.MoveTo(Path.Combine(strDestDir, strNewFilename));
			}

			// setup macro expansion values
			string strStartModulePath = Path.Combine(AscentInfo.ExePath, strStartModule);

			// The assembly GUID is passed lowercase without braces ("D"), and the project GUID
			// uppercase in braces ("B"), to match how each is substituted into the template text.
			Guid oAssemblyGuid = Guid.NewGuid();
			Guid oProjectGuid = Guid.NewGuid();

			// do macro expansion in the project file
			this.ExpandTemplateMacros(oDirInfo, oAssemblyGuid.ToString("D").ToLower(),
				oProjectGuid.ToString("B").ToUpper(),
				strProjectName,
				strStartModulePath);

		}

		/// <summary>
		/// Subdirectories are processed before this directory's own files, so every file under the
		/// copied template has its macros replaced.
		/// </summary>
		private void ExpandTemplateMacros(DirectoryInfo oDirInfo, string strAssemblyGuid, string strProjectGuid, 
			string strProjectName, string strStartModulePath)
		{
			// process sub-directories recursively
			foreach (DirectoryInfo oSubDir in oDirInfo.GetDirectories())
			{
				this.ExpandTemplateMacros(oSubDir, strAssemblyGuid, strProjectGuid,
					strProjectName, strStartModulePath);
			}

			// expand template macros in the files 
			foreach (FileInfo oFileInfo in oDirInfo.GetFiles())
			{
                StreamReader oStreamReader = oFileInfo.OpenText();

                Encoding oEncoding;
                String strData;
                try
                {
                    oEncoding = oStreamReader.CurrentEncoding;
                    strData = oStreamReader.ReadToEnd();
                }
                finally
                {
                    if (oStreamReader != null)
                    {
                        oStreamReader.Dispose();
                    }
                }

				// expand supported macros
				strData = strData.Replace("%SCRIPT_NAME%", strProjectName);
				strData = strData.Replace("%PROJECT_GUID%", strProjectGuid);
				strData = strData.Replace("%ASSEMBLY_GUID%", strAssemblyGuid);
				// %YEAR% is filled with the local current year at the moment of generation.
				strData = strData.Replace("%YEAR%", DateTime.Now.Year.ToString());
				strData = strData.Replace("%START_PROGRAM%", strStartModulePath);

				// create a temp file
				FileInfo oTempFile = new FileInfo(oFileInfo.FullName + ".tmp");
				FileStream fs = oTempFile.OpenWrite();
				try
				{
					// A non-empty preamble (the byte-order mark) is written for non-ASCII
					// encodings, because GetBytes does not emit one itself.
					if (oEncoding != Encoding.ASCII)
					{
						byte[] preamble = oEncoding.GetPreamble();
						if (preamble.Length > 0)
						{
							fs.Write(preamble, 0, preamble.Length);
						}
					}

					byte[] bytes = oEncoding.GetBytes(strData);
					fs.Write(bytes, 0, bytes.Length);
				}
				finally
				{
					if (fs != null)
					{
						fs.Dispose();
					}
				}

				// now swap out the original file with the updated version
                File.SetAttributes(oFileInfo.FullName, FileAttributes.Normal);
                File.Delete(oFileInfo.FullName);
                File.Move(oTempFile.FullName, oFileInfo.FullName);
			} // foreach
		}

		private VBVersion GetInstalledVBVersion()
		{
			// Versions are checked from newest to oldest, and the first one found is returned.
			if (this.IsVbInstalled(VBVersion.VB2010))
			{
				return VBVersion.VB2010;
			}
			else if (this.IsVbInstalled(VBVersion.VB2008))
			{
				return VBVersion.VB2008;
			}
			else if (this.IsVbInstalled(VBVersion.VB2005))
			{
				return VBVersion.VB2005;
			}
			else
			{
				return VBVersion.Unknown;
			}
		}

		private bool IsVbInstalled(VBVersion eVersion)
		{
			string strVersion = string.Empty;
			switch (eVersion)
			{
				case VBVersion.VB2010:
					strVersion = "10.0";
					break;
				case VBVersion.VB2008:
					strVersion = "9.0";
					break;
				case VBVersion.VB2005:
					strVersion = "8.0";
					break;
			}

			// try "Visual Studio" first
			Object oKeyValue = Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\VisualStudio\" + strVersion, "InstallDir", null);
			if (oKeyValue != null)
			{
				return true;
			}

			// try "Visual Basic Express Edition" next
			oKeyValue = Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\VBExpress\" + strVersion, "InstallDir", null);
			if (oKeyValue != null)
			{
				return true;
			}

			// not installed
			return false;
		}

	}
}
