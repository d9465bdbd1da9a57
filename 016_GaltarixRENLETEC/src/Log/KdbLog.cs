using System;
using System.Diagnostics;
using System.Reflection;

namespace Galtarix.RENLETEC.Log
{
   /// <summary>
   /// Debug trace of one function call: created at the start of a function in a using block,
   /// it writes the entry, the variables and messages logged, the return value and the exit
   /// through System.Diagnostics.Trace (so only where a trace listener is configured),
   /// indented by call depth.
   /// </summary>
   [CLSCompliant(true)]
   public sealed class KdbLog : IDisposable
   {
      [ThreadStatic]
      private static int st_nDepth;

      private readonly string m_strFunction;
      private object m_oReturn;
      private bool m_bHasReturn;
      private bool m_bDisposed;

      public KdbLog()
      {
         MethodBase oMethod = new StackFrame(1, false).GetMethod();
         m_strFunction = oMethod == null ? "?" : oMethod.DeclaringType == null ? oMethod.Name : oMethod.DeclaringType.Name + "." + oMethod.Name;
         Write("> " + m_strFunction);
         st_nDepth++;
      }

      /// <summary>The function's return value, written at exit</summary>
      public object Return
      {
         set
         {
            m_oReturn = value;
            m_bHasReturn = true;
         }
      }

      public void Log(string strMessage)
      {
         Write(strMessage);
      }

      public void Log(Exception oException)
      {
         Write(oException == null ? "" : oException.GetType().Name + ": " + oException.Message + Environment.NewLine + oException.StackTrace);
      }

      public void LogVariable(string strName, object oValue)
      {
         Write(strName + " = " + (oValue == null ? "null" : oValue.ToString()));
      }

      /// <summary>Writes the message when the condition does not hold</summary>
      public void Assert(bool bCondition, string strMessage)
      {
         if (!bCondition)
         {
            Write("ASSERT: " + strMessage);
         }
      }

      public void Dispose()
      {
         if (m_bDisposed)
         {
            return;
         }
         m_bDisposed = true;
         st_nDepth--;
         Write("< " + m_strFunction + (m_bHasReturn ? " returns " + (m_oReturn == null ? "null" : m_oReturn.ToString()) : ""));
      }

      private static void Write(string strText)
      {
         if (Trace.Listeners.Count == 0)
         {
            return;
         }
         Trace.WriteLine(new string(' ', Math.Max(0, st_nDepth) * 2) + strText, "KdbLog");
      }
   }
}
