/*
 * Builds the script project for a recognition profile: it copies the VB template project into a
 * folder named by the hex script ID and the profile name, then writes a source file that declares
 * an empty class derived from RecognitionScript.
 */
using System.CodeDom;

using Galtarix.AscentCaptureAdminMod;

namespace Galtarix.AscentCapture.Scripting.NetScript
{
	internal sealed class RecognitionScriptGenerator : ScriptGeneratorBase
	{

		public RecognitionScriptGenerator()
		{ }

		public void Generate(RecognitionProf oRecognitionProf, int nScriptID)
		{
			// This is eight lowercase hex digits, so 255 becomes "000000ff".
			string strScriptID = nScriptID.ToString("x8");
			string strSafeName = ReplaceNonAlphanumericCharacters(oRecognitionProf.Name);

			// This must run before SaveScript, because it creates the folder that the source file
			// is written into.
			this.CreateScriptProject(strScriptID, strSafeName, strSafeName, "Fp.exe");

			CodeNamespace oNamespace = new CodeNamespace(strSafeName);
			this.AddCommonImports(ref oNamespace);

			CodeTypeDeclaration oClass = new CodeTypeDeclaration(strSafeName);
			oClass.BaseTypes.Add("RecognitionScript");
			oNamespace.Types.Add(oClass);

			this.SaveScript(strScriptID, strSafeName, strSafeName, oNamespace);
		}
	}
}
