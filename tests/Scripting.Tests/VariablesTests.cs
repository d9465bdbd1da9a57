/*
 * xUnit tests for VariableInterface, which turns braced variable names into values taken from a
 * batch, its document, the session and the UI culture. WithDocument builds the shared fixture, and
 * its flag decides whether index fields may be expanded. The tests cover expansion and the list of
 * names, how unknown names are handled, validation against numeric type codes, and translating
 * names between the German UI culture and universal names.
 */
using System;
using System.Globalization;
using System.Threading;
using Galtarix.AscentCaptureModule;
using Galtarix.FenveLor;
using Xunit;

namespace Scripting.Tests
{
    public class VariablesTests
    {
        /// <summary>
        /// Batch fields are addressed with a $ prefix, as in {$Customer}, while index fields use
        /// their plain name, as in {Invoice No}; the flag is passed to EnableIndexFieldExpansion.
        /// </summary>
        private static VariableInterface WithDocument(bool bIndexFields)
        {
            Batch oBatch = new Batch { Name = "B1", BatchClassName = "Invoices" };
            oBatch.BatchFields.Add(new BatchField { Name = "Customer", Value = "ACME" });
            Document oDocument = new Document { Batch = oBatch, ID = 3 };
            oDocument.IndexFields.Add(new IndexField { Name = "Invoice No", Value = "INV-7" });
            VariableInterface oVariables = new VariableInterface();
            oVariables.Document = oDocument;
            oVariables.Session = new RuntimeSession { UserID = "jdoe" };
            oVariables.EnableIndexFieldExpansion = bIndexFields;
            return oVariables;
        }

        [Fact]
        public void Expand_FillsBatchDocumentSessionAndIndexFieldVariables()
        {
            VariableInterface oVariables = WithDocument(true);
            string strText = "{Batch Name}/{$Customer}/{Invoice No}/{User ID}/{Document ID}";
            // Each braced name is replaced in place through the ref argument, and true means every
            // name was resolved.
            Assert.True(oVariables.Expand(ref strText));
            Assert.Equal("B1/ACME/INV-7/jdoe/3", strText);
            IVarNames oVarNames = oVariables.Names;
            var oNames = new System.Collections.Generic.List<string>();
            // Names is copied into a list so that Assert.Contains can check it for the prefixed
            // batch field and the plain index field name.
            foreach (string strName in oVarNames) oNames.Add(strName);
            Assert.Contains("$Customer", oNames);
            Assert.Contains("Invoice No", oNames);
            oVariables.Dispose();
        }

        [Fact]
        public void Expand_UnknownVariable_IsLeftAndReported()
        {
            // Index-field expansion is off here, so {Invoice No} is left in place just like the
            // unknown {Nope}.
            VariableInterface oVariables = WithDocument(false);
            string strText = "{Batch Name} {Invoice No} {Nope}";
            // Expand returns false but still replaces the names it knows, such as {Batch Name}.
            Assert.False(oVariables.Expand(ref strText));
            Assert.Equal("B1 {Invoice No} {Nope}", strText);
            // Value gives an empty string for an unknown name, while ExpandMacro returns the text
            // unchanged.
            Assert.Equal("", oVariables.Value("Nope"));
            Assert.Equal("{Nope}", oVariables.ExpandMacro("{Nope}"));
        }

        [Fact]
        public void Validate_ForSqlType()
        {
            VariableInterface oVariables = WithDocument(false);
            Assert.True(oVariables.Validate("{Current Date}", 91));
            // a text variable is no date; an unknown variable is never valid
            Assert.False(oVariables.Validate("{Batch Name}", 91));
            Assert.False(oVariables.Validate("{Nope}", 12));
        }

        [Fact]
        public void Translation_LocalToUniversalAndBack()
        {
            CultureInfo oCulture = Thread.CurrentThread.CurrentUICulture;
            // The UI culture is switched so that local variable names are German, and the finally
            // block restores it for other tests on this thread.
            Thread.CurrentThread.CurrentUICulture = new CultureInfo("de-DE");
            try
            {
                VariableInterface oVariables = new VariableInterface();
                // A batch class definition from the admin module stands in for a document and
                // supplies both the class name and the field names.
                Galtarix.AscentCaptureAdminMod.BatchClass oBatchDef = new Galtarix.AscentCaptureAdminMod.BatchClass { Name = "Rechnungen" };
                oBatchDef.BatchFieldNames.Add("Kunde");
                oVariables.BatchDef = oBatchDef;

                string strLocal = "{Stapelname} am {Aktuelles Datum} für {$Kunde}";
                string strText = strLocal;
                // Built-in names are translated, but the $Kunde batch field keeps its name in both
                // directions.
                Assert.True(oVariables.TranslateToUniversal(ref strText));
                Assert.Equal("{Batch Name} am {Current Date} für {$Kunde}", strText);
                Assert.True(oVariables.TranslateToLocal(ref strText));
                Assert.Equal(strLocal, strText);

                Assert.Equal("Batch Class Name", oVariables.TranslateMacroToUniversal("Stapelklassenname"));
                strText = "{Nope}";
                Assert.False(oVariables.TranslateMacroWithDelimitersToLocal(ref strText));
                // Value also accepts a local name without braces and resolves it from BatchDef.
                Assert.Equal("Rechnungen", oVariables.Value("Stapelklassenname"));
            }
            finally
            {
                Thread.CurrentThread.CurrentUICulture = oCulture;
            }
        }
    }
}
