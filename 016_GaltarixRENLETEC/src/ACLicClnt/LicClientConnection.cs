using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;

using ACLicInf;
using Galtarix.RENLETEC.Configuration;
using Galtarix.RENLETEC.Error;
using Microsoft.Win32;

namespace Galtarix.RENLETEC.ACLicClnt
{
   /// <summary>
   /// A client connection to the licence server ("LicInterface" on the service host of the server named by
   /// the settings: HKLM ServerName of Ascent Capture, this machine when empty; HttpPort of the
   /// Ascent Capture Service key, 2424 by default).
   /// </summary>
   public class LicClientConnection
   {
      const string cm_strServiceRegKey = @"Software\Galtarix Image Products\Ascent Capture Service";
      const string cm_strServerName = "ServerName";
      const string cm_strHttpPort = "HttpPort";
      const string cm_strLicInterfaceUri = "LicInterface";

      private ILicInterface m_oLicInterface;
      private long m_lLicServerKey;
      private Guid m_oBootGuid = Guid.Empty;

      /// <summary>Connects to the licence server and gets a licence server key for this session.</summary>
      public void InitWithName(string strName)
      {
         ILicInterface oLicInterface = (ILicInterface)Activator.GetObject(typeof(ILicInterface), GetServerUrl());
         long lLicServerKey = 0;
         Guid oBootGuid = Guid.Empty;
         ThrowIfError(oLicInterface.GetLicSrvKey(GetHostKey(), strName, ref lLicServerKey, ref oBootGuid));

         m_oLicInterface = oLicInterface;
         m_lLicServerKey = lLicServerKey;
         m_oBootGuid = oBootGuid;
      }

      /// <summary>Fails when the licence server is gone or has restarted since InitWithName.</summary>
      public void Ping()
      {
         CheckConnected();
         if (m_oLicInterface.Ping() != m_oBootGuid)
         {
            // The key belongs to the server's former run: release it; the server answers why it is gone.
            object oReturn = null;
            object[] oRefArgArray = null;
            ThrowIfError(m_oLicInterface.Execute(m_lLicServerKey, m_oBootGuid, LicOperationEnum.Disconnect, null, ref oReturn, ref oRefArgArray));
         }
      }

      /// <summary>Runs an operation on this connection and returns its result.</summary>
      public object Execute(LicOperationEnum eOperation, object[] oArgArray, ref object[] oRefArgArray)
      {
         CheckConnected();
         object oReturn = null;
         ThrowIfError(m_oLicInterface.Execute(m_lLicServerKey, m_oBootGuid, eOperation, oArgArray, ref oReturn, ref oRefArgArray));
         return oReturn;
      }

      /// <summary>Disconnects from the licence server, releasing what this connection holds.</summary>
      public void ClientDispose()
      {
         if (m_oLicInterface == null)
         {
            return;
         }
         try
         {
            object[] oRefArgArray = null;
            Execute(LicOperationEnum.Disconnect, null, ref oRefArgArray);
         }
         catch (Exception)
         {
            // the server is gone or has already released the key
         }
         finally
         {
            m_oLicInterface = null;
         }
      }

      private void CheckConnected()
      {
         if (m_oLicInterface == null)
         {
            throw new InvalidOperationException("LicClientConnection.InitWithName must be called first");
         }
      }

      // "machine:session:instance", the session key the licence server counts connections by
      private static string GetHostKey()
      {
         return string.Format("{0}:{1}:{2}", Dns.GetHostName(), Process.GetCurrentProcess().SessionId, AscentInfo.InstanceID);
      }

      private static string GetServerUrl()
      {
         string strServer = AscentInfo.GetRegistrySetting(cm_strServerName);
         if (strServer.Length == 0)
         {
            strServer = "localhost";
         }
         string strPort = "2424";
         using (RegistryKey oServiceKey = Registry.LocalMachine.OpenSubKey(cm_strServiceRegKey))
         {
            if (oServiceKey != null)
            {
               strPort = oServiceKey.GetValue(cm_strHttpPort, strPort).ToString();
            }
         }
         return string.Format("http://{0}:{1}/{2}", strServer, strPort, cm_strLicInterfaceUri);
      }

      // The licence server answers null, or the exception it met serialized with the binary formatter.
      private static void ThrowIfError(byte[] abError)
      {
         if (abError == null)
         {
            return;
         }
         Exception oException;
         try
         {
            using (MemoryStream oStream = new MemoryStream(abError))
            {
               oException = (Exception)new BinaryFormatter().Deserialize(oStream);
            }
         }
         catch (SerializationException oSerializationException)
         {
            throw new LicClientException(0, oSerializationException.Message, oSerializationException);
         }
         DorvolinException oDorvolinException = oException as DorvolinException;
         throw new LicClientException(oDorvolinException != null ? oDorvolinException.Error : 0, oException.Message, oException);
      }
   }
}
