using System;
using System.Collections;
using System.Runtime.Remoting.Channels;

namespace Galtarix.RENLETEC.Remoting
{
   /// <summary>
   /// Client formatter sink provider of the product's channels: messages go in binary form
   /// (the server side accepts binary and SOAP), with full deserialization of the answers so
   /// that the product's exceptions and data objects come back whole.
   /// </summary>
   [CLSCompliant(true)]
   public class CaptureClientFormatterSinkProvider : IClientFormatterSinkProvider
   {
      private readonly BinaryClientFormatterSinkProvider m_oProvider;

      public CaptureClientFormatterSinkProvider()
      {
         Hashtable oProperties = new Hashtable();
         oProperties["typeFilterLevel"] = "Full";
         m_oProvider = new BinaryClientFormatterSinkProvider(oProperties, null);
      }

      public IClientChannelSinkProvider Next
      {
         get { return m_oProvider.Next; }
         set { m_oProvider.Next = value; }
      }

      public IClientChannelSink CreateSink(IChannelSender oChannel, string strUrl, object oRemoteChannelData)
      {
         return m_oProvider.CreateSink(oChannel, strUrl, oRemoteChannelData);
      }
   }
}
