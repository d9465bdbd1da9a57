using System;

#region Comments
/// 
/// Contracts between the Ascent Capture Service host and the small Ascent Capture Services it loads.
/// The plug-ins reference this assembly so that the host's "as IAscentCaptureService" succeeds.
/// 
#endregion
namespace Galtarix.ACService
{
    // Logging services the host offers to every small service.
    public interface IServiceUtil
    {
        void WriteCaptureLogEntry(string strSource, int nLine, int nPkg, int nErr1, int nErr2, int nErr3,
                                  string strMsg1, string strMsg2, string strMsg3);
        void WriteEventLogEntryError(string strMessage);
        void WriteEventLogEntryInfo(string strMessage);
        void WriteEventLogEntryWarning(string strMessage);
    }

    // Life cycle of a small service: the host calls Init, then Start; Stop at shutdown.
    public interface IService
    {
        void Init(IServiceUtil oServiceUtil);
        void Start();
        void Stop();
    }

    // What a small service tells the host and the Management Console about itself.
    public interface IServiceInfo
    {
        // return null if nothing to report
        string[] ValidateErrorResources();
        string[] ValidateWarningResources();

        string Protocol { get; }
        string[] Dependencies { get; }
        string DisplayName { get; }
        long HelpID { get; }
        string Key { get; }
        bool RequiredLogonUser { get; }
        RequiredResource[] RequiredResources { get; }
    }

    public interface IAscentCaptureService : IService, IServiceInfo
    {
    }

    public enum AccessTypeEnum
    {
        Write,
        CreateFolderTree
    }

    // A folder a small service needs, with the access it needs to it.
    [Serializable]
    public class RequiredResource
    {
        private string m_strPath;
        private AccessTypeEnum m_eAccessType;

        public RequiredResource(string strPath, AccessTypeEnum eAccessType)
        {
            m_strPath = strPath;
            m_eAccessType = eAccessType;
        }
    }

    // Remote validation contract served at "ACService" (used by the Management Console).
    public interface IValidate
    {
        string[] ValidateErrors();
        string[] ValidateWarnings();
    }
}
