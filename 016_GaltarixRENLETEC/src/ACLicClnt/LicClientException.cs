using System;

namespace Galtarix.RENLETEC.ACLicClnt
{
   /// <summary>
   /// An error the licence server answered: Error is the licence server's error number.
   /// </summary>
   [Serializable]
   public class LicClientException : Exception
   {
      private int m_nError;

      public LicClientException(int nError, string strMessage, Exception oInnerException)
         : base(strMessage, oInnerException)
      {
         m_nError = nError;
      }

      public int Error
      {
         get { return m_nError; }
      }
   }
}
