#region Comments
/// 
/// Win32 service states reported through SetServiceStatus.
/// 
#endregion
namespace CaptureService
{
    public enum ServiceState
    {
        SERVICE_STOPPED = 1,
        SERVICE_START_PENDING = 2,
        SERVICE_RUNNING = 4
    }
}
