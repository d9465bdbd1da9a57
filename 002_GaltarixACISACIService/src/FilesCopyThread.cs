/*
 * Moves or copies an uploaded batch's files into the batch image store on a worker thread, then
 * restores per-file timestamps and attributes. DoWork looks for .cab archives in the upload's
 * Images folder. If any exist, DecompressBatchImages extracts them, plus OCR.cab and PDF.cab, and
 * the work ends there. Otherwise CopyBatchImages transfers the Images, OCR and PDF folders through
 * CopyFolder, then applies metadata from the batch properties file (SetFilesNodeData) or from
 * ImgAttrs.XML (ApplyAttributesList and Parse_Files). The COM filesystem object exists only for
 * one DoWork call, and an optional wait handle gates the move path.
 */
using System;
using System.Xml;
using System.IO;
using System.Collections.Generic;
using System.Threading;
using System.Runtime.InteropServices;
using System.Collections;

using Galtarix.RENLETEC.Log;
using Galtarix.RENLETEC.Xml;
using CabLib;
using Galtarix.DorvolinFileSys;

namespace Galtarix.ACIS.ACIService   {
    // New FileCopier.
    internal class FilesCopyThread : WorkerThread   {
///////////////////////////////////////////////////////////////////////////////////////////////////
// CONSTANTS
///////////////////////////////////////////////////////////////////////////////////////////////////
        const string cm_RootFiles   = "Files";
        const string cm_Files       = "Files";
        /// <summary>
        /// Element and attribute names that Parse_Files recognises in ImgAttrs.XML: nested Folder
        /// elements and File elements, each with a Name, and File with an integer Attr.
        /// </summary>
        const string cm_Folder      = "Folder";
        const string cm_File        = "File";
        const string cm_Name        = "Name";
        const string cm_Attr        = "Attr";


///////////////////////////////////////////////////////////////////////////////////////////////////
// VARIABLES
///////////////////////////////////////////////////////////////////////////////////////////////////
        int             m_nBatchID;
        bool            m_bRetainImages;
        string          m_strBatchUploadFolder = "";
        /// <summary>
        /// Root of all batch folders; the constructor appends a backslash so a batch folder name
        /// can be concatenated directly.
        /// </summary>
        string          m_strBatchImageDir = "";
        /// <summary>
        /// Created at the start of each DoWork and released in its finally block, so
        /// CopyBatchImages, Decompress and Parse_Files may use it only while DoWork runs.
        /// </summary>
        IDorvolinRobustFilesystem    m_oRobustFileSys;
        EventWaitHandle m_ewh;  // used to serialize the replication and file copy thread

///////////////////////////////////////////////////////////////////////////////////////////////////
// CONSTRUCTION
///////////////////////////////////////////////////////////////////////////////////////////////////
        public FilesCopyThread(int nBatchID, bool bRetainImages, string strBatchImageDir, string strBatchUploadFolder)   {
            m_strBatchUploadFolder = strBatchUploadFolder;
            m_nBatchID = nBatchID;
            m_bRetainImages = bRetainImages;

            m_strBatchImageDir = strBatchImageDir + "\\";
        }

        /// <summary>
        /// Optional. When set, CopyFolder blocks on it before moving files; when null, moves
        /// proceed at once. The handle is neither created nor disposed here.
        /// </summary>
        public EventWaitHandle ReplicationWaitHandle    {
            get {   return m_ewh;   }
            set {   m_ewh = value;  }
        }

///////////////////////////////////////////////////////////////////////////////////////////////////
// DoWork
///////////////////////////////////////////////////////////////////////////////////////////////////
        public override void DoWork() {
            using (KdbLog oLog = new KdbLog())   {
                try   {
                    DateTime    dtStart = DateTime.Now;

                    // Cleared so a failure from an earlier run does not survive; it then holds any
                    // failure of this run for the owner to inspect.
                    m_oException = null;
                    m_oRobustFileSys = new DorvolinRobustFilesystemClass();

                    // Compressed images are extracted, plain ones are copied.
                    string  strSrcImageFolder = Path.Combine(m_strBatchUploadFolder, "Images");
                    if (Directory.Exists(strSrcImageFolder))   {
                        string[] strCabFiles = Directory.GetFiles(strSrcImageFolder, "*.cab");
                        // A single .cab in Images switches the whole batch to extraction. The
                        // return skips CopyBatchImages, all attribute handling and the timing log,
                        // though the finally block still releases the COM object.
                        if (strCabFiles != null && strCabFiles.Length != 0)   {
                            DecompressBatchImages(strCabFiles);
                            return;
                        }
                    }

                    CopyBatchImages();

                    ACIServerLog.DebugLogMillisecondsFrom("FileCopy", dtStart);
                }   
                catch (ThreadInterruptedException)   {
                    return;
                }
                catch (Exception e)   {
                    m_oException = e;
                }
                finally   {
                    // Release import object.
                    if (m_oRobustFileSys != null)   {
                        // ReleaseComObject applies only to runtime-callable wrappers, hence the
                        // check; nulling the field prevents a second release.
                        if (Marshal.IsComObject(m_oRobustFileSys)) Marshal.ReleaseComObject(m_oRobustFileSys);
                        m_oRobustFileSys = null;
                    }
                }
            }
        }
///////////////////////////////////////////////////////////////////////////////////////////////////
// Misc
///////////////////////////////////////////////////////////////////////////////////////////////////
        void CopyBatchImages()   {
            string  strSrcImageFolder = Path.Combine(m_strBatchUploadFolder, "Images"); 
            string  strSrcOcrFolder = Path.Combine(m_strBatchUploadFolder, "OCR");
            string  strSrcPdfFolder = Path.Combine(m_strBatchUploadFolder, "PDF");
            // Batch ID 255 formatted as x8 gives "<imagedir>\000000ff", with sibling targets
            // "000000ff.OCR" and "000000ff.PDF".
            string  strBatchFolder = m_strBatchImageDir + m_nBatchID.ToString("x8");

            CopyFolder(strSrcImageFolder, strBatchFolder);
            CopyFolder(strSrcOcrFolder, strBatchFolder + ".OCR");
            CopyFolder(strSrcPdfFolder, strBatchFolder + ".PDF");

            // Set file attributes
            bool bPropsFileExists = false;
            // Timestamps and read-only flags from the properties file are applied only when images
            // are retained. Otherwise, or when that file is absent, ImgAttrs.XML is used if it
            // exists.
            if (m_bRetainImages)   {
                BatchPropertiesFile oBatchPropsFile = new BatchPropertiesFile(m_strBatchUploadFolder);

                // This will be the majority case on new installation
                if (oBatchPropsFile.Exists)   {
                    SetFilesNodeData(oBatchPropsFile.ImageFiles, strBatchFolder);
                    SetFilesNodeData(oBatchPropsFile.OcrFiles, strBatchFolder + ".OCR");
                    SetFilesNodeData(oBatchPropsFile.PdfFiles, strBatchFolder + ".PDF");

                    bPropsFileExists = true;
                }
            }

            // This first case is true when there is no props file.  This will occur when the publishing
            // service is still waiting for the uploaded files to come and when the batch has already
            // been processed and the props file has been deleted.
            if (!bPropsFileExists)   {
                string  strAttrFilePath = Path.Combine(m_strBatchUploadFolder, "ImgAttrs.XML");
                // Runs after the copies and overwrites attributes only on the files it lists;
                // unlisted files keep what the copy gave them.
                if (m_oRobustFileSys.FileExists(strAttrFilePath, false))
                    // Overwrite all other file properties.
                    ApplyAttributesList(strAttrFilePath);
            }
        }

        /// <summary>
        /// Each archive is extracted into a subfolder of the batch folder named after it, e.g.
        /// Images\Part1.cab into &lt;batch&gt;\Part1. Directory.GetFiles returns full paths, and
        /// Path.Combine with a rooted second argument returns that argument, so the Combine on
        /// strCabFiles[I] yields the archive path itself. OCR.cab and PDF.cab are read from the
        /// upload root, not Images, and are skipped if absent.
        /// </summary>
        void DecompressBatchImages(string[] strCabFiles)   {
            Extract oExtract = new Extract();
            string  strBatchImageFolder = m_strBatchImageDir + m_nBatchID.ToString("x8");
            string  strUploadImageFolder = Path.Combine(m_strBatchUploadFolder, "Images"); 

            for (int I = 0; I < strCabFiles.Length; I++)
                Decompress(Path.Combine(strUploadImageFolder, strCabFiles[I]), Path.Combine(strBatchImageFolder, Path.GetFileNameWithoutExtension(strCabFiles[I])), oExtract);

            Decompress(Path.Combine(m_strBatchUploadFolder, "OCR.cab"), strBatchImageFolder + ".OCR", oExtract);
            Decompress(Path.Combine(m_strBatchUploadFolder, "PDF.cab"), strBatchImageFolder + ".PDF", oExtract);
        }

        void Decompress(string strSource, string strDest, Extract cabExtract)  {
            if (m_oRobustFileSys.FileExists(strSource, false) == false)
                return;

            cabExtract.ExtractFile(strSource, strDest);
        }

        /// <summary>
        /// Recursively transfers a folder tree; a missing source does nothing. Files are moved only
        /// when this call had to create the destination and both paths share the same drive root
        /// (case-insensitive), so a move stays on one volume. If the destination already existed,
        /// files are copied with overwrite. The choice is made again at each subfolder level.
        /// </summary>
        void CopyFolder(string strSource, string strDest)   {
            // If strSource isn't a directory, do nothing.
            if (Directory.Exists(strSource))   {
                bool    bMove = false;

                // If strDestination doesn't exist, create it.
                if (Directory.Exists(strDest) == false)   {
                    Directory.CreateDirectory(strDest);
                    bMove = string.Compare(Directory.GetDirectoryRoot(strSource), Directory.GetDirectoryRoot(strDest), StringComparison.OrdinalIgnoreCase) == 0;
                }

                if (bMove)   {
                    // Wait for replication to finish to return the handle.
                    if (ReplicationWaitHandle != null)
                        ReplicationWaitHandle.WaitOne();

                    foreach (string f in Directory.GetFiles(strSource))   {
                        File.Move(f, Path.Combine(strDest, Path.GetFileName(f)));
                    }
                }
                else {
                    // Copy files from strSource to the new destination folder.
                    foreach (string f in Directory.GetFiles(strSource))   {
                        string  strNew = Path.Combine(strDest, Path.GetFileName(f));
                        // A read-only target is reset to Normal first because File.Copy with
                        // overwrite fails on a read-only destination.
                        if (File.Exists(strNew) && HasFileAttribute(strNew, FileAttributes.ReadOnly))
                            File.SetAttributes(strNew, FileAttributes.Normal);
                        File.Copy(f, strNew, true);
                    }
                }

                // Copy sub folders.
                foreach (string d in Directory.GetDirectories(strSource))   {
                    DirectoryInfo di = new DirectoryInfo(d);
                    CopyFolder(d, Path.Combine(strDest, di.Name));
                }
            }
        }

        /// <summary>
        /// Entries whose relative name resolves outside strPath, or whose file is missing, are
        /// skipped. A file that was read-only is reset to Normal before its time is written. It
        /// then stays Normal unless the entry says ReadOnly, and setting ReadOnly replaces all
        /// other attributes rather than adding to them.
        /// </summary>
        void SetFilesNodeData(List<BatchPropertiesFile.FileInfo> oFileInfoList, string strPath)   {
            foreach (BatchPropertiesFile.FileInfo oInfo in oFileInfoList)   {
                string  strFilePath = Path.Combine(strPath, oInfo.RelativeName);
                if (IsPathInsideFolder(strFilePath, strPath) && File.Exists(strFilePath))   {
                    DateTime dtUtcLastUpdate = oInfo.UtcLastUpdateTime;
                    if (HasFileAttribute(strFilePath, FileAttributes.ReadOnly))
                        File.SetAttributes(strFilePath, FileAttributes.Normal);
                    // The stored time is UTC and is converted because SetLastWriteTime takes local
                    // time.
                    File.SetLastWriteTime(strFilePath, dtUtcLastUpdate.ToLocalTime());
                    if (oInfo.ReadOnly)
                        File.SetAttributes(strFilePath, FileAttributes.ReadOnly);
                }
            }
        }

        /// <summary>
        /// Loads the list without schema validation and walks the root's children, starting from
        /// the batch folder (image dir plus the x8 batch ID).
        /// </summary>
        void ApplyAttributesList(string strAttrFilePath)   {
            DataElement oDataRoot = new DataElement();
            oDataRoot.LoadFromFile(strAttrFilePath, ValidationType.None);

            // Get Root node into Data Element
            Parse_Files(oDataRoot.GetChildElements(), Path.Combine(m_strBatchImageDir, m_nBatchID.ToString("x8")));
        }

        /// <summary>
        /// Folder elements extend the path by their Name and recurse; File elements set their
        /// integer Attr through the COM filesystem. File paths are checked against the batch folder
        /// itself, not the current folder, so a name may climb within the batch but not out of it.
        /// The continue statements move to the next element of the while loop. Any other element
        /// name aborts the whole walk with a localised exception, and files already changed stay
        /// changed.
        /// </summary>
        void Parse_Files(IEnumerator enumNodes, string strPath)   {
            while(enumNodes != null && enumNodes.MoveNext())   {
                DataElement oElement = (DataElement) enumNodes.Current;
                switch (oElement.GetElementName())   {
                    case cm_Folder:
                        string  strFolder = oElement.GetStringAttribute(cm_Name);
                        Parse_Files(oElement.GetChildElements(), Path.Combine(strPath, strFolder));
                        break;
                    case cm_File:
                        string  strFile = Path.Combine(strPath, oElement.GetStringAttribute(cm_Name));

                        if (!IsPathInsideFolder(strFile, Path.Combine(m_strBatchImageDir, m_nBatchID.ToString("x8"))))
                            continue;

                        if (!File.Exists(strFile))
                            continue;
                        
                        int nAttr = oElement.GetIntAttribute(cm_Attr);
                        m_oRobustFileSys.SetFileAttributes(strFile, nAttr);
                        break;
                    default:
                        string strMessage = string.Format(new Galtarix.ACIS.ACIService.ACIServiceRes().GetString((int)Galtarix.ACIS.ACISInterface.ACIServerExceptionsEnum.XmlInvalidNodeName), oElement.GetElementName());
                        throw new Exception(strMessage);
                }   
            }
        }

        private static bool IsPathInsideFolder(string strPath, string strBaseFolder)   {
            // The base is normalised to end in exactly one separator, so "C:\B\000000ff" accepts
            // neither "C:\B\000000ff.OCR\x" nor "C:\B\000000ffx". GetFullPath resolves ".."
            // segments before the prefix test, which ignores case.
            string  strFullBase = Path.GetFullPath(strBaseFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            string  strFullPath = Path.GetFullPath(strPath);
            return strFullPath.StartsWith(strFullBase, StringComparison.OrdinalIgnoreCase);
        }

        internal static bool HasFileAttribute(string strFileToCheck, FileAttributes eAttrToCheck)   {
            // True only when every bit of eAttrToCheck is set, so a combined value requires all of
            // its flags.
            FileAttributes  eFileAttrs = (File.GetAttributes(strFileToCheck) & eAttrToCheck);
            return (eFileAttrs == eAttrToCheck);
        }
    }
}
