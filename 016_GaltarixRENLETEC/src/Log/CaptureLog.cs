/*
 * Appends each error as one line to a monthly log file in the folder that `GetLogFolder` chooses.
 * A static lock serializes writers within the process. A retry loop absorbs `IOException`s caused
 * by other processes holding the file. `Flatten` strips line breaks and tabs from the messages so
 * an entry never spans lines or shifts columns. `SetAppInfo` replaces the default application name
 * and the empty version.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using Galtarix.RENLETEC.Configuration;

namespace Galtarix.RENLETEC.Log
{
   /// <summary>
   /// The product's error log: LogError appends one line per entry to
   /// &lt;ServerPath&gt;\Logs\ERR_&lt;yyMM&gt;.txt (the local folder, then the temporary folder, when
   /// there is no server folder). The fields are tab-separated: time, station, application,
   /// version, source, line, package, the three error numbers and the three messages.
   /// </summary>
   [ComVisible(true), ClassInterface(ClassInterfaceType.None), GuidAttribute("5D3A1E0B-6C2F-4E8A-9B71-0C4D2A6F8E13")]
   public class CaptureLog : ICaptureLog
   {
      private const string cm_strLogFolder = "Logs";
      private const string cm_strFilePrefix = "ERR_";
      /// <summary>
      /// Attempts run for `nTry` 0 through 20, which makes 21 writes with 20 sleeps, about one
      /// second in total before giving up.
      /// </summary>
      private const int cm_nRetries = 20;
      private const int cm_nRetryInterval = 50;

      private static readonly object sm_oSyncRoot = new object();

      private string m_strAppName;
      private string m_strVersion;

      public CaptureLog()
      {
         // The default name comes from the app domain; the version stays empty until `SetAppInfo`
         // is called.
         m_strAppName = AppDomain.CurrentDomain.FriendlyName;
         m_strVersion = "";
      }

      public void SetAppInfo(string strAppName, string strVersion)
      {
         m_strAppName = strAppName;
         m_strVersion = strVersion;
      }

      public bool IsUserInteractive()
      {
         return Environment.UserInteractive;
      }

      public void LogError(string strSource, int nLine, int nPkg,
                     int nErr1, int nErr2, int nErr3,
                     string strMsg1, string strMsg2, string strMsg3)
      {
         string strStation = "";
         try
         {
            // If the station lookup fails, the exception is swallowed and the entry is still
            // written, with an empty station.
            strStation = AscentInfo.StationIDRaw;
         }
         catch (Exception)
         {
         }

         string strLine = string.Join("\t", new string[] {
            DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), strStation, m_strAppName, m_strVersion,
            strSource, nLine.ToString(), nPkg.ToString(), nErr1.ToString(), nErr2.ToString(), nErr3.ToString(),
            Flatten(strMsg1), Flatten(strMsg2), Flatten(strMsg3) });

         // The `yyMM` suffix, a two-digit year followed by the month, starts a new file each
         // month.
         string strFile = Path.Combine(GetLogFolder(), cm_strFilePrefix + DateTime.Now.ToString("yyMM") + ".txt");
         lock (sm_oSyncRoot)
         {
            for (int nTry = 0; ; nTry++)
            {
               try
               {
                  // The folder is created on every attempt, so a deleted folder is recreated.
                  Directory.CreateDirectory(Path.GetDirectoryName(strFile));
                  File.AppendAllText(strFile, strLine + Environment.NewLine, Encoding.UTF8);
                  break;
               }
               catch (IOException)
               {
                  // another process is writing: try again a little later
                  if (nTry >= cm_nRetries)
                  {
                     // After the last retry the exception reaches the caller; exceptions other
                     // than `IOException` are never retried.
                     throw;
                  }
                  Thread.Sleep(cm_nRetryInterval);
               }
            }
         }
      }

      /// <summary>Folder of the error log</summary>
      public static string GetLogFolder()
      {
         // The server path is tried first, then the local path, then the temporary folder, which
         // is also used when either lookup throws.
         string strRoot = "";
         try
         {
            strRoot = AscentInfo.ServerPath;
            if (string.IsNullOrEmpty(strRoot))
            {
               strRoot = AscentInfo.LocalPath;
            }
         }
         catch (Exception)
         {
         }
         if (string.IsNullOrEmpty(strRoot))
         {
            strRoot = Path.GetTempPath();
         }
         return Path.Combine(strRoot, cm_strLogFolder);
      }

      private static string Flatten(string strText)
      {
         // For example, "a\r\nb" becomes "a  b", with two spaces.
         return strText == null ? "" : strText.Replace("\r", " ").Replace("\n", " ").Replace("\t", " ");
      }
   }
}
