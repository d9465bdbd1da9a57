// Example host for ScanSource.dll (019): plays the scan module, which creates the scan source COM class and
// manages the scanner profiles of one scan source through IScanSource, and the user at the scanner driver
// software. Its last step plays the ACI service's worker receiving shared profiles uploaded by a remote site.
// Dialogs are answered by the example itself, unless --interactive is given.
//   scripts/run xvfb-run -a mono bin/ScanSourceHost.exe [--interactive] [SOURCE NAME]
using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Xml.Serialization;
using Galtarix.AscentCapture.ScanSource;
using Galtarix.RENLETEC.Configuration;
using Galtarix.VrsInfo;
using Microsoft.Win32;

namespace ScanSourceHost
{
	internal static class Program
	{
		private const string cm_strProgId = "Galtarix.AscentCapture.ScanSource.ScanSource";
		private const string cm_strAscentKey = "Software\\Galtarix Image Products\\Ascent Capture\\3.0";
		private static bool sm_bInteractive;

		[STAThread]
		private static int Main(string[] astrArgs)
		{
			if (astrArgs.Length == 2 && astrArgs[0] == "--station2")
				return SecondStation(astrArgs[1]);

			sm_bInteractive = astrArgs.Contains("--interactive");
			string strSource = astrArgs.FirstOrDefault(a => !a.StartsWith("--")) ?? "Fujitsu fi-7160 #1";
			string strExeFolder = Path.GetDirectoryName(typeof(Program).Assembly.Location);

			// The scan module creates the scan source by its ProgId and tells it where the driver software is.
			IScanSource oSource = Create();
			oSource.SetVRSLocation(Path.Combine(strExeFolder, "VRS"));
			oSource.ConnectVRSProfileNotify();
			oSource.SourceName = strSource;
			Console.WriteLine("Source '{0}': add-scanner dialog available: {1}", oSource.SourceName, oSource.AddScannerDialogAvailable());
			Answer(f => { Find<TextBox>(f, "txtScanner").Text = "fi-7160"; Find<Button>(f, "btnOK").PerformClick(); });
			Console.WriteLine("Add scanner: {0}", oSource.ShowAddScannerDialog());

			// Save two profiles; the scan module writes each one's scan settings.
			foreach (string strProfile in new[] { "Invoices", "Letters" })
			{
				Answer(f => { Find<TextBox>(f, "txtProfileName").Text = strProfile; Find<Button>(f, "btnOK").PerformClick(); });
				if (oSource.ShowSaveProfileDialog())
				{
					File.WriteAllText(oSource.ScanProfilePath, "[Scan]\r\nProfile=" + strProfile + "\r\nDpi=300\r\n");
					Console.WriteLine("Saved profile '{0}': {1}, {2}", oSource.ProfileName, oSource.ScanProfilePath, File.Exists(oSource.VRSProfilePath) ? oSource.VRSProfilePath : "(no VRS profile)");
				}
			}

			Console.WriteLine("Save as shared: {0}; shared: {1}, modified: {2}", oSource.SaveProfilesAsShared(), oSource.SourceProfilesAreShared, oSource.SourceIsModified);

			// The ACI service's side of sharing: the shared XML, a folder's times, a copy for transfer, the XML saved elsewhere.
			string strShared = Path.Combine(AscentInfo.ServerPath, "SharedScannerProfiles", FileNameConverter.ValidName(strSource));
			string strXml = oSource.GetSharedProfileXMLString();
			string strTransfer = oSource.CopySourceProfilesForTransfer(strShared);
			Console.WriteLine("Shared XML: {0} characters; folder modified {1}; copy for transfer: {2}", strXml.Length,
				oSource.GetProfileFolderModifiedDateTime(strShared), string.Join(", ", Directory.GetFiles(strTransfer).Select(Path.GetFileName)));
			Directory.Delete(strTransfer, true);
			Console.WriteLine("Shared XML saved from the string: {0}", oSource.SaveSharedProfileXMLFromString(strXml, Path.Combine(AscentInfo.ServerPath, "SharedXmlCopy")));

			// The user changes the Letters profile locally: new scan settings, and the driver saves its profile.
			oSource.ProfileName = "Letters";
			File.WriteAllText(oSource.ScanProfilePath, "[Scan]\r\nProfile=Letters\r\nDpi=600\r\n");
			new VRSInfoClass().SaveVRSProfile(Path.ChangeExtension(oSource.VRSProfilePath, null));
			Console.WriteLine("Changed Letters locally: shared: {0}, modified: {1}, Dpi line: {2}", oSource.SourceProfilesAreShared, oSource.SourceIsModified, DpiOf(oSource.ScanProfilePath));

			Console.WriteLine("Revert to shared: {0}; shared: {1}, modified: {2}, Dpi line: {3}", oSource.RevertToSharedProfiles(), oSource.SourceProfilesAreShared, oSource.SourceIsModified, DpiOf(oSource.ScanProfilePath));

			// Load a profile; the load dialog is photographed.
			string strScreenshot = Path.Combine(AscentInfo.LocalPath, "load-dialog.png");
			Answer(f =>
			{
				ListBox oList = Find<ListBox>(f, "lstProfiles");
				Console.WriteLine("Load dialog lists: {0}", string.Join(", ", oList.Items.Cast<string>()));
				oList.SelectedItem = "Invoices";
				f.Refresh();
				Application.DoEvents();
				using (Bitmap oShot = new Bitmap(f.ClientSize.Width, f.ClientSize.Height))
				{
					using (Graphics oGraphics = Graphics.FromImage(oShot))
						oGraphics.CopyFromScreen(f.PointToScreen(Point.Empty), Point.Empty, f.ClientSize);
					oShot.Save(strScreenshot);
				}
				Find<Button>(f, "btnOK").PerformClick();
			});
			Console.WriteLine("Load: {0}; profile: {1}; screenshot: {2}", oSource.ShowLoadProfileDialog(), oSource.ProfileName, strScreenshot);
			Console.WriteLine("VRS profile needs loading: {0}; set: {1}; needs loading now: {2}", oSource.VRSProfileNeedsToBeLoaded(), oSource.SetVRSProfile(), oSource.VRSProfileNeedsToBeLoaded());

			Answer(f => { Find<ListBox>(f, "lstProfiles").SelectedItem = "Letters"; Find<Button>(f, "btnOK").PerformClick(); });
			Console.WriteLine("Delete Letters: {0}; left: {1}", oSource.ShowDeleteProfileDialog(), string.Join(", ", Directory.GetFiles(Path.GetDirectoryName(oSource.ScanProfilePath), "*.ini").Select(Path.GetFileName)));

			oSource.DisconnectVRSProfileNotify();
			oSource.Dispose();

			// A second station (its own local folder) picks up the shared profiles.
			RunSecondStation(strSource);

			// A remote site uploads a newer Invoices profile; the ACI worker hands the upload folder to UpdateFromRemote.
			string strUpload = MakeUpload(strSource);
			object oWorkerSource = Assembly.LoadFrom(Path.Combine(AscentInfo.ExePath, "ScanSource.dll")).CreateInstance(cm_strProgId);
			bool bUpdated = (bool)oWorkerSource.GetType().InvokeMember("UpdateFromRemote", BindingFlags.InvokeMethod, null, oWorkerSource, new object[] { strUpload });
			string strSharedInvoices = Path.Combine(AscentInfo.ServerPath, "SharedScannerProfiles", FileNameConverter.ValidName(strSource), "Invoices.ini");
			Console.WriteLine("UpdateFromRemote: {0}; shared Invoices Dpi line: {1}", bUpdated, DpiOf(strSharedInvoices));
			return 0;
		}

		private static IScanSource Create()
		{
			return (IScanSource)Activator.CreateInstance(Type.GetType(cm_strProgId + ", ScanSource", true));
		}

		private static string DpiOf(string strIni)
		{
			return File.ReadAllLines(strIni).FirstOrDefault(l => l.StartsWith("Dpi="));
		}

		// The upload as a remote site sends it: its shared profile folders and SharedProfileMod.xml, with a newer time.
		private static string MakeUpload(string strSource)
		{
			string strUpload = Path.Combine(AscentInfo.ServerPath, "Upload", Guid.NewGuid().ToString());
			IScanSource oRemote = Create();
			oRemote.SourceName = strSource;
			oRemote.CopySharedProfileFolders(strUpload);
			File.WriteAllText(Path.Combine(strUpload, FileNameConverter.ValidName(strSource), "Invoices.ini"), "[Scan]\r\nProfile=Invoices\r\nDpi=200\r\n");

			string strXml = Path.Combine(strUpload, "SharedProfileMod.xml");
			XmlSerializer oSerializer = new XmlSerializer(typeof(SharedProfileFolders));
			SharedProfileFolders oFolders;
			using (StreamReader oReader = new StreamReader(strXml))
				oFolders = (SharedProfileFolders)oSerializer.Deserialize(oReader);
			foreach (SharedFolderElement oFolder in oFolders.FolderElements)
				oFolders.SetDateTime(oFolder.Name, DateTime.UtcNow.AddMinutes(1));
			using (StreamWriter oWriter = new StreamWriter(strXml))
				oSerializer.Serialize(oWriter, oFolders);
			return strUpload;
		}

		// Runs this example again as a second station whose local folder is another one.
		private static void RunSecondStation(string strSource)
		{
			string strLocal2 = Path.Combine(Path.GetDirectoryName(AscentInfo.LocalPath.TrimEnd('/', '\\')), "local2");
			string strExe = typeof(Program).Assembly.Location;
			using (RegistryKey oKey = Registry.LocalMachine.OpenSubKey(cm_strAscentKey, true))
			{
				object oLocal = oKey.GetValue("LocalPath");
				oKey.SetValue("LocalPath", strLocal2);
				oKey.Flush();
				try
				{
					bool bMono = Type.GetType("Mono.Runtime") != null;
					ProcessStartInfo oStart = new ProcessStartInfo(bMono ? "mono" : strExe, (bMono ? "\"" + strExe + "\" " : "") + "--station2 \"" + strSource + "\"");
					oStart.UseShellExecute = false;
					using (Process oStation2 = Process.Start(oStart))
						oStation2.WaitForExit();
				}
				finally
				{
					oKey.SetValue("LocalPath", oLocal);
				}
			}
		}

		private static int SecondStation(string strSource)
		{
			IScanSource oSource = Create();
			oSource.SourceName = strSource;
			string strFolder = Path.Combine(AscentInfo.LocalPath, "ScannerProfiles", FileNameConverter.ValidName(strSource));
			Console.WriteLine("Second station ({0}): shared: {1}, profiles: {2}", AscentInfo.LocalPath, oSource.SourceProfilesAreShared,
				string.Join(", ", Directory.GetFiles(strFolder, "*.ini").Select(Path.GetFileName)));
			return 0;
		}

		// Answers the next dialog that opens, as the user would (not with --interactive).
		private static void Answer(Action<Form> oUser)
		{
			if (sm_bInteractive)
				return;
			EventHandler oHandler = null;
			oHandler = (s, e) =>
			{
				Form oForm = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Visible);
				if (oForm == null)
					return;
				Application.Idle -= oHandler;
				oUser(oForm);
			};
			Application.Idle += oHandler;
		}

		private static T Find<T>(Form oForm, string strName) where T : Control
		{
			return (T)oForm.Controls.Find(strName, true)[0];
		}
	}
}
