/*
 * Builds a field-type script: it derives an eight-digit hex script type ID and a class name from
 * the field type, sets up the script project, then declares an empty class deriving from
 * FieldScript and saves it.
 */
using System;
using System.CodeDom;
using Galtarix.AscentCaptureAdminMod;

namespace Galtarix.AscentCapture.Scripting.NetScript
{
	internal sealed class FieldScriptGenerator : ScriptGeneratorBase
	{
		public FieldScriptGenerator()
		{
		}
		
		public void Generate(FieldType oFieldType, int nScriptID)
		{
			string strScriptTypeID;
			string strClassName;
			string strMethodName;
			
			// Lowercase hex padded to eight digits, so 255 becomes "000000ff" and -1 becomes
			// "ffffffff".
			strScriptTypeID = nScriptID.ToString("x8");
			strClassName = ReplaceNonAlphanumericCharacters(oFieldType.Name);
			// The generated method takes the same name as the class.
			strMethodName = strClassName;
			
			this.CreateScriptProject(strScriptTypeID, strClassName, strMethodName, "Index.exe");

			CodeNamespace oNameSpace;
			
			oNameSpace = new CodeNamespace(strClassName);
			AddCommonImports(ref oNameSpace);

			CodeTypeDeclaration oClass;
			
			oClass = new CodeTypeDeclaration(strClassName);
			oClass.BaseTypes.Add("FieldScript");
			oNameSpace.Types.Add(oClass);
			
			SaveScript(strScriptTypeID, strClassName, strMethodName, oNameSpace);
		}
	}
}
