/*
 * Takes the next batch that the database reports at the ACI service's process. It copies the
 * batch's image, OCR and PDF folders into the batch's folder under BatchDB and writes a
 * BatchProperties.xml that lists each copied file. ExportBatchData reads the batch row and builds
 * the XML with AddText and AddFiles. It passes each empty Files element to CopyFiles, which fills
 * it while copying. A failure during preparation is logged and turns the recorded download state
 * from ReadyForDownload into DownloadedError. The state is written in both cases.
 */
using System;
using System.IO;
using System.Xml;
using Galtarix.IKdoLib;
using Galtarix.DBCopy;
using Galtarix.RENLETEC.Log;
using Galtarix.ACIS.ACISInterface;

namespace Galtarix.ACIS.ACIService
{
	/// <summary>
	/// Prepares batches that the central site routes to a remote site for download: the batch's images (and OCR
	/// and PDF files) and a BatchProperties.xml go into the batch folder (AscentBatchDBFolder\{BatchGUID}), in the
	/// layout a remote site uploads, and the batch is marked ready for download.
	/// </summary>
	internal class ACIBatch
	{
		/// <summary>The process ID of the ACI service: a batch at this process waits for a remote site.</summary>
		internal const int cm_nAcisProcessID = 15000;

		/// <summary>Prepares the next batch waiting for a remote site. Returns whether there was one.</summary>
		internal static bool ExportBatchData(IKdoDatabase oSystemDatabase, IKdoDatabase oStatsDatabase)
		{
			using (KdbLog oLog = new KdbLog())
			{
				// A missing system database counts the same as no batch waiting.
				if (oSystemDatabase == null)
					return false;

				int nExternalBatchID = 0;
				string strBatchGUID = "";
				string strBatchName = "";
				string strImageDir = "";
				string strBatchDefGUID = "";
				IKdoCommand oCommand = oSystemDatabase.GetNewCommand("procGetNextAcisExportBatch", CommandType.KdoCmdStoredProc);
				using (new KcCommand(ref oCommand))
				{
					IKdoParameter oProcess = oCommand.AddParameter("lProcessID", cm_nAcisProcessID, 0, ParameterType.KdoCmdInputParam);
					using (new KcParameter(ref oProcess))
					{
						IKdoRecordset oRs = oCommand.OpenRecordset();
						using (new KcRecordset(ref oRs))
						{
							// No row means no batch waits at the ACI process, and the caller sees
							// false.
							if (oRs.EOF)
								return false;
							nExternalBatchID = oRs.get_FieldValueLong("ExternalBatchID");
							strBatchGUID = oRs.get_FieldValueString("BatchGUID");
							strBatchName = oRs.get_FieldValueString("BatchName");
							strImageDir = oRs.get_FieldValueString("ImageDir");
							strBatchDefGUID = oRs.get_FieldValueString("BatchDefGUID");
						}
					}
				}
				oLog.Log("Preparing batch " + strBatchName + " " + strBatchGUID + " for download");

				// Only the catch below changes this value, so the state written after the try
				// shows whether preparation succeeded.
				InProgressStateEnum eState = InProgressStateEnum.ReadyForDownload;
				try
				{
					string strBatchFolder = Path.Combine(ACISData.AscentBatchDBFolder, strBatchGUID);
					// The images lie in a sub-folder of ImageDir named by the external batch ID as
					// eight lower-case hex digits, so ID 255 gives "000000ff". The OCR and PDF
					// folders are that path with ".OCR" or ".PDF" appended.
					string strImages = Path.Combine(strImageDir, nExternalBatchID.ToString("x8"));
					XmlDocument oProperties = new XmlDocument();
					XmlElement oRoot = oProperties.CreateElement("BatchProperties");
					oProperties.AppendChild(oRoot);
					AddText(oRoot, "BatchDefGUID", strBatchDefGUID);
					AddText(oRoot, "AscentMajor", ACISData.ServerVersion.FileMajorPart.ToString());
					AddText(oRoot, "AscentMinor", ACISData.ServerVersion.FileMinorPart.ToString());
					// AddFiles appends the IMAGES element before copying, so it appears in the XML
					// even when the source folder does not exist, and its Files list then stays
					// empty.
					CopyFiles(strImages, Path.Combine(strBatchFolder, "Images"), AddFiles(oRoot, "IMAGES"));
					CopyFiles(strImages + ".OCR", Path.Combine(strBatchFolder, "OCR"), AddFiles(oRoot, "OCRS"));
					CopyFiles(strImages + ".PDF", Path.Combine(strBatchFolder, "PDF"), AddFiles(oRoot, "PDFS"));
					// The XML is saved after all three copies, so it lists exactly the files that
					// were copied.
					oProperties.Save(Path.Combine(strBatchFolder, "BatchProperties.xml"));
				}
				catch (Exception e)
				{
					oLog.Log(e);
					ACIServerLog.LogError(e, oLog, null, new Guid(strBatchGUID));
					eState = InProgressStateEnum.DownloadedError;
				}

				// The state is stored even after a failure, so the batch is not left without a
				// recorded outcome.
				oCommand = oSystemDatabase.GetNewCommand("procSetAcisBatchDownloadState", CommandType.KdoCmdStoredProc);
				using (new KcCommand(ref oCommand))
				{
					IKdoParameter oBatch = oCommand.AddParameter("lExternalBatchID", nExternalBatchID, 0, ParameterType.KdoCmdInputParam);
					IKdoParameter oState = oCommand.AddParameter("nDownloadState", (int)eState, 0, ParameterType.KdoCmdInputParam);
					using (new KcParameter(ref oBatch))
					using (new KcParameter(ref oState))
					{
						oCommand.Execute(false);
					}
				}
				// True means a batch was taken, whether its preparation succeeded or failed.
				return true;
			}
		}

		private static void AddText(XmlElement oParent, string strName, string strText)
		{
			XmlElement oElement = oParent.OwnerDocument.CreateElement(strName);
			oElement.InnerText = strText;
			oParent.AppendChild(oElement);
		}

		private static XmlElement AddFiles(XmlElement oParent, string strName)
		{
			XmlElement oElement = oParent.OwnerDocument.CreateElement(strName);
			oParent.AppendChild(oElement);
			XmlElement oFiles = oParent.OwnerDocument.CreateElement("Files");
			oElement.AppendChild(oFiles);
			return oFiles;
		}

		/// <summary>Copies a folder's files (with sub-folders) and lists each with its time and read-only flag.</summary>
		private static void CopyFiles(string strSource, string strTarget, XmlElement oFiles)
		{
			if (!Directory.Exists(strSource))
				return;
			string strRoot = Path.GetFullPath(strSource);
			foreach (string strFile in Directory.GetFiles(strRoot, "*", SearchOption.AllDirectories))
			{
				// For the root C:\x\000000ff and the file C:\x\000000ff\a\b.tif this gives
				// "a\b.tif", which serves both as the target's sub-path and as the Name attribute.
				string strRelative = strFile.Substring(strRoot.Length).TrimStart(Path.DirectorySeparatorChar);
				string strNew = Path.Combine(strTarget, strRelative);
				Directory.CreateDirectory(Path.GetDirectoryName(strNew));
				// Resetting the attributes of an existing target clears a read-only flag, which
				// would otherwise make the overwriting copy fail.
				if (File.Exists(strNew))
					File.SetAttributes(strNew, FileAttributes.Normal);
				File.Copy(strFile, strNew, true);

				XmlElement oFile = oFiles.OwnerDocument.CreateElement("File");
				oFile.SetAttribute("Name", strRelative);
				// The time is the source file's UTC write time in the sortable "s" form,
				// yyyy-MM-ddTHH:mm:ss, with no zone suffix.
				oFile.SetAttribute("LastUpdate", File.GetLastWriteTimeUtc(strFile).ToString("s"));
				oFile.SetAttribute("ReadOnly", ((File.GetAttributes(strFile) & FileAttributes.ReadOnly) != 0) ? "1" : "0");
				oFiles.AppendChild(oFile);
			}
		}
	}
}
