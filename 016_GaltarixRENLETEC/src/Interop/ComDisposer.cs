using System;
using System.Runtime.InteropServices;

namespace Galtarix.RENLETEC.Interop
{
   /// <summary>
   /// Releases a COM object at the end of a using block. Only a COM object is released;
   /// anything else (a managed object, null) is left as it is.
   /// </summary>
   [CLSCompliant(true)]
   public sealed class ComDisposer : IDisposable
   {
      private object m_oComObject;

      public ComDisposer(object oComObject)
      {
         m_oComObject = oComObject;
      }

      public void Dispose()
      {
         if (m_oComObject != null && Marshal.IsComObject(m_oComObject))
         {
            Marshal.ReleaseComObject(m_oComObject);
         }
         m_oComObject = null;
      }
   }
}
