/*
 * Exercises the scan source against the real local and server profile folders. Each test builds an
 * instance through Create, sets a source and profile name, and writes .ini files where
 * ScanProfilePath points. It then calls the interface and checks the files, folders and flags left
 * behind. Dialog tests queue a handler with Answer before calling the blocking Show...Dialog
 * method, so the handler can click through the form once it is visible. Sharing tests call
 * SaveProfilesAsShared first, because revert, remote update, XML times and crash recovery all work
 * on the shared folder and the SharedProfileMod.xml it produces.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Xml.Serialization;
using Galtarix.AscentCapture.ScanSource;
using Galtarix.RENLETEC.Configuration;
using Galtarix.VrsInfo;
using Xunit;

namespace ScanSource.Tests
{
	// The scan source as the scan module creates it, on the run data of scripts/run (server and local folders).
	public class ScanSourceTests
	{
		/// <summary>
		/// Folder named VRS next to the test assembly; SetVRSLocation points here when a test needs
		/// dialog and add-scanner support, while the temp path stands for a location without it.
		/// </summary>
		private static string VrsFolder => Path.Combine(Path.GetDirectoryName(typeof(ScanSourceTests).Assembly.Location), "VRS");
		/// <summary>
		/// Shared profiles live under the server path, one subfolder per source, with SharedXml
		/// recording a time per shared folder.
		/// </summary>
		private static string SharedParent => Path.Combine(AscentInfo.ServerPath, "SharedScannerProfiles");
		private static string SharedXml => Path.Combine(SharedParent, "SharedProfileMod.xml");
		/// <summary>
		/// Expected folders are built with the same ValidName conversion, so names with spaces or
		/// non-ASCII characters resolve to the folder the scan source is expected to create.
		/// </summary>
		private static string LocalFolder(string src) => Path.Combine(AscentInfo.LocalPath, "ScannerProfiles", FileNameConverter.ValidName(src));
		private static string SharedFolder(string src) => Path.Combine(SharedParent, FileNameConverter.ValidName(src));

		private static IScanSource Create(string strSource)
		{
			// The concrete type is loaded by its assembly-qualified name and used only through
			// IScanSource; throwOnError true makes a missing assembly fail the test at once
			// instead of yielding null. Setting SourceName is what creates the local folder and,
			// for a shared source, copies its profiles down.
			IScanSource oSource = (IScanSource)Activator.CreateInstance(Type.GetType("Galtarix.AscentCapture.ScanSource.ScanSource, ScanSource", true));
			oSource.SourceName = strSource;
			return oSource;
		}

		// The scan module writes the scan profile (.ini) of the selected profile.
		private static void WriteProfile(IScanSource oSource, string strName, string strText)
		{
			// ProfileName must be set first, because ScanProfilePath is derived from it and points
			// into the source's local folder.
			oSource.ProfileName = strName;
			File.WriteAllText(oSource.ScanProfilePath, strText);
		}

		// Answers the next dialog that opens, as the user would.
		private static void Answer(Action<Form> oUser)
		{
			// Declared before the lambda so the lambda can remove itself; without the removal,
			// Idle would keep firing it and could answer a later dialog meant for another Answer
			// call.
			EventHandler oHandler = null;
			oHandler = (s, e) =>
			{
				// Idle also fires before the modal form appears; while no form is visible the
				// handler returns and waits for the next idle tick, and once one is, the last
				// visible form is taken as the newest dialog.
				Form oForm = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Visible);
				if (oForm == null)
					return;
				Application.Idle -= oHandler;
				oUser(oForm);
			};
			// Must run before the Show...Dialog call, because that call blocks in the dialog's
			// message loop until the handler closes the form.
			Application.Idle += oHandler;
		}

		/// <summary>
		/// Searches nested controls too; indexing the first match throws when no control has that
		/// name, so a renamed control fails the test.
		/// </summary>
		private static T Find<T>(Form oForm, string strName) where T : Control => (T)oForm.Controls.Find(strName, true)[0];

		[Fact]
		public void SourceAndProfileName_PrepareFoldersAndState()
		{
			// The surrounding spaces are expected to be trimmed, and the local folder is named
			// after the trimmed form.
			IScanSource oSource = Create("  Fujitsu fi-7160 ü  ");
			string strLocal = LocalFolder("Fujitsu fi-7160 ü");

			Assert.Equal("Fujitsu fi-7160 ü", oSource.SourceName);
			Assert.True(Directory.Exists(strLocal));
			// A slash cannot appear in a file name, so the profile name itself is expected back in
			// escaped form, and both profile paths are built from that form.
			oSource.ProfileName = "Invoices/Duplex";
			Assert.Equal("Invoices%002FDuplex", oSource.ProfileName);
			Assert.Equal(Path.Combine(strLocal, "Invoices%002FDuplex.ini"), oSource.ScanProfilePath);
			Assert.Equal(Path.Combine(strLocal, "Invoices%002FDuplex.cps"), oSource.VRSProfilePath);
			// Selecting a profile writes its name to state.txt; the second instance below reads it
			// back as the default profile.
			Assert.Equal("Invoices%002FDuplex", File.ReadAllText(Path.Combine(strLocal, "state.txt")).Trim());
			// No .ini exists yet, so false; writing any content makes it true.
			Assert.False(oSource.ValidProfileFileExists());
			File.WriteAllText(oSource.ScanProfilePath, "[Scan]");
			Assert.True(oSource.ValidProfileFileExists());

			// A fresh instance for the same source with nothing shared yet: no shared profiles,
			// not marked shared and not modified.
			IScanSource oAgain = Create("Fujitsu fi-7160 ü");
			Assert.Equal("Invoices%002FDuplex", oAgain.GetDefaultProfile());
			Assert.False(oAgain.SharedProfilesExist());
			Assert.False(oAgain.SourceProfilesAreShared);
			Assert.False(oAgain.SourceIsModified);
			Assert.False(oAgain.SpecifiedSourceIsModified("Fujitsu fi-7160 ü"));
		}

		[Fact]
		public void ProfileDialogs_LoadSaveDelete()
		{
			IScanSource oSource = Create("Dialog Src");
			oSource.SetVRSLocation(VrsFolder);
			WriteProfile(oSource, "Front", "[F]");
			WriteProfile(oSource, "Back ü", "[B]");
			// Clearing the selection first means the later ProfileName check can only reflect the
			// dialog's choice.
			oSource.ProfileName = "";

			string[] astrListed = null;
			Answer(f =>
			{
				ListBox oList = Find<ListBox>(f, "lstProfiles");
				// Items come back sorted and in their original spelling, while ProfileName
				// afterwards holds the converted name.
				astrListed = oList.Items.Cast<string>().ToArray();
				oList.SelectedItem = "Back ü";
				Find<Button>(f, "btnOK").PerformClick();
			});
			Assert.True(oSource.ShowLoadProfileDialog());
			Assert.Equal(new[] { "Back ü", "Front" }, astrListed);
			Assert.Equal(FileNameConverter.ValidName("Back ü"), oSource.ProfileName);

			// Saving under a new name also selects it and writes the .cps file at VRSProfilePath.
			Answer(f => { Find<TextBox>(f, "txtProfileName").Text = "Rear"; Find<Button>(f, "btnOK").PerformClick(); });
			Assert.True(oSource.ShowSaveProfileDialog());
			Assert.Equal("Rear", oSource.ProfileName);
			Assert.True(File.Exists(oSource.VRSProfilePath));

			// Deleting Front removes its .ini but keeps Rear as the selected profile.
			Answer(f => { Find<ListBox>(f, "lstProfiles").SelectedItem = "Front"; Find<Button>(f, "btnOK").PerformClick(); });
			Assert.True(oSource.ShowDeleteProfileDialog());
			Assert.False(File.Exists(Path.Combine(LocalFolder("Dialog Src"), "Front.ini")));
			Assert.Equal("Rear", oSource.ProfileName);

			// Cancel makes the Show method return false.
			Answer(f => Find<Button>(f, "btnCancel").PerformClick());
			Assert.False(oSource.ShowLoadProfileDialog());
		}

		[Fact]
		public void AddScannerDialog_ShownWhenTheDriverOffersIt()
		{
			IScanSource oSource = Create("Add Src");
			// The temp folder lacks add-scanner support, so availability is false until the VRS
			// folder is set.
			oSource.SetVRSLocation(Path.GetTempPath());
			Assert.False(oSource.AddScannerDialogAvailable());

			oSource.SetVRSLocation(VrsFolder);
			Assert.True(oSource.AddScannerDialogAvailable());
			string strTitle = null;
			// Records the caption and fills the scanner box before OK, so the dialog's title can
			// be checked after it closes.
			Answer(f => { strTitle = f.Text; Find<TextBox>(f, "txtScanner").Text = "fi-7160"; Find<Button>(f, "btnOK").PerformClick(); });
			Assert.True(oSource.ShowAddScannerDialog());
			Assert.Equal("Add Scanner", strTitle);
		}

		[Fact]
		public void Share_Revert_AndAnotherStationPicksUp()
		{
			IScanSource oSource = Create("Share Src");
			WriteProfile(oSource, "A", "[A]1");
			WriteProfile(oSource, "B", "[B]1");

			// Sharing copies the local profiles into the shared folder, and no .update staging
			// folder may be left once it succeeds.
			Assert.True(oSource.SaveProfilesAsShared());
			Assert.True(oSource.SourceProfilesAreShared);
			Assert.Equal("[A]1", File.ReadAllText(Path.Combine(SharedFolder("Share Src"), "A.ini")));
			Assert.False(Directory.Exists(SharedFolder("Share Src") + ".update"));

			string strLocalA = Path.Combine(LocalFolder("Share Src"), "A.ini");
			// A local edit followed by revert is overwritten with the shared copy.
			File.WriteAllText(strLocalA, "[A]2");
			Assert.True(oSource.RevertToSharedProfiles());
			Assert.Equal("[A]1", File.ReadAllText(strLocalA));

			// A station without local profiles for the source copies the shared ones down.
			Directory.Delete(LocalFolder("Share Src"), true);
			// With the local folder gone, setting the source name copies the shared profiles back
			// down and marks the source shared.
			IScanSource oOther = Create("Share Src");
			Assert.True(oOther.SourceProfilesAreShared);
			Assert.Equal("[B]1", File.ReadAllText(Path.Combine(LocalFolder("Share Src"), "B.ini")));
		}

		[Fact]
		public void VrsProfile_LoadSetCompatibilityAndNotify()
		{
			IScanSource oSource = Create("Vrs Src");
			oSource.SetVRSLocation(VrsFolder);
			WriteProfile(oSource, "Duplex", "[D]");
			// A VRS profile file beside the .ini is what makes loading necessary.
			File.WriteAllText(oSource.VRSProfilePath, "[VRS]");

			// Loading is needed until SetVRSProfile applies the file; afterwards it reports false.
			Assert.True(oSource.VRSProfileNeedsToBeLoaded());
			Assert.True(oSource.SetVRSProfile());
			Assert.False(oSource.VRSProfileNeedsToBeLoaded());

			// Sharing clears the modified flag, so only the notification below can set it again.
			Assert.True(oSource.SaveProfilesAsShared());
			Assert.False(oSource.SourceIsModified);
			oSource.ConnectVRSProfileNotify();
			// The profile path is passed without extension; while the notification is connected,
			// saving it marks the source modified and no longer shared, also when asked by source
			// name.
			new VRSInfoClass().SaveVRSProfile(Path.Combine(LocalFolder("Vrs Src"), "Duplex"));
			Assert.True(oSource.SourceIsModified);
			Assert.False(oSource.SourceProfilesAreShared);
			Assert.True(oSource.SpecifiedSourceIsModified("Vrs Src"));
			oSource.DisconnectVRSProfileNotify();

			// Disposing an instance that never connected the notification must not throw.
			Create("Never Connected").Dispose();
		}

		[Fact]
		public void SharedProfileXml_GetTimesTransferAndSave()
		{
			IScanSource oSource = Create("Xml Src");
			WriteProfile(oSource, "P", "[P]");
			Assert.True(oSource.SaveProfilesAsShared());
			string strShared = SharedFolder("Xml Src");

			// The XML string names each shared folder by its full path.
			Assert.Contains(strShared, oSource.GetSharedProfileXMLString());
			// Set and Get store and return the time strings unchanged for the folder's entry.
			Assert.True(oSource.SetProfileFolderModifiedDateTime(strShared, "2026-01-02 03:04:05Z"));
			Assert.Equal("2026-01-02 03:04:05Z", oSource.GetProfileFolderModifiedDateTime(strShared));
			Assert.True(oSource.SetProfileFolderTransferDateTime(strShared, "2026-02-03 04:05:06Z"));
			Assert.Equal("2026-02-03 04:05:06Z", oSource.GetProfileFolderTransferDateTime(strShared));

			// The returned transfer folder holds copies of the shared profiles and belongs to the
			// caller, which is why the test deletes it.
			string strTransfer = oSource.CopySourceProfilesForTransfer(strShared);
			Assert.Equal("[P]", File.ReadAllText(Path.Combine(strTransfer, "P.ini")));
			Directory.Delete(strTransfer, true);

			string strTarget = Path.Combine(AscentInfo.ServerPath, "XmlTransfer");
			// Shared folders are copied into the target, each under its source name, along with
			// SharedProfileMod.xml.
			Assert.True(oSource.CopySharedProfileFolders(strTarget));
			Assert.True(File.Exists(Path.Combine(strTarget, "Xml Src", "P.ini")));
			string strXml = File.ReadAllText(Path.Combine(strTarget, "SharedProfileMod.xml"));
			Assert.Contains(strShared, strXml);

			string strOther = Path.Combine(AscentInfo.ServerPath, "XmlSaved");
			// Writing the XML string to another folder reproduces the text unchanged.
			Assert.True(oSource.SaveSharedProfileXMLFromString(strXml, strOther));
			Assert.Equal(strXml, File.ReadAllText(Path.Combine(strOther, "SharedProfileMod.xml")));
		}

		// An upload from a remote site: its SharedProfileMod.xml names the site's own folder paths.
		private static string Upload(string strSource, string strText, DateTime dtModified)
		{
			// A new GUID folder per upload keeps two uploads in the same test from overwriting
			// each other.
			string strUpload = Path.Combine(AscentInfo.ServerPath, "Upload", Guid.NewGuid().ToString());
			Directory.CreateDirectory(Path.Combine(strUpload, strSource));
			File.WriteAllText(Path.Combine(strUpload, strSource, "R.ini"), strText);
			SharedProfileFolders oRemote = new SharedProfileFolders();
			// The recorded path is the remote site's, not this server's SharedFolder; only the
			// final folder name matches the source.
			oRemote.SetDateTime("/remote/server/SharedScannerProfiles/" + strSource, dtModified);
			using (StreamWriter oWriter = new StreamWriter(Path.Combine(strUpload, "SharedProfileMod.xml")))
				new XmlSerializer(typeof(SharedProfileFolders)).Serialize(oWriter, oRemote);
			return strUpload;
		}

		/// <summary>
		/// Reads the modified time the server XML holds for a source's shared folder, so an upload
		/// can be stamped relative to it.
		/// </summary>
		private static DateTime SharedTime(string strSource)
		{
			using (StreamReader oReader = new StreamReader(SharedXml))
				return ((SharedProfileFolders)new XmlSerializer(typeof(SharedProfileFolders)).Deserialize(oReader)).GetDateTime(SharedFolder(strSource));
		}

		[Fact]
		public void UpdateFromRemote_NewerUploadReplacesShared()
		{
			IScanSource oSource = Create("Remote Src");
			WriteProfile(oSource, "R", "[R]old");
			Assert.True(oSource.SaveProfilesAsShared());
			string strSharedR = Path.Combine(SharedFolder("Remote Src"), "R.ini");

			// Within the one-second tolerance the upload is not newer.
			Assert.True(oSource.UpdateFromRemote(Upload("Remote Src", "[R]same", SharedTime("Remote Src").AddMilliseconds(800))));
			Assert.Equal("[R]old", File.ReadAllText(strSharedR));

			// Five minutes ahead is clearly newer, so the upload replaces the shared profile.
			Assert.True(oSource.UpdateFromRemote(Upload("Remote Src", "[R]new", DateTime.UtcNow.AddMinutes(5))));
			Assert.Equal("[R]new", File.ReadAllText(strSharedR));
		}

		[Fact]
		public void UpdateFromRemote_SharingDisabledInACConfig()
		{
			IScanSource oSource = Create("Disabled Src");
			WriteProfile(oSource, "R", "[R]old");
			Assert.True(oSource.SaveProfilesAsShared());
			string strConfig = Path.Combine(AscentInfo.ServerPath, "Config", "ACConfig.xml");
			// The config sits on the shared server path, so any existing content is kept and
			// restored afterwards, or the file is deleted if there was none.
			string strSaved = File.Exists(strConfig) ? File.ReadAllText(strConfig) : null;
			Directory.CreateDirectory(Path.GetDirectoryName(strConfig));
			File.WriteAllText(strConfig, "<ACConfig><ACIServer DisableSharingProfiles=\"1\"/></ACConfig>");
			try
			{
				// With sharing disabled in ACConfig.xml, UpdateFromRemote returns false and leaves
				// the shared file untouched.
				Assert.False(oSource.UpdateFromRemote(Upload("Disabled Src", "[R]new", DateTime.UtcNow.AddMinutes(5))));
				Assert.Equal("[R]old", File.ReadAllText(Path.Combine(SharedFolder("Disabled Src"), "R.ini")));
			}
			finally
			{
				if (strSaved == null) File.Delete(strConfig); else File.WriteAllText(strConfig, strSaved);
			}
		}

		[Fact]
		public void CompareProfileFolderDateTime_OneSecondTolerance()
		{
			// An empty source name is enough here; the comparison works only on the two strings.
			IScanSource oSource = Create("");
			// One second apart compares equal; two seconds apart gives 1 when the first is later
			// and -1 when it is earlier.
			Assert.Equal(0, oSource.CompareProfileFolderDateTime("2026-01-01 00:00:01Z", "2026-01-01 00:00:00Z"));
			Assert.Equal(1, oSource.CompareProfileFolderDateTime("2026-01-01 00:00:02Z", "2026-01-01 00:00:00Z"));
			Assert.Equal(-1, oSource.CompareProfileFolderDateTime("2026-01-01 00:00:00Z", "2026-01-01 00:00:02Z"));
		}

		[Fact]
		public void FileNameConverter_RoundTripAndStableOnValidNames()
		{
			// Cases with non-ASCII, every reserved character, a tab and a literal percent sign;
			// the percent must survive the round trip even though converted names contain %
			// sequences.
			foreach (string strName in new[] { "Scanner ü #1", "a/b:c*?\"<>|\\", "tab\tname", "100% done" })
			{
				string strValid = FileNameConverter.ValidName(strName);
				// Every converted character must be printable ASCII and not reserved in Windows
				// file names; the converted name is the failure message.
				Assert.True(strValid.All(c => c >= 0x20 && c <= 0x7E && "\\/:*?\"<>|".IndexOf(c) < 0), strValid);
				Assert.Equal(strName, FileNameConverter.OriginalName(strValid));
				// Converting an already converted name leaves it unchanged, so converting twice
				// does no harm.
				Assert.Equal(strValid, FileNameConverter.ValidName(strValid));
			}
		}

		[Fact]
		public void CrashRecovery_HalfDoneSwapIsFinishedOrRolledBack()
		{
			IScanSource oSource = Create("Crash Src");
			WriteProfile(oSource, "C", "[C]old");
			Assert.True(oSource.SaveProfilesAsShared());
			string strShared = SharedFolder("Crash Src");
			string strTarget = Path.Combine(AscentInfo.ServerPath, "CrashTarget");

			// Crash after the update folder and XML were written: the swap is finished.
			Directory.CreateDirectory(strShared + ".update");
			File.WriteAllText(Path.Combine(strShared + ".update", "C.ini"), "[C]new");
			File.Copy(SharedXml, SharedXml + ".update");
			Assert.True(oSource.CopySharedProfileFolder(strShared, strTarget, false));
			Assert.Equal("[C]new", File.ReadAllText(Path.Combine(strShared, "C.ini")));
			Assert.False(Directory.Exists(strShared + ".update"));
			Assert.False(File.Exists(SharedXml + ".update"));

			// Crash after the shared folder was moved out of line: the saved folder comes back.
			Directory.Move(strShared, strShared + ".save");
			Directory.CreateDirectory(strShared + ".update");
			File.Copy(SharedXml, SharedXml + ".update");
			Assert.True(oSource.CopySharedProfileFolder(strShared, strTarget, false));
			Assert.Equal("[C]new", File.ReadAllText(Path.Combine(strShared, "C.ini")));
			Assert.False(Directory.Exists(strShared + ".save"));
			Assert.False(Directory.Exists(strShared + ".update"));
			Assert.False(File.Exists(SharedXml + ".update"));
		}

		[Fact]
		public void SharedProfileXml_ReadRetriedUntilItSucceedsThenDone()
		{
			IScanSource oSource = Create("Retry Src");
			WriteProfile(oSource, "T", "[T]");
			Assert.True(oSource.SaveProfilesAsShared());
			string strGood = File.ReadAllText(SharedXml);
			// The XML is broken on purpose; after half a second the good text is written to a side
			// file and moved in, so the reader meets the broken file, briefly no file, and then
			// the good one.
			File.WriteAllText(SharedXml, "<SharedProfileFolders");
			Task oFix = Task.Run(() => { Thread.Sleep(500); File.WriteAllText(SharedXml + ".good", strGood); File.Delete(SharedXml); File.Move(SharedXml + ".good", SharedXml); });

			// Runs on a worker so that a read which never gives up hits the 30-second limit
			// instead of hanging the test run.
			Task<string> oRead = Task.Run(() => oSource.GetProfileFolderModifiedDateTime(SharedFolder("Retry Src")));
			Assert.True(oRead.Wait(TimeSpan.FromSeconds(30)), "the read must end once it succeeds");
			// A non-empty time shows the read retried until it got the restored file.
			Assert.NotEqual("", oRead.Result);
			// Waiting for the repair keeps the XML valid for whatever runs next.
			oFix.Wait();
		}
	}
}
