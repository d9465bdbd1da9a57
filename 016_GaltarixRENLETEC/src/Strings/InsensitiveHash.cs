using System;
using System.Collections;

namespace Galtarix.RENLETEC.Strings
{
   /// <summary>A thread-safe hash table whose string keys ignore case.</summary>
   [CLSCompliant(true)]
   public class InsensitiveHash
   {
      private readonly Hashtable m_oHash = Hashtable.Synchronized(new Hashtable(StringComparer.OrdinalIgnoreCase));

      /// <summary>The value of a key, or null</summary>
      public object Get(string strKey)
      {
         return m_oHash[strKey];
      }

      /// <summary>Adds or replaces the value of a key</summary>
      public void Put(string strKey, object oValue)
      {
         m_oHash[strKey] = oValue;
      }
   }
}
