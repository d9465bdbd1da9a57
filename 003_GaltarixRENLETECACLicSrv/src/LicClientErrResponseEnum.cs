/*
 * Five members, numbered 0 to 4 in declaration order because none is given a value.
 */
using Galtarix.RENLETEC.Log;
namespace Galtarix.RENLETEC.ACLicSrv
{
  public enum LicClientErrResponseEnum
  {
    Retry,
    Reconnect,
    RetryNextServer,
    ThrowIfNoAvailableServers,
    Throw
  };
}
