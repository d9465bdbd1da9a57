/*
 * Resource manager whose resources are identified by this class's own full type name.
 */
using Galtarix.RENLETEC.Error;

namespace Galtarix.RENLETEC.ACLicSrv
{
  public class ACLicSrvRes : DorvolinResourceManager
  {
    public ACLicSrvRes() : base(typeof(ACLicSrvRes).FullName) {}
  }
}
