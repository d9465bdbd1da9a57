// Example host for the .NET scripting (014, 015). It does what the outside hosts do:
// 1. the administration module generates a document script project through NetScriptGenerator (and a folder,
//    a recognition and a field-type script project);
// 2. the user adds an Amount_FieldPostProcessing handler and compiles the project (here with Roslyn);
// 3. a capture module loads the script through NetScript and fires the events;
// 4. a capture module formats a field value through NetScriptUtility.
// Run: scripts/run mono bin/NetScriptHost.exe
using System;
using System.IO;
using System.Linq;
using Galtarix.AscentCapture.Scripting;
using Galtarix.AscentCapture.Scripting.NetScript;
using Galtarix.RENLETEC.Configuration;
using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.VisualBasic;
using Admin = Galtarix.AscentCaptureAdminMod;
using Capture = Galtarix.AscentCaptureModule;

class Program
{
    const string Handler =
        "\t\tPrivate Sub Amount_FieldPostProcessing(ByVal sender As Object, ByVal e As PostFieldEventArgs) Handles Amount.FieldPostProcessing\n" +
        "\t\t\tIf CDec(e.Value) < 0 Then Throw New ValidationErrorException(\"The amount must not be negative.\", e.IndexField)\n" +
        "\t\tEnd Sub\n";

    static int Main()
    {
        // 1. administration module: a document class with two index fields
        Admin.AdminApplication oAdmin = new Admin.AdminApplication();
        Admin.DocumentClass oClass = new Admin.DocumentClass { Name = "Invoice" };
        oClass.IndexFields.Add(new Admin.IndexField { Name = "Invoice No" });
        oClass.IndexFields.Add(new Admin.IndexField { Name = "Amount" });
        oAdmin.DocumentClasses.Add(oClass);
        new NetScriptGenerator().GenerateDocumentScript(oAdmin, "Invoice", "Invoice", "Invoice Script", 1);

        string strProject = Path.Combine(AscentInfo.ServerPath, "AdminDB", "Scripts", "00000001", "Invoice_Script");
        string strSource = Path.Combine(strProject, "Invoice.vb");
        Console.WriteLine("Generated " + string.Join(", ", Directory.GetFiles(strProject).Select(Path.GetFileName)));
        Console.WriteLine(File.ReadAllText(strSource));

        // the other kinds of script project: a folder class, a recognition profile, a field type
        oAdmin.FolderClasses.Add(new Admin.FolderClass { Name = "Receipts" });
        oAdmin.RecognitionProfs.Add(new Admin.RecognitionProf { Name = "Zone Profile" });
        oAdmin.FieldTypes.Add(new Admin.FieldType { Name = "Money" });
        NetScriptGenerator oGenerator = new NetScriptGenerator();
        oGenerator.GenerateFolderScript(oAdmin, "Receipts", "Receipts", "Receipt Script", 2);
        oGenerator.GenerateRecognitionScript(oAdmin, "Zone Profile", 3);
        oGenerator.GenerateFieldScript(oAdmin, "Money", 4);
        foreach (string strFile in Directory.GetFiles(Path.Combine(AscentInfo.ServerPath, "AdminDB", "Scripts"), "*.vb", SearchOption.AllDirectories)
                     .Where(f => !f.EndsWith("Invoice.vb") && Path.GetFileName(Path.GetDirectoryName(f)) != "My Project"))
            Console.WriteLine("Generated {0}: {1}", strFile, File.ReadLines(strFile).First(l => l.Trim().StartsWith("Inherits")).Trim());

        // 2. the user's handler, then the build
        string strCode = File.ReadAllText(strSource);
        int nEnd = strCode.LastIndexOf("End Class", StringComparison.Ordinal);
        File.WriteAllText(strSource, strCode.Substring(0, nEnd) + Handler + strCode.Substring(nEnd));
        string strDll = Compile(strProject, "Invoice");
        Console.WriteLine("Compiled " + strDll);

        // 3. capture module: a document of that class
        Capture.Document oDocument = new Capture.Document { Batch = new Capture.Batch { Name = "Batch 1" }, DocumentClassName = "Invoice" };
        oDocument.IndexFields.Add(new Capture.IndexField { Name = "Invoice No", TypeName = "VARCHAR", Value = "INV-1" });
        oDocument.IndexFields.Add(new Capture.IndexField { Name = "Amount", TypeName = "DECIMAL" });

        NetScript oScript = new NetScript();
        oScript.LoadDocumentScript(oDocument, strDll, ApplicationEnum.Validation);
        oScript.TriggerBatchLoad();
        bool bSaveAndSkip = false;
        oScript.TriggerDocumentPreProcessing(false, ref bSaveAndSkip);
        bool bOk = true;
        foreach (string strValue in new[] { "-5", "12" })
        {
            string strMessage = "", strActive = "";
            bool bValid = oScript.TriggerFieldPostProcessing("Amount", strValue, ref strMessage, ref strActive);
            Console.WriteLine("Amount = {0}: {1} {2}", strValue, bValid ? "accepted" : "rejected", strMessage);
            bOk &= bValid == (strValue == "12");
        }
        Console.WriteLine("Invoice No = " + oScript.GetIndexFieldValue("Invoice No", ""));
        oScript.TriggerDocumentPostProcessing(true);
        oScript.TriggerBatchUnload();
        oScript.Dispose();

        // 4. field formatting
        string strDecimal = "3.14159";
        new NetScriptUtility().FormatDecimal(ref strDecimal, 5, 2);
        Console.WriteLine("FormatDecimal(3.14159, 5, 2) = " + strDecimal);
        return bOk ? 0 : 1;
    }

    // What building the generated project does: its .vb files against the script API.
    static string Compile(string strProject, string strName)
    {
        string strBin = AppDomain.CurrentDomain.BaseDirectory;
        var oTrees = Directory.GetFiles(strProject, "*.vb", SearchOption.AllDirectories)
            .Select(f => VisualBasicSyntaxTree.ParseText(File.ReadAllText(f), path: f));
        var oReferences = new[] { typeof(object), typeof(Uri), typeof(Microsoft.VisualBasic.Constants) }
            .Select(t => t.Assembly.Location)
            .Concat(new[] { "Galtarix.AscentCapture.Scripting.dll", "Galtarix.AscentCaptureModule.dll" }.Select(f => Path.Combine(strBin, f)))
            .Select(f => MetadataReference.CreateFromFile(f));
        var oCompilation = VisualBasicCompilation.Create(strName, oTrees, oReferences,
            new VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary)
                .WithGlobalImports(GlobalImport.Parse("Microsoft.VisualBasic", "System", "System.Collections.Generic")));   // the project's imports
        string strDll = Path.Combine(strProject, "bin", "Debug", strName + ".dll");
        Directory.CreateDirectory(Path.GetDirectoryName(strDll));
        var oResult = oCompilation.Emit(strDll);
        if (!oResult.Success)
        {
            throw new InvalidOperationException(string.Join(Environment.NewLine, oResult.Diagnostics));
        }
        return strDll;
    }
}
