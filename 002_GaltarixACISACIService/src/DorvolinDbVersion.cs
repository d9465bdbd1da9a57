/*
 * Turns a dotted version string into a service pack value taken from its fourth field.
 */
using System;
using Galtarix.IKdoLib;

namespace Galtarix.ACIS.ACIService
{
  internal static class DorvolinDbVersion
  {
    public static bool Parse(string strDorvolinVersion, out DorvolinServicePackNum eDorvolinServicePackNum)
    {
      eDorvolinServicePackNum = DorvolinServicePackNum.DorvolinNoVersion;
      int ServicePackNum = -1;
      if (!string.IsNullOrEmpty(strDorvolinVersion))
      {
        // Parse value
        var vals = strDorvolinVersion.Split(".".ToCharArray());
        if (vals.Length >= 4 &&
            vals.Length < 6
          )
        {
          if (Int32.TryParse(vals[3], out ServicePackNum))
          {
            eDorvolinServicePackNum = (DorvolinServicePackNum)ServicePackNum;
          }
        }
        // True means only that the input was non-empty.
        return true;
      }
      return false;
    }
  }
}
