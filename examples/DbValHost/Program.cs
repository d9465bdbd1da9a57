// Example host for DbValPlugin (006): it plays the capture product's validation plug-in manager. It
// creates the setup and runtime classes by their ProgIds from the program folder, calls them through
// their interfaces, and sends the setup events (Load, Warning, Error) and the runtime events
// (document load, post-field process, the script function, connection close) with the profile and index fields it is given.
//
//   DbValHost [--auto] [--profile FILE --fields F1,F2,... --input FIELD] [KEY ...]
//
// Without --profile it makes a demo: an ODBC data source "DbValDemo" (unixODBC, SQLite driver) over a
// SQLite file with a Customers table, in $BACKEND_RUN/dbval (or the temporary folder), and looks up
// the keys 1 (one row), 9 (no row) and 2 (two rows). With --auto each dialog is saved as a picture in
// that folder and accepted, as if the user pressed OK.
using System;
using System.Collections.Generic;
using System.Data.Odbc;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Galtarix.ValPMgr;

static class Program
{
    private const string SqliteDriver = "/usr/lib/x86_64-linux-gnu/odbc/libsqlite3odbc.so";

    [STAThread]
    static int Main(string[] args)
    {
        bool bAuto = false;
        string strProfile = null, strInput = "CustNo";
        List<string> oFields = new List<string> { "CustNo", "CustName" }, oKeys = new List<string>();
        for (int i = 0; i < args.Length; i++)
        {
            switch (args[i])
            {
                case "--auto": bAuto = true; break;
                case "--profile": strProfile = args[++i]; break;
                case "--fields": oFields = args[++i].Split(',').ToList(); break;
                case "--input": strInput = args[++i]; break;
                default: oKeys.Add(args[i]); break;
            }
        }
        string strDir = Path.Combine(Environment.GetEnvironmentVariable("BACKEND_RUN") ?? Path.GetTempPath(), "dbval");
        Directory.CreateDirectory(strDir);
        if (strProfile == null)
        {
            strProfile = MakeDemo(strDir);
            if (oKeys.Count == 0) oKeys.AddRange(new[] { "1", "9", "2" });
        }
        Timer oAutoTimer = bAuto ? StartAutoAccept(strDir) : null;

        // Setup: the properties dialog on the stored profile, then the publish checks.
        IValPluginSetup oSetup = (IValPluginSetup)Create("DbValPlugin.DbValPluginSetup");
        ValPluginSetupData oSetupData = new ValPluginSetupData { CustomStorageString = File.ReadAllText(strProfile) };
        oFields.ForEach(oSetupData.IndexFieldDefinitions.Add);
        oSetup.SetupEvent(DorvolinValPluginSetupEvent.DorvolinValCalledByLoad, oSetupData);
        File.WriteAllText(strProfile, oSetupData.CustomStorageString);
        Console.WriteLine("Setup: profile stored in " + strProfile);
        oSetup.SetupEvent(DorvolinValPluginSetupEvent.DorvolinValCalledByWarning, oSetupData);
        oSetup.SetupEvent(DorvolinValPluginSetupEvent.DorvolinValCalledByError, oSetupData);
        Console.WriteLine("Publish: " + (oSetupData.Messages.Count == 0 ? "no messages" : string.Join(" | ", oSetupData.Messages)));

        // Runtime: one document per key, the lookup on leaving the input field.
        IValPluginRuntime oRuntime = (IValPluginRuntime)Create("DbValPlugin.DbValPluginRuntime");
        ValPluginRuntimeData oData = null;
        foreach (string strKey in oKeys)
        {
            oData = new ValPluginRuntimeData { Name = "Customer lookup", IndexFieldName = strInput, CustomStorageString = oSetupData.CustomStorageString };
            foreach (string strField in oFields) oData.IndexFields.Add(strField, strField == strInput ? strKey : "");
            oRuntime.RuntimeEvent(DorvolinValPluginRuntimeEvent.DorvolinValDocLoad, oData);
            DorvolinValPluginRuntimeResult eResult = oRuntime.RuntimeEvent(DorvolinValPluginRuntimeEvent.DorvolinValPostFieldProcess, oData);
            Console.WriteLine("{0}={1}: {2}{3}; {4}", strInput, strKey, eResult,
                string.IsNullOrEmpty(oData.ErrorMessage) ? "" : " \"" + oData.ErrorMessage + "\"",
                string.Join(", ", oData.IndexFields.Select(f => f.Name + "=" + f.Value + " (" + f.Confidence + ")")));
        }
        if (oData != null)
        {
            // A validation script asks for the rows of the last key.
            Console.WriteLine("Script function: " + oRuntime.RuntimeScriptEvent(oData, ""));
            oRuntime.RuntimeEvent(DorvolinValPluginRuntimeEvent.DorvolinValConnectionClose, oData);
        }
        if (oAutoTimer != null) oAutoTimer.Dispose();
        return 0;
    }

    /// <summary>COM activation stand-in: the class of the plug-in assembly whose ProgId fits.</summary>
    private static object Create(string strProgId)
    {
        Assembly oAssembly = Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, strProgId.Split('.')[0] + ".dll"));
        Type oType = oAssembly.GetTypes().First(t => t.GetCustomAttribute<ProgIdAttribute>()?.Value == strProgId);
        return Activator.CreateInstance(oType);
    }

    /// <summary>The demo data source, its Customers table and a profile that looks CustNo up.</summary>
    private static string MakeDemo(string strDir)
    {
        string strDb = Path.Combine(strDir, "customers.db"), strIni = Path.Combine(strDir, "odbc.ini");
        File.Delete(strDb);
        File.WriteAllText(strIni, "[DbValDemo]\nDriver=" + (File.Exists(SqliteDriver) ? SqliteDriver : "SQLite3") + "\nDatabase=" + strDb + "\n");
        Environment.SetEnvironmentVariable("ODBCINI", strIni);
        using (OdbcConnection oConnection = new OdbcConnection("DSN=DbValDemo"))
        {
            oConnection.Open();
            foreach (string strSql in new[] { "CREATE TABLE Customers (CustNo INTEGER, Name TEXT, City TEXT)",
                "INSERT INTO Customers VALUES (1, 'Ann', 'Oslo')", "INSERT INTO Customers VALUES (2, 'Bob', 'Rome')",
                "INSERT INTO Customers VALUES (2, 'Bea', 'Lima')" })
                using (OdbcCommand oCommand = new OdbcCommand(strSql, oConnection)) oCommand.ExecuteNonQuery();
        }
        string strProfile = Path.Combine(strDir, "profile.xml");
        File.WriteAllText(strProfile, "<Validation InputIndexField=\"CustNo\" Trigger=\"3\" NoMatch=\"1\" MultipleMatch=\"3\">" +
            "<Database Type=\"2\" Connection=\"DbValDemo\"><Table Name=\"Customers\"><Columns>" +
            "<Column Name=\"CustNo\" Match=\"1\" /><Column Name=\"Name\" IndexField=\"CustName\" /><Column Name=\"City\" DisplayOnly=\"1\" />" +
            "</Columns></Table></Database></Validation>");
        Console.WriteLine("Demo: data source DbValDemo (" + strIni + ") over " + strDb);
        return strProfile;
    }

    /// <summary>Saves each new dialog that has an OK button as a picture, then presses OK.</summary>
    private static Timer StartAutoAccept(string strDir)
    {
        HashSet<Form> oSeen = new HashSet<Form>();
        Timer oTimer = new Timer { Interval = 700 };
        oTimer.Tick += delegate
        {
            foreach (Form oForm in Application.OpenForms.Cast<Form>().ToList())
            {
                if (!oForm.Visible || oForm.AcceptButton == null || !oSeen.Add(oForm)) continue;
                // A dialog with tabs is saved once per tab.
                TabControl oTabs = oForm.Controls.OfType<TabControl>().FirstOrDefault();
                for (int nTab = 0; nTab < (oTabs == null ? 1 : oTabs.TabCount); nTab++)
                {
                    if (oTabs != null) oTabs.SelectedIndex = nTab;
                    oForm.Refresh();
                    Application.DoEvents();
                    using (Bitmap oPicture = new Bitmap(oForm.Width, oForm.Height))
                    {
                        using (Graphics oGraphics = Graphics.FromImage(oPicture))
                            oGraphics.CopyFromScreen(oForm.Location, Point.Empty, oForm.Size);
                        string strFile = Path.Combine(strDir, oForm.Name + "-" + oSeen.Count + (oTabs == null ? "" : "-" + nTab) + ".png");
                        oPicture.Save(strFile);
                        Console.WriteLine("Dialog \"" + oForm.Text + "\" saved as " + strFile);
                    }
                }
                if (oTabs != null) oTabs.SelectedIndex = 0;
                Console.WriteLine("OK pressed");
                oForm.AcceptButton.PerformClick();
            }
        };
        oTimer.Start();
        return oTimer;
    }
}
