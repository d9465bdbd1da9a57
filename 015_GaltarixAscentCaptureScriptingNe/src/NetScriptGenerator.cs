/*
 * Exposes script generation to COM callers. Each method casts the untyped admin application
 * argument and looks up a document class, folder class, recognition profile or field type by name.
 * It then hands that object and the script ID to the matching generator. Document and folder
 * scripts share ValidationScriptGenerator, while recognition and field scripts each have their own
 * generator. Every method releases the passed application object in a finally block, so it is
 * released whether generation succeeds or throws.
 */
using System;

namespace Galtarix.AscentCapture.Scripting.NetScript
{
	using System.Runtime.InteropServices;

	/// <summary>
	/// The fixed GUID and ProgId are how COM clients locate this class, and ClassInterfaceType.None
	/// means clients see only INetScriptGenerator.
	/// </summary>
	[Guid("F895633E-A09C-45b2-8849-CD3C75BE73EE")]
	[ProgId("NetScript.NetScriptGenerator")]
	[ClassInterface(ClassInterfaceType.None)]
	[ComDefaultInterface(typeof(INetScriptGenerator))]
	[ComVisible(true)]
	public class NetScriptGenerator : INetScriptGenerator
	{
		#region INetScriptGenerator Members

		public void GenerateDocumentScript(object oAdminApplication,
			string strDocumentClassName,
			string strOriginalName,
			string strScriptName,
			int nScriptID)
		{
			try
			{
				ValidationScriptGenerator oGenerator = new ValidationScriptGenerator();
				
				// The cast throws InvalidCastException if the argument is not an AdminApplication,
				// and the finally block still runs.
				Galtarix.AscentCaptureAdminMod.AdminApplication oApplication =
					(Galtarix.AscentCaptureAdminMod.AdminApplication)oAdminApplication;
				Galtarix.AscentCaptureAdminMod.DocumentClass oDocumentClass =
					oApplication.DocumentClasses[strDocumentClassName];
				
				oGenerator.Generate(oDocumentClass, strOriginalName, strScriptName, nScriptID);
			}
			finally
			{
				// The IsComObject check skips the release for a plain managed object, since
				// ReleaseComObject throws ArgumentException for anything that is not a COM object.
				if (Marshal.IsComObject(oAdminApplication)) Marshal.ReleaseComObject(oAdminApplication);
			}
		}
		
		public void GenerateFolderScript(object oAdminApplication,
			string strFolderClassName,
			string strOriginalName,
			string strScriptName,
			int nScriptID)
		{
			try
			{
				ValidationScriptGenerator oGenerator = new ValidationScriptGenerator();
				Galtarix.AscentCaptureAdminMod.AdminApplication oApplication =
					(Galtarix.AscentCaptureAdminMod.AdminApplication)oAdminApplication;
				Galtarix.AscentCaptureAdminMod.FolderClass oFolderClass =
					oApplication.FolderClasses[strFolderClassName];
				
				// This uses the same generator type as document scripts, and the FolderClass
				// overload of Generate is picked here.
				oGenerator.Generate(oFolderClass, strOriginalName, strScriptName, nScriptID);
			}
			finally
			{
				if (Marshal.IsComObject(oAdminApplication)) Marshal.ReleaseComObject(oAdminApplication);
			}
		}

		public void GenerateRecognitionScript(object oAdminApplication,
			string strRecognitionProfileName,
			int nScriptID)
		{
			try
			{
				RecognitionScriptGenerator oScriptGenerator = new RecognitionScriptGenerator();
				
				Galtarix.AscentCaptureAdminMod.AdminApplication oApplication =
					(Galtarix.AscentCaptureAdminMod.AdminApplication)oAdminApplication;
				Galtarix.AscentCaptureAdminMod.RecognitionProf oRecognitionProfile =
					oApplication.RecognitionProfs[strRecognitionProfileName];
				
				oScriptGenerator.Generate(oRecognitionProfile, nScriptID);
			}
			finally
			{
				if (Marshal.IsComObject(oAdminApplication)) Marshal.ReleaseComObject(oAdminApplication);
			}
		}
		
		public void GenerateFieldScript(object oAdminApplication,
			string strFieldTypeName,
			int nScriptID)
		{
			try
			{
				FieldScriptGenerator oFieldScriptGenerator = new FieldScriptGenerator();
				
				Galtarix.AscentCaptureAdminMod.AdminApplication oApplication =
					(Galtarix.AscentCaptureAdminMod.AdminApplication)oAdminApplication;
				Galtarix.AscentCaptureAdminMod.FieldType oFieldType =
					oApplication.FieldTypes[strFieldTypeName];
				
				oFieldScriptGenerator.Generate(oFieldType, nScriptID);
			}
			finally
			{
				if (Marshal.IsComObject(oAdminApplication)) Marshal.ReleaseComObject(oAdminApplication);
			}
		}

		#endregion
	}
}
