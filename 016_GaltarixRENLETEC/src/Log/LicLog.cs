/*
 * Appends text lines to one shared log file in the folder CaptureLog.GetLogFolder() returns, and
 * reads ranges of lines back. The single instance from Logger uses one lock object for reads and
 * appends, so GetLogLines does not see a half-finished append made by this process. Write builds
 * the line before taking the lock and swallows I/O and access errors.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading;

namespace Galtarix.RENLETEC.Log
{
   /// <summary>
   /// The licence server's text log: each line is "thread:time:text", appended to
   /// ACLicLog.txt in the error log folder (CaptureLog.GetLogFolder()).
   /// </summary>
   [CLSCompliant(true)]
   public class LicLog : ITextLog
   {
      private const string cm_strFileName = "ACLicLog.txt";

      private static readonly LicLog sm_oLogger = new LicLog();
      private readonly object m_oSyncRoot = new object();

      private LicLog()
      {
      }

      /// <summary>The one licence log</summary>
      public static LicLog Logger
      {
         get { return sm_oLogger; }
      }

      /// <summary>The log file</summary>
      public string FileName
      {
         // The path is rebuilt on every access, so a change of the log folder takes effect at the
         // next read or write.
         get { return Path.Combine(CaptureLog.GetLogFolder(), cm_strFileName); }
      }

      #region ITextLog Members

      /// <summary>Lines nStart..nEnd (0-based, inclusive) of the log</summary>
      public string[] GetLogLines(int nStart, int nEnd)
      {
         lock (m_oSyncRoot)
         {
            if (!File.Exists(FileName))
            {
               return new string[0];
            }
            string[] astrLines = File.ReadAllLines(FileName, Encoding.UTF8);
            List<string> oLines = new List<string>();
            for (int i = Math.Max(0, nStart); i <= nEnd && i < astrLines.Length; i++)
            {
               oLines.Add(astrLines[i]);
            }
            return oLines.ToArray();
         }
      }

      public void UpdateLog(string strMessage)
      {
         Write(strMessage);
      }

      public void UpdateLog(Exception oExc)
      {
         Write(oExc.ToString());
      }

      #endregion

      private void Write(string strText)
      {
         // A thread without a name adds nothing, so the line then starts with ":". DateTime.Now is
         // formatted in the current culture.
         string strLine = Thread.CurrentThread.Name + ":" + DateTime.Now + ":" + strText + Environment.NewLine;
         lock (m_oSyncRoot)
         {
            try
            {
               // Creating the folder first lets the first append to a new folder succeed; an
               // existing folder is left as it is.
               Directory.CreateDirectory(Path.GetDirectoryName(FileName));
               File.AppendAllText(FileName, strLine, Encoding.UTF8);
            }
            catch (IOException)
            {
               // the licence log must never stop the licence server
            }
            catch (UnauthorizedAccessException)
            {
            }
         }
      }
   }
}
