// Example host for the variable-expansion shim (011): it creates Galtarix.FenveLor.VariableInterface
// as a COM client would, gives it a document with index fields, and expands a text with two
// variables and one unknown one. Run: scripts/run mono bin/VariablesHost.exe
using System;
using Galtarix.AscentCaptureModule;

class Program
{
    static int Main()
    {
        Batch oBatch = new Batch { Name = "Batch 42", BatchClassName = "Invoices", CreationDate = DateTime.Now };
        Document oDocument = new Document { Batch = oBatch, ID = 1, DocumentClassName = "Invoice" };
        oDocument.IndexFields.Add(new IndexField { Name = "Invoice No", Value = "INV-1001" });

        Galtarix.FenveLor.VariableInterface oVariables = new Galtarix.FenveLor.VariableInterface();
        oVariables.Document = oDocument;
        oVariables.EnableIndexFieldExpansion = true;

        string strText = "{Batch Name}: invoice {Invoice No} ({Customer Code})";
        bool bAll = oVariables.Expand(ref strText);
        Console.WriteLine("Expanded: " + strText + (bAll ? "" : "   (not every variable is known)"));
        Galtarix.FenveLor.IVarNames oNames = oVariables.Names;
        for (int i = 0; i < oNames.Count; i++) Console.WriteLine("  {" + oNames[i] + "} = " + oVariables.Value(oNames[i]));
        // What a setup screen asks: a field's default, whether a text fits an SQL type, names in the universal language.
        string strUniversal = "{Batch Name}";
        oVariables.TranslateToUniversal(ref strUniversal);
        Console.WriteLine("Default for a date column (SQL 91): {0}; \"{{Batch Name}}\" valid for a date: {1}, for a text (SQL 12): {2}; universal: {3}",
            oVariables.GetDefaultForType(91), oVariables.Validate("{Batch Name}", 91), oVariables.Validate("{Batch Name}", 12), strUniversal);
        Console.WriteLine("Display list:\n" + oVariables.GetDisplayList(true, true, true, false));
        oVariables.Dispose();
        return strText == "Batch 42: invoice INV-1001 ({Customer Code})" && !bAll ? 0 : 1;
    }
}
