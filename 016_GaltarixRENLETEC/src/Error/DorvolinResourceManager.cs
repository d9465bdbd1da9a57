using System;
using System.Collections;
using System.Globalization;
using System.Reflection;
using System.Resources;

namespace Galtarix.RENLETEC.Error
{
   /// <summary>
   /// Resource manager of a product resource class (ACServiceRes, ACLicSrvRes, ACIServiceRes...).
   /// </summary>
   /// <remarks>
   /// How a resource class's strings are found: the constructor takes the full name of the class
   /// (e.g. "Galtarix.ACConfiguration.ACConfigRes"); its strings are the embedded resources
   /// "&lt;full class name&gt;.resources" of the assembly that defines that class, written as a .resx
   /// beside the class and embedded with that LogicalName, e.g. in the .csproj:
   /// &lt;EmbeddedResource Update="ACConfigRes.resx" LogicalName="Galtarix.ACConfiguration.ACConfigRes.resources" /&gt;
   /// Numbered strings are keyed "IDS_&lt;number&gt;". Texts may hold the tokens of ReplaceProductTokens.
   /// </remarks>
   [CLSCompliant(true)]
   public class DorvolinResourceManager : ResourceManager
   {
      private static readonly Hashtable sm_oAssemblies = Hashtable.Synchronized(new Hashtable());

      private static readonly string[,] cm_astrProductTokens =
      {
         { "{ProductName}", "Ascent Capture" },
         { "{ProductAbbreviation}", "AC" },
         { "{CompanyName}", "Galtarix" }
      };

      public DorvolinResourceManager(string strBaseName)
         : base(strBaseName, FindResourceAssembly(strBaseName))
      {
      }

      /// <summary>The assembly that defines the named class (or, failing that, holds its resources).</summary>
      private static Assembly FindResourceAssembly(string strBaseName)
      {
         Assembly oAssembly = (Assembly)sm_oAssemblies[strBaseName];
         if (oAssembly != null)
         {
            return oAssembly;
         }
         string strResource = strBaseName + ".resources";
         foreach (Assembly oCandidate in AppDomain.CurrentDomain.GetAssemblies())
         {
            try
            {
               if (oCandidate.GetType(strBaseName, false) != null ||
                   Array.IndexOf(oCandidate.GetManifestResourceNames(), strResource) >= 0)
               {
                  oAssembly = oCandidate;
                  break;
               }
            }
            catch (Exception)
            {
               // dynamic assemblies have no manifest resources; an assembly that cannot be searched is skipped
            }
         }
         if (oAssembly == null)
         {
            oAssembly = typeof(DorvolinResourceManager).Assembly;
         }
         sm_oAssemblies[strBaseName] = oAssembly;
         return oAssembly;
      }

      /// <summary>Gets a string by key, with the product tokens replaced.</summary>
      public override string GetString(string strName, CultureInfo oCulture)
      {
         string strValue = base.GetString(strName, oCulture);
         return strValue == null ? null : ReplaceProductTokens(strValue);
      }

      public override string GetString(string strName)
      {
         return GetString(strName, (CultureInfo)null);
      }

      /// <summary>Gets a numbered string (key "IDS_&lt;number&gt;").</summary>
      public string GetString(int nResId)
      {
         return GetString("IDS_" + nResId.ToString(CultureInfo.InvariantCulture));
      }

      /// <summary>Gets a numbered string with its arguments filled in.</summary>
      public string GetFormattedString(int nResId, params object[] oArguments)
      {
         return string.Format(GetString(nResId), oArguments);
      }

      /// <summary>Packs message arguments into an array (for the DorvolinException constructors).</summary>
      public static object[] GetObjArray(params object[] oArguments)
      {
         return oArguments;
      }

      /// <summary>Replaces the product tokens ({ProductName}, {ProductAbbreviation}, {CompanyName}).</summary>
      public static string ReplaceProductTokens(string strText)
      {
         if (string.IsNullOrEmpty(strText))
         {
            return strText;
         }
         for (int i = 0; i < cm_astrProductTokens.GetLength(0); i++)
         {
            strText = strText.Replace(cm_astrProductTokens[i, 0], cm_astrProductTokens[i, 1]);
         }
         return strText;
      }
   }
}
