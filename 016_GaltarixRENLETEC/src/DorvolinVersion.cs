using System;

namespace Galtarix.RENLETEC
{
   /// <summary>
   /// A product version given as text ("7.5", "10.0.1.26"...): Major and Minor are its first
   /// two numbers; missing or unreadable parts are 0.
   /// </summary>
   [Serializable, CLSCompliant(true)]
   public class DorvolinVersion
   {
      private readonly int[] m_anParts = new int[2];

      public DorvolinVersion(string strVersion)
      {
         string[] astrParts = (strVersion ?? "").Split('.');
         for (int i = 0; i < astrParts.Length && i < m_anParts.Length; i++)
         {
            int.TryParse(astrParts[i].Trim(), out m_anParts[i]);
         }
      }

      public int Major { get { return m_anParts[0]; } }
      public int Minor { get { return m_anParts[1]; } }
   }
}
