/*
 * Packs a batch's data folder into one CAB file under the replication path. GetReplicationWorker
 * checks the replication settings, reports the transfer status through its ref argument, and
 * returns a worker only when a CAB still has to be built. DoWork creates the target folder,
 * compresses the data folder into the CAB, and then signals ReplicationWaitHandle. It stores any
 * error in m_oException instead of throwing it. DeleteReplicatedData removes the CAB again.
 * BatchClassReplication does the same work but writes into a BatchClasses folder.
 */
using System;
using System.IO;
using System.Threading;
using Galtarix.RENLETEC.Log;
using CabLib;


namespace Galtarix.ACIS.ACIService
{
	/// <summary>
	/// Summary description for ReplicationThread.
	/// </summary>
	internal class ReplicationThread: WorkerThread
	{
        protected string m_strDataFolder = "";
        protected string m_strDestFolder = "";
        protected string m_strCABFilePath = "";
        protected string m_strCABFile = "";

        protected string m_strGUID = "";

		protected ReplicationThread():base()
		{
		}

		private ReplicationThread(string strGUID, string strDataFolder, string strReplicationPath):base()
		{
			m_strGUID = strGUID;
			m_strDataFolder = strDataFolder;
            string passedPath = System.IO.Path.GetFullPath(strReplicationPath);
            // For example, a replication path of C:\Rep and a GUID of abc give C:\Rep\Batches and
            // then C:\Rep\Batches\abc.CAB.
            m_strDestFolder = string.Format("{0}\\Batches", passedPath);
			m_strCABFilePath = string.Format("{0}\\{1}", m_strDestFolder, m_strGUID);
            m_strCABFile = string.Format("{0}.CAB", m_strCABFilePath);
		}

        /// <summary>
        /// Null comes back in two cases, when the class may not be replicated and when its CAB
        /// already exists; oStatus is what tells these cases apart.
        /// </summary>
        internal static ReplicationThread GetReplicationWorker(string BatchClassName, string strGuid, string strDataFolder, ref ACIS.ACISInterface.ACITransferStatusEnum oStatus)
		{
            ACISData.ReplicationInfo oReplicationInfo = ACISData.ReplicationSetting;

            if (oReplicationInfo.CanReplicate(BatchClassName))
            {
                // sets replicated attribute in ewdata
                oStatus = ACISInterface.ACITransferStatusEnum.ACI_Batch_Transfer_To_Local;

                // replicates the batch folder
                ReplicationThread oWorker = new ReplicationThread(strGuid, strDataFolder, oReplicationInfo.ReplicationPath);
                // An existing CAB counts as already replicated, so no worker is returned, yet
                // oStatus stays ACI_Batch_Transfer_To_Local.
                if (File.Exists(oWorker.m_strCABFile) == true)
                    return null;		// the batch has already been replicated

                return oWorker;
            }

            // else  sets replicated attribute only in ewdata
            oStatus = ACISInterface.ACITransferStatusEnum.ACI_Batch_Transfer_No_Replication;

			return null;
		}

        public EventWaitHandle ReplicationWaitHandle { get; set; }

		public override void DoWork()
		{
            using (new KdbLog())
			{
				try
				{
                    DateTime replicationStarted = System.DateTime.Now;
					m_oException = null;

					// the folder would be exist only on the ACIS-peer server
					if( !Directory.Exists(m_strDestFolder) )
						Directory.CreateDirectory(m_strDestFolder);

					try
					{
						// runs the thread and handles exceptions	
						CabLib.Compress oCompress = new CabLib.Compress();

						// we donot want the subfolder 
						oCompress.CompressFolder(m_strDataFolder, m_strCABFile, "*.*", true, true, 0);
					}
					catch(Exception ex)
					{
						// The wrapped exception reaches the outer catch, which keeps it in
						// m_oException for the caller.
						throw new ACISInternalException(ex);
					}
					finally
					{
                        // This runs in finally, so a thread waiting on the handle is released even
                        // when compression fails.
                        if (ReplicationWaitHandle != null)
                        {
                            ReplicationWaitHandle.Set();
                        }
					}

					//at the end of the processing in debug mode, send message
                    ACIServerLog.DebugLogMillisecondsFrom("Replication", replicationStarted);
				}
                catch (ThreadInterruptedException)
                {
                    // Job has been aborted, we just exit
                }
				catch(Exception oEx)
				{
					m_oException = oEx;
				}
			}
		}

		internal void DeleteReplicatedData()
		{
			using( KdbLog oLog = new KdbLog() )
			{
				try
				{
					// A CAB that was never created is not an error; any other delete failure is
					// logged and not rethrown.
					if (File.Exists(m_strCABFile))
						File.Delete(m_strCABFile);
				}
				catch(Exception ex)
				{
                    ACIServerLog.LogError(ex, oLog, null);
				}
			}
		}
	}

	/// <summary>
	/// Class for handling Batch replications
	/// </summary>
	internal class BatchClassReplication: ReplicationThread
	{
        public BatchClassReplication(string strGUID, string strDataFolder)
        {
            m_strGUID = strGUID;
            m_strDataFolder = strDataFolder;
            string passedPath = System.IO.Path.GetFullPath(ACISData.ReplicationSetting.ReplicationPath);
            // The naming matches ReplicationThread, but the files go under BatchClasses and the
            // path is read straight from the settings.
            m_strDestFolder = string.Format("{0}\\BatchClasses", passedPath);
            m_strCABFilePath = string.Format("{0}\\{1}", m_strDestFolder, m_strGUID);
            m_strCABFile = string.Format("{0}.CAB", m_strCABFilePath);
        }
	}                
}
