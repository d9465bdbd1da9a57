#region

using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Net;
using System.Runtime.InteropServices.ComTypes;
using System.Threading;
using ACLicInf;
using Galtarix.ACLicDefsLib;
using Galtarix.ACLicImpLib;
using Galtarix.ACService;
using Galtarix.RENLETEC.Configuration;
using Galtarix.RENLETEC.Log;
using Galtarix.RENLETEC.Threading;

#endregion

namespace Galtarix.RENLETEC.ACLicSrv
{
    public class LicInterface : MarshalByRefObject, ILicInterface
    {
        private CLicInterfaceImpClass m_oImp;
        private LicBackgroundFlusher m_oFlusher;
        private Guid m_oBootGuid;
        private long m_lLicConnHashKey;
        private LicBackgroundConnectionCleanup m_oLicConnCleanup;
        private IServiceUtil m_oServiceUtil;
        private LicBackgroundStatusReporter m_oLicStatusReporter;
        
        protected Hashtable m_oHostHash = new Hashtable(101);
        private Hashtable m_oLicConnHash = Hashtable.Synchronized(new Hashtable(89));
        private readonly int cm_nMaxSessions = 2;
        
        internal LicInterface()
        {
            try
            {
                m_oImp = new CLicInterfaceImpClass();
            }
            catch (Exception oException)
            {
                LicSrvException.WrapLicSrvException(this, oException, m_oImp, Galtarix.ACLicDefsLib.ACLicImpErrEnumTag.kernelOaClassRegistration);
            }
        }
        
        internal void Init(IServiceUtil oServiceUtil)
        {
            m_oServiceUtil = oServiceUtil;
            m_lLicConnHashKey = 0;
            m_oBootGuid = Guid.NewGuid();
            try
            {
                m_oImp.Init();
            }
            catch (Exception oException)
            {
                LicSrvException.ThrowLicSrvException(this, oException, m_oImp);
            }
            finally
            {
                m_oFlusher = new LicBackgroundFlusher(m_oImp, TimeSpan.FromMinutes(5));
                m_oLicConnCleanup = new LicBackgroundConnectionCleanup(this, TimeSpan.FromMinutes(2));
                m_oLicStatusReporter = new LicBackgroundStatusReporter(m_oImp, this, TimeSpan.FromMinutes(5));
            }
        }
        
        internal void Shutdown()
        {
            if (m_oFlusher != null)
            {
                m_oFlusher.OnStop();
                m_oFlusher = null;
            }
            if (m_oLicConnCleanup != null)
            {
                m_oLicConnCleanup.OnStop();
                m_oLicConnCleanup = null;
            }
            if (m_oLicStatusReporter != null)
            {
                m_oLicStatusReporter.OnStop();
            }
            m_oImp.Dispose();
        }
        
        /// <summary>
        /// On remoted objects, the default lease for the object is 5 minutes. We need to have the remoted object
        /// live infinitely longer, as the licensing software uses new keys when displaying the form (i.e. server keys)
        /// and doesn't known when to end the session to it breaks badly. This override provides an infinite time lease
        /// on this remote object.
        /// </summary>
        public override object InitializeLifetimeService()
        {
            return null;
        }
        
        #region License host classes
        
        internal LicHost GetLicHost(LicSession oSession)
        {
            LicHost oLicHost = null;
            
            lock (m_oLicConnHash.SyncRoot)
            {
                if (m_oHostHash.Contains(oSession.ToString()) == false)
                {
                    oLicHost = CreateOrShareLicHost(oSession);
                    m_oHostHash.Add(oSession.ToString(), oLicHost);
                }
                else
                {
                    oLicHost = (LicHost)m_oHostHash[oSession.ToString()];
                }
            }
            
            return oLicHost;
        }
        
        /// <summary>
        /// Creates a new LicHost instance if it is only necessary. For instance, if a particular
        /// LicSession shares the current resources of another LicSession, the LicSession is then
        /// merged with its sibling using its parent's resources.
        ///
        /// In any case, this method locates or creates a new LicHost resource and returns the newly found
        /// connection.
        /// </summary>
        private LicHost CreateOrShareLicHost(LicSession oSession)
        {
            var bNonClusteredUser = ((oSession.InstanceID == 0) && string.IsNullOrEmpty(oSession.ClusterID) && string.IsNullOrEmpty(oSession.User));
            var bShareSibling = (oSession.IsMerge && bNonClusteredUser);
            LicHost oLicHost = null;
            
            string strRootSession = "";
            string strChildSession = "";
            var bFoundRootSession = false;
            var bFoundChildSession = false;
            int nSessionCount = 0;
            
            if (bNonClusteredUser)
            {
                // find existing sessions
                foreach (var key in m_oHostHash.Keys)
                {
                    var strKey = (string)key;
                    var oExistingSession = new LicSession(strKey);
                    
                    if ((string.IsNullOrEmpty(oExistingSession.ClusterID) &&
                            string.IsNullOrEmpty(oExistingSession.User)) &&
                        string.Compare(oSession.MachineName, oExistingSession.MachineName, StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        // session runs on same machine
                        nSessionCount++;
                        
                        if (oSession.IsMerge)
                        {
                            // merged sessions can have one or two resource sets:
                            // 1. a session 0 (regardless if it is merge or for the embedded client)
                            // 2. a merged child session
                            
                            if ((oExistingSession.SessionID == 0) && !bFoundRootSession)
                            {
                                bFoundRootSession = true;
                                strRootSession = strKey;
                            }
                            else if ((oExistingSession.SessionID != 0) && !bFoundChildSession)
                            {
                                strChildSession = strKey;
                                bFoundChildSession = true;
                            }
                        }
                    }
                }
            }
            
            // if we can share with a sibling...
            if (bShareSibling)
            {
                if (bFoundRootSession)
                {
                    // did we find a child session or the root session?
                    if (bFoundChildSession)
                    {
                        // the child session does not count towards max session count
                        nSessionCount--;
                    }
                    
                    // share with which session?
                    if (oSession.SessionID != 0 && !bFoundChildSession)
                    {
                        // for child, make sure there is no pre-existing child session
                        oLicHost = (LicHost)m_oHostHash[strRootSession];
                    }
                }
            }
            
            // if we can share with a sibling
            if (bShareSibling && oSession.SessionID == 0)
            {
                if (bFoundChildSession)
                {
                    // we're the root and we found a child
                    // we own the license resources!
                    oLicHost = (LicHost)m_oHostHash[strChildSession];
                }
            }
            
            if (oLicHost == null)
            {
                if (bNonClusteredUser)
                {
                    // check to see if we've exceeded max sessions
                    CheckLicenseIfExceededMaxSessions(nSessionCount);
                }
                
                // We did not find some thing to share with, create a brand new host...
                oLicHost = new LicHost(m_oImp, oSession.ToString());
                
                if (bShareSibling && oSession.SessionID != 0 && !bFoundRootSession && !bFoundChildSession)
                {
                    // Ensure that the next session we add knows to look for a root session with session ID = 0.
                    string strRootEquivalent = $"{oSession.MachineName}:0:0:Merge";
                    m_oHostHash.Add(strRootEquivalent, oLicHost);
                }
            }
            
            return oLicHost;
        }
        
        internal void CheckLicenseIfExceededMaxSessions(int nSessionCount)
        {
            if (ExceededMaxSessions(nSessionCount))
            {
                CheckEnterpriseOrStandardUpgradeLicense();
            }
        }
        
        protected virtual void CheckEnterpriseOrStandardUpgradeLicense()
        {
            if (!CheckLicense(ACLicTypeEnumTag.kalksUnlimitedMultiUser) &&
                !CheckLicense(ACLicTypeEnumTag.kalksUnlimitedMultiUserUpgradeDleNet))
            {
                throw new LicSrvException(this, ACLicImpErrEnumTag.kernelMaxSessionsExceeded, LicClientErrResponseEnum.ThrowIfNoAvailableServers);
            }
        }
        
        protected bool ExceededMaxSessions(int nSessionCount)
        {
            bool bExceeded = (nSessionCount + 1) > cm_nMaxSessions;
            return bExceeded;
        }

        private bool CheckLicense(ACLicTypeEnumTag eLicense)
        {
            try
            {
                var nChallenge = 0;
                m_oImp.CheckFeatureLicense((int)eLicense, ref nChallenge);
                
                // License is good!
                return true;
            }
            catch (Exception ex)
            {
                var oLicSrvException = LicSrvException.TranslateToLicSrvException(this, ex, m_oImp);
                switch (oLicSrvException.Error)
                {
                    case (int)ACLicImpErrEnumTag.kernelNoLicenseFound:
                    case (int)ACLicImpErrEnumTag.kernelFeatureNotActivated:
                        return false;
                    default:
                        throw;
                }
            }
        }
        #endregion
        
        internal void LicConnectionCleanup()
        {
            lock (m_oLicConnHash.SyncRoot)
            {
                RemoveDeadConnections();
            }
        }
        
        private void RemoveDeadConnections()
        {
            var oRemovedConnections = new ArrayList();
            var strRemovedConnections = string.Empty;

            foreach (DictionaryEntry de in m_oLicConnHash)
            {
                var oConnection = (LicConnection)de.Value;
                if (oConnection.Disposed)
                {
                    // simply remove it from the collection
                    oRemovedConnections.Add(de.Key);
                }
                else
                {
                    if ((DateTime.Now - oConnection.GetLastUsage()).TotalMinutes > 20)
                    {
                        // log the connection
                        strRemovedConnections += oConnection + Environment.NewLine;
                        oRemovedConnections.Add(de.Key);

                        var oSession = oConnection.Session;
                        oConnection.Dispose();

                        // clean up any unused LicHost instances
                        ClearUnusedHosts(oSession);
                    }
                }
            }

            if (strRemovedConnections.Length > 0)
            {
                var strMessage =
                    "Les connexions suivantes n’ont pas été libérées correctement\u00A0: " + Environment.NewLine +
                    strRemovedConnections;
                var oLogger = new CaptureLog();
                oLogger.LogError("[ACLicSrv] LicInterface.RemoveDeadConnections()", 0, 0, 0, 0, 0,
                    strMessage, "", "");
            }

            foreach (var key in oRemovedConnections)
            {
                m_oLicConnHash.Remove(key);
            }
            
            DebugConnections();
        }

        internal void LicLogConnections()
        {
            lock (m_oLicConnHash.SyncRoot)
            {
                LicLog.Logger.UpdateLog("License Connections: " + m_oLicConnHash.Count);
                foreach (DictionaryEntry de in m_oLicConnHash)
                {
                    var oConnection = (LicConnection)de.Value;
                    LicLog.Logger.UpdateLog("\t" + oConnection);
                }
            }
        }

        private void DebugConnections()
        {

        }

        
        #region License Client Interface
        
        public byte[] GetLicSrvKey(String strHost, String strName, ref long lLicServerKey, ref Guid oBootGuid)
        {
            try
            {
                oBootGuid = m_oBootGuid;
                var oSession = new LicSession(strHost);
                
                
                /*
                * 
                * On a standalone installation, contexts may only be shared with clients running
                * on the same machine as the License Server.
                * 
                * Jump out of the code now if we're standalone and the client is on another machine.
                * 
                */
                if (AscentInfo.IsStandalone())
                {
                    // Note that the machine name could be an IP address or a machine name. If it is machine name, then
                    // the client is nearby if the client's machine name matches the server's machine name.
                    if (string.Compare(oSession.MachineName, Dns.GetHostName(), StringComparison.OrdinalIgnoreCase) != 0)
                    {
                        throw new LicSrvException(this, ACLicImpErrEnumTag.LicServerRemoteContextsPolicyStopsThis,
                            LicClientErrResponseEnum.ThrowIfNoAvailableServers);
                    }
                }
                
                var oLicHost = GetLicHost(oSession);
                var oLicConnection = new LicConnection(m_oImp, oLicHost, oSession, strName);
                
                lock (m_oLicConnHash.SyncRoot)
                {
                    if (0 == m_lLicConnHashKey)
                    {
                        // Because we don't have a key, log the failure.
                        var oLicSrvException = new LicSrvException(this, ACLicImpErrEnumTag.kernelNoLicenseKeys,
                            LicClientErrResponseEnum.Retry);
                        
                        // the log may not work here.
                        m_oServiceUtil.WriteCaptureLogEntry(oLicSrvException.Source, 0, 0, oLicSrvException.Error, 0, 0,
                            oLicSrvException.Message, "", "");
                        
                        // the event log won't effect the process.
                        m_oServiceUtil.WriteEventLogEntryInfo(oLicSrvException.Message);
                    }

                    // add the connection to a connection collection
                    m_oLicConnHash.Add(m_lLicConnHashKey, oLicConnection);
                    m_lLicConnHashKey++;
                    lLicServerKey = m_lLicConnHashKey - 1;
                }
                
                return null;
            }
            catch (Exception oException)
            {
                return LicConnection.SerializeObject(LicSrvException.TranslateToLicSrvException(this, oException, m_oImp));
            }
        }

        
        public byte[] Execute(long lLicServerKey, Guid oBootGuid, LicOperationEnum eOperation, Object[] oArgArray, ref Object oReturn,
            ref Object[] oRefArgArray)
        {
            // Confirm the server has not changed since the connection was made.
            if (oBootGuid.CompareTo(m_oBootGuid) == 0)
            {
                if (eOperation == LicOperationEnum.EnumLicServers)
                {
                    try
                    {
                        oReturn = GetLicHosts();
                        return null;
                    }
                    catch (Exception oException)
                    {
                        return LicConnection.SerializeObject(oException);
                    }
                }
                
                var oLicConnection = (LicConnection)m_oLicConnHash[lLicServerKey];
                if (oLicConnection != null)
                {
                    var nReturnBuf = oLicConnection.Execute(eOperation, oArgArray, ref oReturn, ref oRefArgArray);
                    
                    // after disconnect, check to see if we need to cleanup some unused license connections.
                    if (eOperation == LicOperationEnum.Disconnect)
                    {
                        // remove hosts no longer used by any connection
                        ClearUnusedHosts(oLicConnection.Session);
                        
                        DebugConnections();
                    }

                    return nReturnBuf;
                }
            }
            var oLic = new LicSrvException(this, ACLicImpErrEnumTag.kernelLicenseKeyHasBeenReleased,
                LicClientErrResponseEnum.Reconnect);
            return LicConnection.SerializeObject(oLic);
        }

        private void ClearUnusedHosts(LicSession oSession)
        {
            lock (m_oLicConnHash.SyncRoot)
            {
                // clean up the connection pool
                var bFound = false;
                foreach (DictionaryEntry de in m_oLicConnHash)
                {
                    var oConnection = (LicConnection)de.Value;
                    if ((oConnection.Disposed == false) &&
                        (oConnection.Session.ToString().Equals(oSession.ToString(), StringComparison.OrdinalIgnoreCase)))
                    {
                        bFound = true;
                        break;
                    }
                }
                var oHost = (LicHost)m_oHostHash[oSession.ToString()];
                if (!bFound && m_oHostHash.ContainsKey(oSession.ToString()))
                {
                    m_oHostHash.Remove(oSession.ToString());

                    DebugConnections();
                }
            }
        }

        
        public Guid Ping()
        {
            return m_oBootGuid;
        }
        
        
        private string[] GetLicHosts()
        {
            try
            {
                var oHostNames = new StringCollection();
                
                lock (m_oLicConnHash.SyncRoot)
                {
                    foreach (DictionaryEntry oEntry in m_oLicConnHash)
                    {
                        var oConn = (LicConnection)oEntry.Value;
                        if((oConn.Disposed == false) && (oConn.GetFeatureCountCurrent() > 0))
                        {
                            var strName = oConn.GetHostName();
                            if(!oHostNames.Contains(strName))
                            {
                                oHostNames.Add(strName);
                            }
                        }
                    }
                }

                // get remote client host names
                var nRemoteClientCount = m_oImp.GetRemoteClientCount();
                for(var i = 0; i < nRemoteClientCount; i ++)
                {
                    string strHostKey = "";
                    string strHostName = "";
                    string strReserved = "";
                    int nLicenseId = 0;
                    int nVolume = 0;
                    
                    m_oImp.GetRemoteClientInfo(i, ref strHostKey, ref strHostName, ref strReserved);
                    var nFeatureCount = m_oImp.GetRemoteClientFeatureCount(strHostKey, strReserved);
                    for(var j = 0; j < nFeatureCount; j ++)
                    {
                        m_oImp.GetRemoteClientFeature(strHostKey, strReserved, j, ref nLicenseId, ref nVolume);
                        while (nVolume-- > 0)
                        {
                            // NOT: Even if HostKey is different, we might need to add HostName multiple times as there
                            // can be multiple instances of same LicSession.
                            oHostNames.Add(strHostName);
                        }
                    }
                }
                var astrHostNames = new string[oHostNames.Count];
                oHostNames.CopyTo(astrHostNames, 0);
                
                return astrHostNames;
            }
            catch (Exception oException)
            {
                LicSrvException.ThrowLicSrvException(this, oException, m_oImp);
            }
            return null;
        }
        #endregion
    }
    
    public class LicHost
    {
        private CLicInterfaceImpClass m_oImp;
        private String m_strHostName;
        private Hashtable m_oUsedFeatureHash = new Hashtable(53);
        private Dictionary<int, int> m_oClusteredFeatureUsage = new Dictionary<int, int>();
        private int m_nClusteredNodeCount;
        private Hashtable m_oEquivalencyInfoHash = new Hashtable(11);
        
        internal LicHost(CLicInterfaceImpClass oImp, string strHostName)
        {
            m_oImp = oImp;
            m_strHostName = strHostName;
        }
        
        public override string ToString()
        {
            return m_strHostName;
        }
        
        public void RequestFeatureLicense(int nLicenseID, ref int nChallenge)
        {
            /*
             * Find the equivalent license ID, if it does not exist, this feature is
             * not equivalent to any other existing features.
             */
            var nEquivalentID = m_oImp.GetLicenseEquivalencyID(nLicenseID);
            lock (m_oUsedFeatureHash)
            {
                if (nEquivalentID != -1)
                {
                    if (m_oEquivalencyInfoHash.Contains(nEquivalentID) == false)
                    {
                        // if the equivalent id does not exist, add it to the collection.
                        m_oEquivalencyInfoHash.Add(nEquivalentID, new EquivalencyInfo());
                    }
                    
                    /*
                     * There is an equivalency id entry, find abouve
                     * that. In this case we a natural promotion or downgrade of value does not need
                     * to be made as we are just showing a license expire date when in fact we are asking for dle.net
                     */
                    var oInfo = (EquivalencyInfo)m_oEquivalencyInfoHash[nEquivalentID];
                    oInfo.m_nMostPowerfulLicense = m_oImp.UpgradeEquivalentFeatureLicense(nLicenseID, oInfo.m_nMostPowerfulLicense,
                        ref nChallenge);
                    
                    // increment the usage for the given equivalency ID
                    oInfo.m_nUsage++;
                }
                else
                {
                    var nMostPowerfulLicense = 0;
                    
                    /*
                     * This feature has no equivalent and must be added/promoted to any features already
                     * in use.
                     */
                    if (m_oUsedFeatureHash.Contains(nLicenseID))
                    {
                        m_oImp.ReleaseFeatureLicense(nLicenseID);
                        nMostPowerfulLicense = (int)m_oUsedFeatureHash[nLicenseID];
                        m_oUsedFeatureHash.Remove(nLicenseID);
                    }
                    
                    
                    // make the using request
                    m_oImp.RequestFeatureLicense(nLicenseID, ref nChallenge);
                    
                    // add the license and keep track of the usage
                    m_oUsedFeatureHash.Add(nLicenseID, ++nMostPowerfulLicense);
                }
            }
        }

        public void RequestClusteredFeatureLicenses(int licenseID, int licenseCount, ref int challenge)
        {
            lock (m_oClusteredFeatureUsage)
            {
                int lastLicenseCount = 0;

                if (m_oClusteredFeatureUsage.ContainsKey(licenseID))
                {
                    lastLicenseCount = m_oClusteredFeatureUsage[licenseID];
                    m_oImp.ReleaseClusteredFeatureLicenses(licenseID, lastLicenseCount, ref challenge);
                    m_oClusteredFeatureUsage.Remove(licenseID);
                }

                if (licenseCount > 0)
                {
                    try
                    {
                        m_oImp.RequestClusteredFeatureLicenses(licenseID, licenseCount, ref challenge);
                        m_oClusteredFeatureUsage.Add(licenseID, licenseCount);
                    }
                    catch
                    {
                        // Try to put it back in there the way it was
                        if (lastLicenseCount > 0)
                        {
                            try
                            {
                                var temp = 0;
                                m_oImp.RequestClusteredFeatureLicenses(licenseID, lastLicenseCount, ref temp);
                                m_oClusteredFeatureUsage.Add(licenseID, lastLicenseCount);
                            }
                            catch
                            {
                            }
                        }

                        throw;
                    }
                }
            }
        }

        public void ReleaseFeatureLicense(int nLicenseID)
        {
            /*
             * Find the equivalent license ID, if it does not exist, this feature is
             * not equivalent to any other existing features.
             */
            lock (m_oUsedFeatureHash)
            {
                if (nLicenseID >= 0)
                {
                    var nEquivalentID = m_oImp.GetLicenseEquivalencyID(nLicenseID);
                    if (nEquivalentID != -1)
                    {
                        /*
                         * There is an equivalency id entry, find abouve
                         * that. In this case we a natural promotion or downgrade of value does not need
                         * to be made as we are just showing a license expire date when in fact we are asking for dle.net
                         */
                        if (m_oEquivalencyInfoHash.Contains(nEquivalentID))
                        {
                            var oInfo = (EquivalencyInfo)m_oEquivalencyInfoHash[nEquivalentID];
                            if (oInfo.m_nUsage > 1)
                            {
                                // decriment usage
                                oInfo.m_nUsage--;
                            }
                            else
                            {
                                // save the most powerful value for release
                                var nMostPowerfulLicense = oInfo.m_nMostPowerfulLicense;
                                
                                // remove usage information
                                m_oEquivalencyInfoHash.Remove(nEquivalentID);
                                
                                // finally release the license using the most powerful license
                                m_oImp.ReleaseFeatureLicense(nMostPowerfulLicense);
                            }
                        }
                    }
                    else if (m_oUsedFeatureHash.Contains(nLicenseID))
                    {
                        /*
                         * This feature has no equivalent; decrement its usage and release it
                         * once it is no longer in use.
                         */
                        var nMostPowerfulLicense = (int)m_oUsedFeatureHash[nLicenseID];
                        if (nMostPowerfulLicense > 1)
                        {
                            m_oUsedFeatureHash[nLicenseID] = nMostPowerfulLicense - 1;
                        }
                        else
                        {
                            m_oUsedFeatureHash.Remove(nLicenseID);
                            m_oImp.ReleaseFeatureLicense(nLicenseID);
                        }
                    }
                }
            }
        }

        internal void AddClusterNode()
        {
            lock (m_oClusteredFeatureUsage)
            {
                m_nClusteredNodeCount++;
            }
        }

        internal void RemoveClusterNode()
        {
            lock (m_oClusteredFeatureUsage)
            {
                m_nClusteredNodeCount--;

                if (m_nClusteredNodeCount == 0)
                {
                    ReleaseAllClusteredFeatures();
                }
            }
        }

        private void ReleaseAllClusteredFeatures()
        {
            lock (m_oClusteredFeatureUsage)
            {
                var licenseIDs = new int[m_oClusteredFeatureUsage.Count];
                m_oClusteredFeatureUsage.Keys.CopyTo(licenseIDs, 0);

                foreach (var licenseID in licenseIDs)
                {
                    var challenge = 0;
                    RequestClusteredFeatureLicenses(licenseID, 0, ref challenge);
                }
            }
        }

        class EquivalencyInfo
        {
            public int m_nUsage;
            public int m_nMostPowerfulLicense = -1;
        }
    }
    
    class LicBackgroundStatusReporter : BackgroundWorker
    {
        internal LicBackgroundStatusReporter(CLicInterfaceImpClass oImp, LicInterface oLicInf, TimeSpan oDelayTime) : base(oDelayTime, ThreadPriority.Normal)
        {
            m_oImp = oImp;
            m_oLicInf = oLicInf;
            m_oLogger.UpdateLog(string.Format("License server {0} has started.", Dns.GetHostName()));
            OnStart();
        }

        protected override void HandleException(Exception oException)
        {
            if (m_oLogger != null)
            {
                m_oLogger.UpdateLog(oException);
            }
        }
        
        protected override string GetBackgroundThreadName()
        {
            return "License Server Status Reporter";
        }
        
        protected override bool DoWork()
        {
            m_oLogger.UpdateLog(string.Format("License server: {0} is running. Serial Number {1}.", Dns.GetHostName(), m_oImp.GetDisplayAscentSerialNumber()));
            m_oLicInf.LicLogConnections();
            return false;
        }
        
        protected override void DoStop()
        {
            m_oLogger.UpdateLog(string.Format("License server {0} has stopped.", Dns.GetHostName()));
            base.DoStop();
        }

        static LicLog
            m_oLogger = LicLog.Logger;

        private CLicInterfaceImpClass m_oImp;
        private LicInterface m_oLicInf;

    }
    
}
