/*
 * Defines verbosity levels valued as powers of two (1, 2, 4) and a log interface for messages,
 * optionally with a level, and exceptions.
 */
using System;

namespace Galtarix.RENLETEC.Log
{
   [CLSCompliant(true)]
   public enum VerbosityENUM
   {
      Required = 1,
      Retries = 2,
      Timeout = 4
   }

   [CLSCompliant(true)]
   public interface IServerLog
   {
      void LogString(string strLogMessage);
      void LogString(string strLogMessage, VerbosityENUM eVerbosityLevel);
      void LogException(Exception oExc);
   }
}
