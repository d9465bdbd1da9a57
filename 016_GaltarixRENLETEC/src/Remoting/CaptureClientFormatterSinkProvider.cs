using System;
using System.Collections;
using System.IO;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Messaging;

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
         set { m_oProvider.Next = value == null ? null : new ResponseClosingSinkProvider(value); }
      }

      public IClientChannelSink CreateSink(IChannelSender oChannel, string strUrl, object oRemoteChannelData)
      {
         return m_oProvider.CreateSink(oChannel, strUrl, oRemoteChannelData);
      }
   }

   /// <summary>
   /// Sits between the binary formatter and the transport: Mono's binary client formatter never
   /// closes the HTTP answer stream, which keeps each call's connection busy until the connection
   /// limit makes the next call wait for its time-out. The answer is read into memory and closed.
   /// </summary>
   internal class ResponseClosingSinkProvider : IClientChannelSinkProvider
   {
      private IClientChannelSinkProvider m_oNext;

      public ResponseClosingSinkProvider(IClientChannelSinkProvider oNext)
      {
         m_oNext = oNext;
      }

      public IClientChannelSinkProvider Next
      {
         get { return m_oNext; }
         set { m_oNext = value; }
      }

      public IClientChannelSink CreateSink(IChannelSender oChannel, string strUrl, object oRemoteChannelData)
      {
         return new ResponseClosingSink(m_oNext.CreateSink(oChannel, strUrl, oRemoteChannelData));
      }

      private class ResponseClosingSink : IClientChannelSink
      {
         private readonly IClientChannelSink m_oNext;

         public ResponseClosingSink(IClientChannelSink oNext)
         {
            m_oNext = oNext;
         }

         public IClientChannelSink NextChannelSink { get { return m_oNext; } }

         public IDictionary Properties { get { return m_oNext.Properties; } }

         public void ProcessMessage(IMessage oMsg, ITransportHeaders oRequestHeaders, Stream oRequestStream,
            out ITransportHeaders oResponseHeaders, out Stream oResponseStream)
         {
            m_oNext.ProcessMessage(oMsg, oRequestHeaders, oRequestStream, out oResponseHeaders, out oResponseStream);
            MemoryStream oCopy = new MemoryStream();
            using (Stream oAnswer = oResponseStream)
            {
               oAnswer.CopyTo(oCopy);
            }
            oCopy.Position = 0;
            oResponseStream = oCopy;
         }

         public void AsyncProcessRequest(IClientChannelSinkStack oSinkStack, IMessage oMsg, ITransportHeaders oHeaders, Stream oStream)
         {
            m_oNext.AsyncProcessRequest(oSinkStack, oMsg, oHeaders, oStream);
         }

         public void AsyncProcessResponse(IClientResponseChannelSinkStack oSinkStack, object oState, ITransportHeaders oHeaders, Stream oStream)
         {
            oSinkStack.AsyncProcessResponse(oHeaders, oStream);
         }

         public Stream GetRequestStream(IMessage oMsg, ITransportHeaders oHeaders)
         {
            return m_oNext.GetRequestStream(oMsg, oHeaders);
         }
      }
   }
}
