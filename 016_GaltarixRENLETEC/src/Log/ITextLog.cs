/*
 * Log interface for writing messages or exceptions and reading back a line range.
 */
using System;

namespace Galtarix.RENLETEC.Log
{
   [CLSCompliant(true)]
   public interface ITextLog
   {
      string[] GetLogLines(int nStart, int nEnd);
      void UpdateLog(string strMessage);
      void UpdateLog(Exception oExc);
   }
}
