/*
 * Tracks the licences one client connection takes from its LicHost so they can all be given back
 * when the connection ends. Execute runs each client operation under the object's lock, stamps the
 * last-usage time, forwards requests and releases to the host and records what was granted.
 * Failures are turned into a serialized LicSrvException returned as bytes, while success returns
 * null. Dispose, reached through a Disconnect operation or called directly, releases every
 * recorded feature licence, sets each clustered licence back to a count of zero and leaves the
 * host's cluster if the constructor joined it. After Dispose, Execute answers every call with a
 * licence-key-released error that asks the client to reconnect.
 */
using System;
using System.Collections;
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;

using ACLicInf;
using Galtarix.ACLicDefsLib;
using Galtarix.ACLicImpLib;

namespace Galtarix.RENLETEC.ACLicSrv
{
    /// <summary>
    /// One client connection (one licence server key): the licences it holds on its LicHost and when it was
    /// last used. A session with a cluster ID makes its connection a node of the host's cluster.
    /// </summary>
    class LicConnection : IDisposable
    {
        /// <summary>
        /// Handed to TranslateToLicSrvException when an exception is turned into the answer for the
        /// client.
        /// </summary>
        private CLicInterfaceImpClass m_oImp;
        private LicHost m_oLicHost;
        private LicSession m_oSession;
        private string m_strName;
        private DateTime m_dtmCreated;
        private DateTime m_dtmLastUsage;
        private bool m_bDisposed;
        /// <summary>
        /// True only while this connection counts in the host's cluster, so that RemoveClusterNode
        /// is called at most once for each AddClusterNode.
        /// </summary>
        private bool m_bClusterNode;

        // feature licence IDs held, once per request
        private ArrayList m_oFeatures = new ArrayList();
        // clustered licence ID -> licence count held
        private Hashtable m_oClusteredFeatures = new Hashtable();

        internal LicConnection(CLicInterfaceImpClass oImp, LicHost oLicHost, LicSession oSession, string strName)
        {
            m_oImp = oImp;
            m_oLicHost = oLicHost;
            m_oSession = oSession;
            m_strName = strName;
            m_dtmCreated = DateTime.Now;
            m_dtmLastUsage = m_dtmCreated;

            // Only a session with a non-empty ClusterID joins the cluster; an empty or null one
            // leaves the flag false.
            if (!string.IsNullOrEmpty(oSession.ClusterID))
            {
                m_oLicHost.AddClusterNode();
                m_bClusterNode = true;
            }
        }

        internal bool Disposed
        {
            get { return m_bDisposed; }
        }

        internal LicSession Session
        {
            get { return m_oSession; }
        }

        internal DateTime GetLastUsage()
        {
            return m_dtmLastUsage;
        }

        internal string GetHostName()
        {
            return m_oSession.MachineName;
        }

        /// <summary>
        /// Each entry of the feature list counts one and each clustered entry adds its held count:
        /// features 5, 5, 7 plus clustered 9 with 3 give 6.
        /// </summary>
        internal int GetFeatureCountCurrent()
        {
            lock (this)
            {
                int nCount = m_oFeatures.Count;
                foreach (int nClustered in m_oClusteredFeatures.Values)
                {
                    nCount += nClustered;
                }
                return nCount;
            }
        }

        /// <summary>
        /// Returns null on success, otherwise the serialized exception; oRefArgArray[0] carries the
        /// challenge in and back out.
        /// </summary>
        internal byte[] Execute(LicOperationEnum eOperation, object[] oArgArray, ref object oReturn, ref object[] oRefArgArray)
        {
            lock (this)
            {
                try
                {
                    // A disposed connection holds nothing, so the client is told to reconnect
                    // instead of running the operation.
                    if (m_bDisposed)
                    {
                        throw new LicSrvException(this, ACLicImpErrEnumTag.kernelLicenseKeyHasBeenReleased, LicClientErrResponseEnum.Reconnect);
                    }
                    // Stamped before the operation, so a failing call still counts as usage.
                    m_dtmLastUsage = DateTime.Now;

                    int nLicenseID;
                    int nChallenge;
                    switch (eOperation)
                    {
                        case LicOperationEnum.Disconnect:
                            // Dispose takes the same lock again, which the already-held monitor
                            // allows, and the call then returns null like any success.
                            Dispose();
                            break;

                        case LicOperationEnum.RequestFeatureLicense:
                            nLicenseID = (int)oArgArray[0];
                            nChallenge = (int)oRefArgArray[0];
                            m_oLicHost.RequestFeatureLicense(nLicenseID, ref nChallenge);
                            // Recorded only after the host call returns; if the host throws,
                            // nothing is added and the exception goes back to the client.
                            m_oFeatures.Add(nLicenseID);
                            oRefArgArray[0] = nChallenge;
                            break;

                        case LicOperationEnum.ReleaseFeatureLicense:
                            nLicenseID = (int)oArgArray[0];
                            // IDs this connection never requested are ignored. Remove drops one
                            // occurrence, so an ID requested twice needs two releases.
                            if (m_oFeatures.Contains(nLicenseID))
                            {
                                m_oLicHost.ReleaseFeatureLicense(nLicenseID);
                                m_oFeatures.Remove(nLicenseID);
                            }
                            break;

                        case LicOperationEnum.RequestClusteredFeatureLicenses:
                            nLicenseID = (int)oArgArray[0];
                            int nCount = (int)oArgArray[1];
                            nChallenge = (int)oRefArgArray[0];
                            m_oLicHost.RequestClusteredFeatureLicenses(nLicenseID, nCount, ref nChallenge);
                            // The stored count is overwritten, not added to, so the table keeps
                            // the last count requested for each ID.
                            m_oClusteredFeatures[nLicenseID] = nCount;
                            oRefArgArray[0] = nChallenge;
                            break;

                        default:
                            // Caught below like any other failure and sent back serialized.
                            throw new NotSupportedException("LicConnection.Execute: " + eOperation);
                    }
                    return null;
                }
                catch (Exception oException)
                {
                    return SerializeObject(LicSrvException.TranslateToLicSrvException(this, oException, m_oImp));
                }
            }
        }

        /// <summary>Releases every licence this connection holds.</summary>
        public void Dispose()
        {
            lock (this)
            {
                if (m_bDisposed)
                {
                    return;
                }
                // Set first, so a second Dispose returns at once and Execute rejects later calls.
                m_bDisposed = true;

                foreach (int nLicenseID in m_oFeatures)
                {
                    // Each release has its own try, so one failing licence does not keep the rest
                    // from being released; the failure is only logged.
                    try
                    {
                        m_oLicHost.ReleaseFeatureLicense(nLicenseID);
                    }
                    catch (Exception oException)
                    {
                        LicLogRelease(oException);
                    }
                }
                m_oFeatures.Clear();

                foreach (int nLicenseID in new ArrayList(m_oClusteredFeatures.Keys))
                {
                    try
                    {
                        var nChallenge = 0;
                        // A request for zero licences is how clustered licences are given back;
                        // the challenge is not used afterwards.
                        m_oLicHost.RequestClusteredFeatureLicenses(nLicenseID, 0, ref nChallenge);
                    }
                    catch (Exception oException)
                    {
                        LicLogRelease(oException);
                    }
                }
                m_oClusteredFeatures.Clear();

                if (m_bClusterNode)
                {
                    m_oLicHost.RemoveClusterNode();
                    m_bClusterNode = false;
                }
            }
        }

        private void LicLogRelease(Exception oException)
        {
            // The connection's ToString prefixes the message so the log shows which client the
            // failure belongs to.
            Galtarix.RENLETEC.Log.LicLog.Logger.UpdateLog(ToString() + ": " + oException.Message);
        }

        public override string ToString()
        {
            // Name, session, creation time and last usage, in that order.
            return string.Format("{0} [{1}] connected {2}, last used {3}", m_strName, m_oSession, m_dtmCreated, m_dtmLastUsage);
        }

        /// <summary>Serializes an answer for the licence client (binary formatter).</summary>
        internal static byte[] SerializeObject(object oObject)
        {
            using (var oStream = new MemoryStream())
            {
                // The client side must read these bytes back with the binary formatter.
                new BinaryFormatter().Serialize(oStream, oObject);
                return oStream.ToArray();
            }
        }
    }
}
