/*
 * Writes log messages and exception stack traces to standard output, each after a header of thread
 * name and local time; the private constructor leaves the static field as the single instance.
 */
using System;
using System.Diagnostics;
using System.Threading;
using System.Runtime.InteropServices;

namespace Galtarix.RENLETEC.Log
{
   [CLSCompliant(true)]
   public class ConsoleLog : ITextLog
   {
      public static ITextLog s_oLog = new ConsoleLog();
      
      private ConsoleLog()
      {
      }

      #region ITextLog Members

      public string[] GetLogLines(int nStart, int nEnd)
      {
         // Nothing written to the console is kept, so no lines are ever returned.
         return new string[0];
      }

      public void UpdateLog(string strLogMessage)
      {
         PrintHeader();
         
         Console.Out.WriteLine(strLogMessage);
         Console.Out.Flush();
      }

      public void UpdateLog(Exception oExc)
      {
         PrintHeader();

         Console.Out.WriteLine("");
         Console.Out.WriteLine(oExc.StackTrace);
         Console.Out.Flush();
      }

      private void PrintHeader()
      {
         Console.Out.Write(Thread.CurrentThread.Name + ":" + DateTime.Now + ":");
      }

      #endregion
   }
}
