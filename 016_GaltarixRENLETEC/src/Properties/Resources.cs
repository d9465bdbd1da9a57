namespace ACLog.Properties
{
   using System.Resources;

   /// <summary>Strongly typed access to this library's own strings (Properties/Resources.resx).</summary>
   internal class Resources
   {
      private static ResourceManager sm_oResourceManager;

      internal static ResourceManager ResourceManager
      {
         get
         {
            if (sm_oResourceManager == null)
            {
               sm_oResourceManager = new ResourceManager("ACLog.Properties.Resources", typeof(Resources).Assembly);
            }
            return sm_oResourceManager;
         }
      }

      /// <summary>"Session": the session part of a station ID</summary>
      internal static string Session
      {
         get { return ResourceManager.GetString("Session"); }
      }

      /// <summary>"Instance": the instance part of a station ID</summary>
      internal static string InstanceId
      {
         get { return ResourceManager.GetString("InstanceId"); }
      }
   }
}
