using System;
using System.IO;
using System.Text;
using System.Threading;

namespace Galtarix.RENLETEC.Log
{
   /// <summary>
   /// Text log of a server part: each entry is appended to &lt;prefix&gt;[_]&lt;yyyyMMdd&gt;.txt in the log
   /// folder, or in the alternative folder when the log folder cannot be written. A locked file
   /// is tried again RetryCount times, RetryInterval milliseconds apart.
   /// </summary>
   [CLSCompliant(true)]
   public class ServerLog : IServerLog
   {
      private readonly string m_strFolder;
      private readonly string m_strAltFolder;
      private readonly string m_strPrefix;
      private readonly object m_oSyncRoot = new object();

      /// <summary>Whether an underscore stands between the prefix and the date in the file name</summary>
      protected bool m_bUseUnderscoreInname = true;

      private readonly VerbosityENUM m_eVerbosity = VerbosityENUM.Required;
      private int m_nRetryCount = 50;
      private int m_nRetryInterval = 100;

      public ServerLog(string strFolder, string strAltFolder, string strPrefix)
      {
         m_strFolder = strFolder;
         m_strAltFolder = strAltFolder;
         m_strPrefix = strPrefix;
      }

      public int RetryCount
      {
         get { return m_nRetryCount; }
         set { m_nRetryCount = value; }
      }

      /// <summary>Milliseconds between tries</summary>
      public int RetryInterval
      {
         get { return m_nRetryInterval; }
         set { m_nRetryInterval = value; }
      }

      /// <summary>File name of today's log</summary>
      public string GetFileName()
      {
         return m_strPrefix + (m_bUseUnderscoreInname ? "_" : "") + DateTime.Now.ToString("yyyyMMdd") + ".txt";
      }

      /// <summary>Text in front of each entry</summary>
      protected virtual string MakeHeader()
      {
         return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " [" + Thread.CurrentThread.ManagedThreadId + "] ";
      }

      #region IServerLog Members

      public void LogString(string strLogMessage)
      {
         LogString(strLogMessage, VerbosityENUM.Required);
      }

      public void LogString(string strLogMessage, VerbosityENUM eVerbosityLevel)
      {
         if (eVerbosityLevel != VerbosityENUM.Required && (m_eVerbosity & eVerbosityLevel) == 0)
         {
            return;
         }
         Append(MakeHeader() + strLogMessage + Environment.NewLine);
      }

      public void LogException(Exception oExc)
      {
         LogString(oExc.ToString());
      }

      #endregion

      private void Append(string strText)
      {
         lock (m_oSyncRoot)
         {
            if (!TryAppend(m_strFolder, strText) && !string.IsNullOrEmpty(m_strAltFolder))
            {
               TryAppend(m_strAltFolder, strText);
            }
         }
      }

      private bool TryAppend(string strFolder, string strText)
      {
         if (string.IsNullOrEmpty(strFolder))
         {
            return false;
         }
         string strFile = Path.Combine(strFolder, GetFileName());
         for (int nTry = 0; ; nTry++)
         {
            try
            {
               Directory.CreateDirectory(strFolder);
               File.AppendAllText(strFile, strText, Encoding.UTF8);
               return true;
            }
            catch (UnauthorizedAccessException)
            {
               return false;
            }
            catch (IOException)
            {
               if (nTry >= m_nRetryCount)
               {
                  return false;
               }
               Thread.Sleep(Math.Max(0, m_nRetryInterval));
            }
         }
      }
   }
}
