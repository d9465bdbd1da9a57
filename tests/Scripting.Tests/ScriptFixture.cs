/*
 * Builds the shared script assembly in a fixed order: an admin model with the Invoice class and
 * its fields, generation into the server's Scripts folder, handler splice and a second source
 * file, then compilation. The constructor does all of it, so failure at any step fails fixture
 * creation. The public fields pass the project folder, the unmodified generated text and the DLL
 * path to the tests.
 */
using System;
using System.IO;
using System.Linq;
using Galtarix.AscentCapture.Scripting;
using Galtarix.AscentCapture.Scripting.NetScript;
using Galtarix.RENLETEC.Configuration;
using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.VisualBasic;
using Admin = Galtarix.AscentCaptureAdminMod;

namespace Scripting.Tests
{
    /// <summary>
    /// The administration module's part: a document script project generated for the class "Invoice"
    /// (through NetScriptGenerator, into the seeded server folder), the user's handlers added to it and a
    /// second file with a folder, a recognition and a field-type script; then the project built with Roslyn.
    /// </summary>
    public class ScriptFixture
    {
        /// <summary>
        /// The project folder follows from the number 7 and the script name Invoice Script.
        /// </summary>
        public readonly string ProjectFolder;
        /// <summary>
        /// Full path of the emitted DLL; the tests load scripts from it, and the rethrown script
        /// errors carry it in their message.
        /// </summary>
        public readonly string ScriptAssembly;

        /// <summary>
        /// Handles MyBase binds class events, while Handles Amount and Handles Invoice_No need the
        /// WithEvents fields the generator declares, so this text compiles only against the
        /// generated class. The boom case throws a non-validation exception for the rethrow test.
        /// </summary>
        const string DocumentHandlers = @"
        Private Sub Invoice_BatchLoading(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.BatchLoading
            CType(sender, Batch).Description = ""loaded by "" & Me.Application.ToString()
        End Sub

        Private Sub Invoice_DocumentPreProcessing(ByVal sender As Object, ByVal e As PreDocumentEventArgs) Handles MyBase.DocumentPreProcessing
            e.SaveAndSkip = e.AlreadyProcessed
        End Sub

        Private Sub Amount_FieldPostProcessing(ByVal sender As Object, ByVal e As PostFieldEventArgs) Handles Amount.FieldPostProcessing
            If e.Value = ""boom"" Then Throw New InvalidOperationException(""script failure"")
            If CDec(e.Value) < 0 Then Throw New ValidationErrorException(""The amount must not be negative."", e.IndexField)
        End Sub

        Private Sub Amount_FieldFormatting(ByVal sender As Object, ByVal e As FormatFieldEventArgs) Handles Amount.FieldFormatting
            e.DisplayValue = e.DisplayValue & "" EUR""
        End Sub

        Private Sub Invoice_No_FieldPreProcessing(ByVal sender As Object, ByVal e As PreFieldEventArgs) Handles Invoice_No.FieldPreProcessing
            If e.IndexField.Value = ""done"" Then e.SkipMode = PreFieldEventArgs.SkipModeEnum.SkipEntireDocumentOrFolder
            If e.IndexField.Value = """" Then e.SkipMode = PreFieldEventArgs.SkipModeEnum.SkipCurrentField
        End Sub
";

        /// <summary>
        /// Each class derives from a different script base, so one assembly serves the folder,
        /// recognition and field-type tests.
        /// </summary>
        const string OtherScripts = @"
Imports Galtarix.AscentCapture.Scripting

Public Class Receipts
    Inherits FolderValidationScript
    Private Sub Receipts_FolderPreProcessing(ByVal sender As Object, ByVal e As PreFolderEventArgs) Handles MyBase.FolderPreProcessing
        e.SaveAndSkip = Not e.AlreadyProcessed
    End Sub
End Class

Public Class Zones
    Inherits RecognitionScript
    Private Sub Zones_BatchLoading(ByVal sender As Object, ByRef ImageFileRequired As Boolean) Handles MyBase.BatchLoading
        ImageFileRequired = True
    End Sub
    Private Sub Zones_Pre(ByVal sender As Object, ByVal e As PreRecognitionEventArgs) Handles MyBase.RecognitionPreProcessing
        e.Value = e.SearchText.ToUpper() : e.Confidence = 90 : e.SaveAndSkip = True
    End Sub
    Private Sub Zones_Post(ByVal sender As Object, ByVal e As PostRecognitionEventArgs) Handles MyBase.RecognitionPostProcessing
        e.Value = e.Value.Trim() : e.RegistrationHorizBMU += 1
    End Sub
End Class

Public Class Money
    Inherits FieldScript
    Private Sub Money_FieldPostProcessing(ByVal sender As Object, ByVal e As PostFieldEventArgs) Handles MyBase.FieldPostProcessing
        If Not IsNumeric(e.Value) Then Throw New ValidationErrorException(""Not an amount."")
    End Sub
End Class
";

        public ScriptFixture()
        {
            Admin.AdminApplication oAdmin = new Admin.AdminApplication();
            Admin.DocumentClass oClass = new Admin.DocumentClass { Name = "Invoice" };
            // Qty is declared as a document field to match the row-1 Qty that NewDocument adds to
            // the document.
            foreach (string strField in new[] { "Invoice No", "Amount", "Qty" })
            {
                oClass.IndexFields.Add(new Admin.IndexField { Name = strField });
            }
            oAdmin.DocumentClasses.Add(oClass);
            new NetScriptGenerator().GenerateDocumentScript(oAdmin, "Invoice", "Invoice", "Invoice Script", 7);

            ProjectFolder = Path.Combine(AscentInfo.ServerPath, "AdminDB", "Scripts", "00000007", "Invoice_Script");
            string strSource = Path.Combine(ProjectFolder, "Invoice.vb");
            // Read before the file is rewritten, so GeneratedSource holds only the generator's
            // text.
            GeneratedSource = File.ReadAllText(strSource);
            // The handlers are inserted before the last End Class so that they land inside the
            // generated class.
            int nEnd = GeneratedSource.LastIndexOf("End Class", StringComparison.Ordinal);
            File.WriteAllText(strSource, GeneratedSource.Substring(0, nEnd) + DocumentHandlers + GeneratedSource.Substring(nEnd));
            File.WriteAllText(Path.Combine(ProjectFolder, "Others.vb"), OtherScripts);
            ScriptAssembly = Compile(ProjectFolder, "Invoice");
        }

        public readonly string GeneratedSource;

        /// <summary>Builds the project's .vb files against the script API, as building the generated project does.</summary>
        public static string Compile(string strProject, string strName)
        {
            // Every .vb file below the project is compiled, including Others.vb; the path is kept
            // so diagnostics name the file.
            var oTrees = Directory.GetFiles(strProject, "*.vb", SearchOption.AllDirectories)
                .Select(f => VisualBasicSyntaxTree.ParseText(File.ReadAllText(f), path: f));
            // Each type anchors one assembly reference: the core library, System, the Visual Basic
            // runtime, the script API and the module's object model.
            var oReferences = new[] { typeof(object), typeof(Uri), typeof(Microsoft.VisualBasic.Constants),
                                      typeof(FieldScript), typeof(Galtarix.AscentCaptureModule.Batch) }
                .Select(t => MetadataReference.CreateFromFile(t.Assembly.Location));
            var oCompilation = VisualBasicCompilation.Create(strName, oTrees, oReferences,
                new VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary)
                .WithGlobalImports(GlobalImport.Parse("Microsoft.VisualBasic", "System", "System.Collections.Generic")));   // the project's imports
            // The DLL goes under bin\Debug in the project folder, and that directory has to exist
            // before Emit writes to it.
            string strDll = Path.Combine(strProject, "bin", "Debug", strName + ".dll");
            Directory.CreateDirectory(Path.GetDirectoryName(strDll));
            var oResult = oCompilation.Emit(strDll);
            // On failure, all diagnostics are joined into one exception message.
            if (!oResult.Success)
            {
                throw new InvalidOperationException(string.Join(Environment.NewLine, oResult.Diagnostics));
            }
            return strDll;
        }
    }
}
