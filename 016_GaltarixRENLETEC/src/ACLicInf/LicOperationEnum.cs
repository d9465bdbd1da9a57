namespace ACLicInf
{
   /// <summary>
   /// Operations of ILicInterface.Execute, with their arguments.
   /// </summary>
   public enum LicOperationEnum
   {
      /// <summary>oReturn = string[] of the hosts that hold licences</summary>
      EnumLicServers,
      /// <summary>releases the connection and every licence it holds</summary>
      Disconnect,
      /// <summary>oArgArray = { int licence id }, oRefArgArray = { int challenge }</summary>
      RequestFeatureLicense,
      /// <summary>oArgArray = { int licence id }</summary>
      ReleaseFeatureLicense,
      /// <summary>oArgArray = { int licence id, int count }, oRefArgArray = { int challenge }</summary>
      RequestClusteredFeatureLicenses
   }
}
