using System;
using System.Runtime.Serialization;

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

      protected LicClientException(SerializationInfo oInfo, StreamingContext oContext)
         : base(oInfo, oContext)
      {
         m_nError = oInfo.GetInt32("m_nError");
      }

      public override void GetObjectData(SerializationInfo oInfo, StreamingContext oContext)
      {
         base.GetObjectData(oInfo, oContext);
         oInfo.AddValue("m_nError", m_nError);
      }

      public int Error
      {
         get { return m_nError; }
      }
   }
}
