/*
 * Drives the script host NetScript with the assembly ScriptFixture builds once for this class.
 * Each test loads one kind of script (document, folder, field type or recognition) together with
 * the object it binds to. It then fires Trigger methods as a capture module would and checks what
 * the fixture's handlers write back through ref parameters and the bound objects. The generator
 * tests read the files NetScriptGenerator writes under AdminDB\Scripts on the server path.
 * Utility_ValueRules runs the formatting and validation helpers under the invariant culture, so
 * separators and date formats don't depend on the machine.
 */
using System;
using System.Globalization;
using System.IO;
using System.Threading;
using Galtarix.AscentCapture.Scripting;
using Galtarix.AscentCapture.Scripting.NetScript;
using Galtarix.AscentCaptureModule;
using Galtarix.RENLETEC.Configuration;
using Xunit;
using Admin = Galtarix.AscentCaptureAdminMod;

namespace Scripting.Tests
{
    /// <summary>
    /// IClassFixture creates one ScriptFixture for all tests here, so generating and compiling
    /// happen once and every test loads the same DLL.
    /// </summary>
    public class NetScriptTests : IClassFixture<ScriptFixture>
    {
        private readonly ScriptFixture m_oFixture;

        public NetScriptTests(ScriptFixture oFixture)
        {
            m_oFixture = oFixture;
        }

        /// <summary>
        /// The field names must match the fields the generated script declares, because the
        /// handlers are wired to those declarations; Amount starts without a value.
        /// </summary>
        private static Document NewDocument(string strInvoiceNo)
        {
            Document oDocument = new Document { Batch = new Batch { Name = "B1" } };
            oDocument.IndexFields.Add(new IndexField { Name = "Invoice No", TypeName = "VARCHAR", Value = strInvoiceNo });
            oDocument.IndexFields.Add(new IndexField { Name = "Amount", TypeName = "DECIMAL" });
            Table oTable = new Table { Name = "Items" };
            for (int nRow = 1; nRow <= 2; nRow++)
            {
                TableRow oRow = new TableRow { RowNumber = nRow };
                // Row 1 holds Qty 5 and row 2 holds Qty 10; each field points back to the table so
                // it can be found through it.
                IndexField oQty = new IndexField { Name = "Qty", TypeName = "INTEGER", Value = (nRow * 5).ToString(), Table = oTable };
                oRow.IndexFields.Add(oQty);
                oTable.TableRows.Add(oRow);
                // Only row 1's Qty is also a document field; row 2's value is reachable only
                // through the table.
                if (nRow == 1) oDocument.IndexFields.Add(oQty);
            }
            return oDocument;
        }

        private NetScript LoadDocument(Document oDocument)
        {
            NetScript oScript = new NetScript();
            // Loaded for Validation; the BatchLoading handler writes the application's name into
            // the batch description.
            oScript.LoadDocumentScript(oDocument, m_oFixture.ScriptAssembly, ApplicationEnum.Validation);
            return oScript;
        }

        [Fact]
        public void Generator_DocumentScript_CopiesTheTemplateAndDeclaresEachIndexField()
        {
            // GeneratedSource is the generator's output before the handlers are spliced in, so
            // these checks see generated code only.
            Assert.Contains("Inherits DocumentValidationScript", m_oFixture.GeneratedSource);
            Assert.Contains("<IndexFieldVariableAttribute(\"Invoice No\")>", m_oFixture.GeneratedSource);
            // The space becomes an underscore in the variable name, while the attribute keeps the
            // original field name.
            Assert.Contains("Dim WithEvents Invoice_No As FieldScript", m_oFixture.GeneratedSource);
            Assert.Contains("Dim WithEvents Amount As FieldScript", m_oFixture.GeneratedSource);
            string strProject = File.ReadAllText(Path.Combine(m_oFixture.ProjectFolder, "Invoice.vbproj"));
            Assert.DoesNotContain("%", strProject);
            Assert.Contains("<Compile Include=\"Invoice.vb\" />", strProject);
            // The document project references Index.exe under ExePath.
            Assert.Contains(Path.Combine(AscentInfo.ExePath, "Index.exe"), strProject);
            Assert.True(File.Exists(Path.Combine(m_oFixture.ProjectFolder, "Invoice.sln")));
        }

        [Fact]
        public void Generator_FolderRecognitionAndFieldScripts()
        {
            Admin.AdminApplication oAdmin = new Admin.AdminApplication();
            oAdmin.FolderClasses.Add(new Admin.FolderClass { Name = "Receipts" });
            oAdmin.RecognitionProfs.Add(new Admin.RecognitionProf { Name = "Zone Profile" });
            oAdmin.FieldTypes.Add(new Admin.FieldType { Name = "Money" });
            NetScriptGenerator oGenerator = new NetScriptGenerator();
            // The number becomes the folder name as eight hex digits (8 gives 00000008, 10 gives
            // 0000000a), and spaces in the script name become underscores, so Receipt Script
            // becomes Receipt_Script.
            oGenerator.GenerateFolderScript(oAdmin, "Receipts", "Receipts", "Receipt Script", 8);
            oGenerator.GenerateRecognitionScript(oAdmin, "Zone Profile", 9);
            oGenerator.GenerateFieldScript(oAdmin, "Money", 10);

            string strScripts = Path.Combine(AscentInfo.ServerPath, "AdminDB", "Scripts");
            Assert.Contains("Inherits FolderValidationScript", File.ReadAllText(Path.Combine(strScripts, "00000008", "Receipt_Script", "Receipts.vb")));
            Assert.Contains("Inherits RecognitionScript", File.ReadAllText(Path.Combine(strScripts, "00000009", "Zone_Profile", "Zone_Profile.vb")));
            // The recognition project references Fp.exe instead.
            Assert.Contains("Fp.exe", File.ReadAllText(Path.Combine(strScripts, "00000009", "Zone_Profile", "Zone_Profile.vbproj")));
            Assert.Contains("Inherits FieldScript", File.ReadAllText(Path.Combine(strScripts, "0000000a", "Money", "Money.vb")));
        }

        [Fact]
        public void DocumentScript_FieldPostProcessing_RejectsWithTheScriptsMessage()
        {
            NetScript oScript = LoadDocument(NewDocument("INV-1"));
            string strMessage = "", strActive = "";
            // For -5 the handler throws ValidationErrorException; the trigger returns false and
            // puts the script's message and the field name into the ref strings.
            Assert.False(oScript.TriggerFieldPostProcessing("Amount", "-5", ref strMessage, ref strActive));
            Assert.Equal("The amount must not be negative.", strMessage);
            Assert.Equal("Amount", strActive);

            strMessage = "";
            // A valid value returns true and leaves the message empty.
            Assert.True(oScript.TriggerFieldPostProcessing("Amount", "12", ref strMessage, ref strActive));
            Assert.Equal("", strMessage);
        }

        [Fact]
        public void DocumentScript_OtherScriptExceptions_ComeBackPrefixedWithTheAssembly()
        {
            NetScript oScript = LoadDocument(NewDocument("INV-1"));
            string strMessage = "", strActive = "";
            // Any other exception from the script comes back as a plain Exception whose message is
            // the assembly path in brackets followed by the script's own message.
            Exception oEx = Assert.Throws<Exception>(() => oScript.TriggerFieldPostProcessing("Amount", "boom", ref strMessage, ref strActive));
            Assert.Equal("[ " + m_oFixture.ScriptAssembly + " ] script failure", oEx.Message);
        }

        [Theory]
        [InlineData("done", true, false)]
        [InlineData("", false, true)]
        [InlineData("INV-1", false, false)]
        public void DocumentScript_FieldPreProcessing_SkipModes(string strValue, bool bSkipDocument, bool bSkipField)
        {
            NetScript oScript = LoadDocument(NewDocument(strValue));
            // Each flag starts as the opposite of its expected value, so the assertions prove the
            // trigger wrote it.
            bool bSaveAndSkipDocument = !bSkipDocument, bSaveAndSkipField = !bSkipField;
            string strMessage = "", strActive = "";
            // done selects SkipEntireDocumentOrFolder, an empty value selects SkipCurrentField,
            // and any other value neither; the trigger returns true in all three cases.
            Assert.True(oScript.TriggerFieldPreProcessing("Invoice No", ref bSaveAndSkipDocument, ref bSaveAndSkipField, ref strMessage, ref strActive));
            Assert.Equal(bSkipDocument, bSaveAndSkipDocument);
            Assert.Equal(bSkipField, bSaveAndSkipField);
        }

        [Fact]
        public void DocumentScript_BatchDocumentAndFormattingEvents()
        {
            Document oDocument = NewDocument("INV-1");
            NetScript oScript = LoadDocument(oDocument);
            // No fixture handler touches this flag, so it keeps its default.
            Assert.False(oScript.SuppressFieldEventsOnDocClose);
            oScript.TriggerBatchLoad();
            Assert.Equal("loaded by Validation", oDocument.Batch.Description);

            bool bSaveAndSkip = false;
            // The handler copies AlreadyProcessed into SaveAndSkip, so passing true yields true.
            oScript.TriggerDocumentPreProcessing(true, ref bSaveAndSkip);
            Assert.True(bSaveAndSkip);

            string strDisplay = "12.00";
            // The formatting handler appends " EUR" to the display value.
            oScript.TriggerFieldFormatting("Amount", ref strDisplay);
            Assert.Equal("12.00 EUR", strDisplay);
            // The fixture has no handlers for these events; they must still run without error.
            oScript.TriggerDocumentPostProcessing(true);
            oScript.TriggerBatchUnload();
        }

        [Fact]
        public void GetIndexFieldValue_FollowsTableRows()
        {
            NetScript oScript = LoadDocument(NewDocument("INV-1"));
            Assert.Equal("INV-1", oScript.GetIndexFieldValue("Invoice No", "-"));
            // A table lookup is the field name, a tab, # and the table name, a tab, # and the row
            // number; row 2 of Items holds Qty 2 × 5 = 10. An unknown name returns the default
            // argument.
            Assert.Equal("10", oScript.GetIndexFieldValue("Qty\t#Items\t#2", "-"));
            Assert.Equal("-", oScript.GetIndexFieldValue("Unknown", "-"));
        }

        [Fact]
        public void FolderScript_PreProcessing()
        {
            Folder oFolder = new Folder { Batch = new Batch() };
            NetScript oScript = new NetScript();
            oScript.LoadFolderScript(oFolder, m_oFixture.ScriptAssembly, ApplicationEnum.Verification);
            bool bSaveAndSkip = false;
            // The folder handler sets SaveAndSkip to the opposite of AlreadyProcessed, so false
            // yields true.
            oScript.TriggerFolderPreProcessing(false, ref bSaveAndSkip);
            Assert.True(bSaveAndSkip);
            oScript.TriggerFolderPostProcessing(true);
        }

        [Fact]
        public void FieldTypeScript_PostProcessing()
        {
            NetScript oScript = new NetScript();
            // The field carries TypeName Money, the type the fixture's Money script is written
            // for.
            oScript.LoadFieldScript(new IndexField { Name = "Total", TypeName = "Money" }, m_oFixture.ScriptAssembly, ApplicationEnum.Validation);
            string strMessage = "", strActive = "";
            // abc is not numeric, so the trigger returns false with the script's message; 1.5
            // passes.
            Assert.False(oScript.TriggerFieldPostProcessing("Total", "abc", ref strMessage, ref strActive));
            Assert.Equal("Not an amount.", strMessage);
            Assert.True(oScript.TriggerFieldPostProcessing("Total", "1.5", ref strMessage, ref strActive));
        }

        [Fact]
        public void RecognitionScript_LoadingPreAndPostProcessing()
        {
            NetScript oScript = new NetScript();
            oScript.LoadRecognitionScript(m_oFixture.ScriptAssembly);
            bool bImageFileRequired = false;
            // The BatchLoading handler sets the ByRef flag to true.
            oScript.TriggerRecognitionLoading(ref bImageFileRequired);
            Assert.True(bImageFileRequired);

            int nConfidence = 10, nHoriz = 3, nVert = 4;
            bool bSaveAndSkip = false;
            string strValue = "";
            // Pre-processing uppercases the search text into the value, sets confidence to 90 and
            // SaveAndSkip to true.
            oScript.TriggerRecognitionPreProcessing(ref nConfidence, "page.tif", ref nHoriz, ref nVert, ref bSaveAndSkip, "abc", ref strValue);
            Assert.Equal(new object[] { 90, true, "ABC" }, new object[] { nConfidence, bSaveAndSkip, strValue });

            strValue = "  42 ";
            // Post-processing trims the value to 42 and raises the horizontal registration from 3
            // to 4.
            oScript.TriggerRecognitionPostProcessing(ref nConfidence, "page.tif", ref nHoriz, ref nVert, "abc", ref strValue);
            Assert.Equal(new object[] { "42", 4 }, new object[] { strValue, nHoriz });
            oScript.TriggerRecognitionUnloading();
        }

        /// <summary>
        /// n1 and n2 are used only by the decimal methods and ValidateVarChar. With 5 and 2,
        /// 999.994 passes but 999.995 fails, and 1234.5 fails; this fits at most three digits
        /// before the point after rounding to two places. Validate methods never rewrite the value,
        /// and a failed call leaves it unchanged.
        /// </summary>
        [Theory]
        [InlineData("FormatDecimal", "3.14159", 5, 2, true, "3.14")]
        [InlineData("FormatDecimal", "-12.345", 5, 2, true, "-12.35")]
        [InlineData("FormatDecimal", "1234.5", 5, 2, false, "1234.5")]
        [InlineData("ValidateDecimal", "999.994", 5, 2, true, "999.994")]
        [InlineData("ValidateDecimal", "999.995", 5, 2, false, "999.995")]
        [InlineData("ValidateDecimal", "", 5, 2, true, "")]
        [InlineData("ValidateDecimal", "1.0", 2, 3, false, "1.0")]
        [InlineData("FormatDouble", "1e3", 0, 0, true, "1000")]
        [InlineData("ValidateDouble", "NaN", 0, 0, false, "NaN")]
        [InlineData("FormatReal", "0.5", 0, 0, true, "0.5")]
        [InlineData("ValidateReal", "1e39", 0, 0, false, "1e39")]
        [InlineData("FormatInteger", " +0042 ", 0, 0, true, "42")]
        [InlineData("ValidateInteger", "2147483648", 0, 0, false, "2147483648")]
        [InlineData("FormatSmallInteger", "-32768", 0, 0, true, "-32768")]
        [InlineData("ValidateSmallInteger", "32768", 0, 0, false, "32768")]
        [InlineData("FormatDate", "2024-02-29", 0, 0, true, "02/29/2024")]
        [InlineData("ValidateDate", "2024-02-30", 0, 0, false, "2024-02-30")]
        [InlineData("FormatTime", "14:05", 0, 0, true, "14:05:00")]
        [InlineData("ValidateTime", "25:00", 0, 0, false, "25:00")]
        [InlineData("ValidateTime", "2024-01-01", 0, 0, false, "2024-01-01")]
        [InlineData("ValidateVarChar", "abcd", 3, 0, false, "abcd")]
        [InlineData("ValidateVarChar", "abc", 3, 0, true, "abc")]
        public void Utility_ValueRules(string strMethod, string strValue, int n1, int n2, bool bValid, string strExpected)
        {
            // The invariant culture fixes the decimal point and date order; the finally restores
            // the thread's culture for other tests on it.
            CultureInfo oCulture = Thread.CurrentThread.CurrentCulture;
            Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture;
            try
            {
                INetScriptUtility u = new NetScriptUtility();
                bool bResult;
                switch (strMethod)
                {
                    case "FormatDecimal": bResult = u.FormatDecimal(ref strValue, n1, n2); break;
                    case "ValidateDecimal": bResult = u.ValidateDecimal(ref strValue, n1, n2); break;
                    case "FormatDouble": bResult = u.FormatDouble(ref strValue); break;
                    case "ValidateDouble": bResult = u.ValidateDouble(ref strValue); break;
                    case "FormatReal": bResult = u.FormatReal(ref strValue); break;
                    case "ValidateReal": bResult = u.ValidateReal(ref strValue); break;
                    case "FormatInteger": bResult = u.FormatInteger(ref strValue); break;
                    case "ValidateInteger": bResult = u.ValidateInteger(ref strValue); break;
                    case "FormatSmallInteger": bResult = u.FormatSmallInteger(ref strValue); break;
                    case "ValidateSmallInteger": bResult = u.ValidateSmallInteger(ref strValue); break;
                    case "FormatDate": bResult = u.FormatDate(ref strValue); break;
                    case "ValidateDate": bResult = u.ValidateDate(ref strValue); break;
                    case "FormatTime": bResult = u.FormatTime(ref strValue); break;
                    case "ValidateTime": bResult = u.ValidateTime(ref strValue); break;
                    // Anything else is ValidateVarChar, with n1 as the maximum length, so abcd
                    // fails at 3.
                    default: bResult = u.ValidateVarChar(ref strValue, n1); break;
                }
                Assert.Equal(bValid, bResult);
                Assert.Equal(strExpected, strValue);
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = oCulture;
            }
        }
    }
}
