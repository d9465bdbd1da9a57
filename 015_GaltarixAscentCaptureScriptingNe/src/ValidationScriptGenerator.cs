/*
 * Generates validation script projects for document or folder classes. Both public overloads go
 * through InternalGenerate, which creates the project from the template with Index.exe as the
 * start program. It then writes a VB class derived from DocumentValidationScript or
 * FolderValidationScript, marks it with SuppressFieldEventsOnDocClose(False), and adds one
 * WithEvents FieldScript variable for each index field.
 */
using System;
using System.CodeDom;
using System.Text;

using Galtarix.AscentCaptureAdminMod;

namespace Galtarix.AscentCapture.Scripting.NetScript
{
	internal sealed class ValidationScriptGenerator : ScriptGeneratorBase
	{
		public ValidationScriptGenerator()
		{ }

		public void Generate(DocumentClass oDocumentClass, string OriginalName, string strScriptName, int nScriptID)
		{
			// OriginalName becomes the class, namespace and project-file name, while strScriptName
			// names the script folder.
			this.InternalGenerate(OriginalName, strScriptName, "DocumentValidationScript",
				oDocumentClass.IndexFields, nScriptID);
		}

		public void Generate(FolderClass oFolderClass, string OriginalName, string strScriptName, int nScriptID)
		{
			this.InternalGenerate(OriginalName, strScriptName, "FolderValidationScript",
				oFolderClass.IndexFields, nScriptID);
		}

		private void InternalGenerate(
			string strClassName,
			string strScriptName,
			string strBaseClass,
			IndexFields oIndexFields,
			int nScriptID)
		{
			string strScriptID = nScriptID.ToString("x8");
			string strSafeScriptName = ReplaceNonAlphanumericCharacters(strScriptName);
			string strSafeClassName = ReplaceNonAlphanumericCharacters(strClassName);

			this.CreateScriptProject(strScriptID, strSafeScriptName, strSafeClassName, "Index.exe");

			CodeNamespace oNamespace = new CodeNamespace(strSafeClassName);
			this.AddCommonImports(ref oNamespace);

			CodeTypeDeclaration oClass = new CodeTypeDeclaration(strSafeClassName);
			oClass.BaseTypes.Add(strBaseClass);
			oNamespace.Types.Add(oClass);

			// CodeDOM renders the false primitive as VB False.
			oClass.CustomAttributes.Add(new CodeAttributeDeclaration("SuppressFieldEventsOnDocClose",
				new CodeAttributeArgument(new CodePrimitiveExpression(false))));

			// generate field declarations
			this.GenerateFields(oIndexFields, ref oClass);

			this.SaveScript(strScriptID, strSafeScriptName, strSafeClassName, oNamespace);
		}

		private void GenerateFields(IndexFields oFields, ref CodeTypeDeclaration oClass)
		{
			foreach (IndexField oField in oFields)
			{
				string strSafeName = ReplaceNonAlphanumericCharacters(oField.Name);

				// The member is a raw VB snippet. For example, the field "Invoice Date" yields
				// <IndexFieldVariableAttribute("Invoice Date")> _ followed by Dim WithEvents
				// Invoice_Date As FieldScript. The attribute keeps the original name, the
				// identifier uses the sanitised one, and the trailing " _" continues the attribute
				// onto the declaration line.
				StringBuilder oBuilder = new StringBuilder();
				oBuilder.Append("\t\t");
				oBuilder.Append("<IndexFieldVariableAttribute(\"");
				oBuilder.Append(oField.Name);
				oBuilder.AppendLine("\")> _");
				oBuilder.Append("\t\t");
				oBuilder.AppendFormat("Dim WithEvents {0} As FieldScript", strSafeName);

				oClass.Members.Add(new CodeSnippetTypeMember(oBuilder.ToString()));
			} // foreach
		}
	}
}
