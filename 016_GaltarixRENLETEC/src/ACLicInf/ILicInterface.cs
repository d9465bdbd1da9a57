using System;

namespace ACLicInf
{
   /// <summary>
   /// Remote contract of the licence server, published as "LicInterface" on the service host's channel.
   /// A call returns null on success, or the serialized exception that the client rethrows.
   /// </summary>
   public interface ILicInterface
   {
      /// <summary>Opens a connection for the session key "machine:session:instance[:Merge[:cluster[:user]]]".</summary>
      byte[] GetLicSrvKey(string strHost, string strName, ref long lLicServerKey, ref Guid oBootGuid);

      /// <summary>Runs an operation on the connection lLicServerKey opened during boot oBootGuid.</summary>
      byte[] Execute(long lLicServerKey, Guid oBootGuid, LicOperationEnum eOperation, object[] oArgArray, ref object oReturn,
         ref object[] oRefArgArray);

      /// <summary>The boot GUID of the running licence server.</summary>
      Guid Ping();
   }
}
