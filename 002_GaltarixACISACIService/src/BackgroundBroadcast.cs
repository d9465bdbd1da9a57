using System;
using System.Collections.Specialized;
using Galtarix.RENLETEC.Threading;
using Galtarix.ACIS.ACISInterface;
using Galtarix.RENLETEC.Log;
using Galtarix.RENLETEC.Error;
using System.IO;
using System.Runtime.Remoting.Channels;

namespace Galtarix.ACIS.ACIService {
    public class BackgroundBroadcast : BackgroundWorker {
        private string m_strFileName;
        private const string cm_strServiceFolder = "Services";
        private const int cm_nMaxCacheFolderLength = 138;

        System.Collections.Hashtable m_oFailedFolders = new System.Collections.Hashtable ();	// keeps the case of the paths (StringDictionary lowercases them)
        ACISData m_oAcisData = new ACISData ();

        public BackgroundBroadcast() : base(new System.TimeSpan (0, 0, 1, 0, 0)) {
            System.Runtime.Remoting.Channels.Http.HttpChannel oHttpChannel = (System.Runtime.Remoting.Channels.Http.HttpChannel)ChannelServices.GetChannel("http");
            if (oHttpChannel != null) {
                string[] arrUrls = oHttpChannel.GetUrlsForUri("IACIServer");
                foreach (string strUrl in arrUrls) {
                    try {
                        System.Uri oUri = new Uri(strUrl);
                        m_strFileName = System.Environment.MachineName + "." + oUri.Port.ToString();
                        break;
                    } catch (Exception) {
                        continue;
                    }	// end try catch
                }	// end foreach
            }	// endif http channel
        }	// end BackgroundBroadcast ()

        // show the path that we have failed on
        public StringCollection CacheFolderErrors {
            get {
                StringCollection oErrors = new StringCollection ();
                try {
                    DoWork ();
                    foreach ( System.Collections.DictionaryEntry oEntry in m_oFailedFolders ) {
                        string strCacheFolder = oEntry.Key.ToString ();
                        if ( strCacheFolder.Length > cm_nMaxCacheFolderLength ) {
                            oErrors.Add ( oEntry.Value.ToString () );
                        } else {
                            ACISInternalException oPathErrorException = new ACISInternalException ( this, ACIServerExceptionsEnum.ERR_8012_ACIS_PATH_ERROR, strCacheFolder );
                            oErrors.Add ( oPathErrorException.MessageWithNumber );
                        }   // end if length is ok
                    }   // end foreach
                } catch ( DorvolinException eException ) {
                    oErrors.Add ( eException.MessageWithNumber );
                } catch ( Exception eExceptionX ) {
                    oErrors.Add ( new ACISInternalException ( eExceptionX ).MessageWithNumber );
                }	// end try catch
                return oErrors;
            }	// get ()
        }   // end CacheFolderErrors ()

        protected override bool DoWork() {
            if(m_strFileName == null) {
                return false;
            }   // endif not initialized...

            StringCollection oCollection = new StringCollection ();

            foreach ( string strCacheFolder in m_oAcisData.CacheFolders ) {
                try {
                    oCollection.Add ( strCacheFolder.ToLower () );
                    if ( !m_oFailedFolders.ContainsKey ( strCacheFolder ) ) {
                        if ( strCacheFolder.Length > cm_nMaxCacheFolderLength ) {
                            throw new ACISInternalException ( this, ACIServerExceptionsEnum.ERR_8013_DBCACHE_FOLDER_TOO_LONG, cm_nMaxCacheFolderLength, strCacheFolder );
                        }   // end if cache folder too long
                        TouchFlagFile ( strCacheFolder );
                    }   // endif not failed already
                } catch ( DorvolinException oException ) {
                    HandleException ( oException );
                    m_oFailedFolders.Add ( strCacheFolder, oException.MessageWithNumber );
                } catch ( Exception oExceptionX ) {
                    HandleException ( oExceptionX );
                    m_oFailedFolders.Add ( strCacheFolder, new ACISInternalException ( oExceptionX ).MessageWithNumber );
                }	// end try catch
            }	// end foreach

            StringCollection oSuccessList = new StringCollection ();
            foreach ( string strKey in m_oFailedFolders.Keys ) {
                try {
                    if ( strKey.Length < cm_nMaxCacheFolderLength && oCollection.Contains(strKey.ToLower()) ) {
                        TouchFlagFile ( strKey );
                        oSuccessList.Add ( strKey );
                        ACIServerLog.LogInfo ( 101, ( new ACIServiceRes () ).GetFormattedString ( 101, // folder now available
                            new object[] { strKey } ), null );
                    }   // end if found in the collection
                     if ( !oCollection.Contains(strKey.ToLower()) ) {
                        RemoveFlagFile ( strKey );
                        oSuccessList.Add ( strKey );
                    }   // endif not found and remove
                } catch {
                }	// end try catch
            }	// end foreach

            foreach ( string strSucess in oSuccessList ) {
                m_oFailedFolders.Remove ( strSucess );
            }	// end foreach
            return false;	// don't retry
        }   // end DoWork() method

        protected override void HandleException ( Exception oException ) {
            using ( KdbLog oLog = new KdbLog () ) {
                ACIServerLog.LogError ( oException, oLog, null );
            }   // end using log
        }   // end HandleException method

        protected override string GetBackgroundThreadName() {
            return "ACIS Broadcast Background Thread";
        }   // end GetBackgroundThreadName() method

        protected override void DoStop () {
            foreach ( string strCacheFolder in m_oAcisData.CacheFolders ) {
                RemoveFlagFile ( strCacheFolder );
            }   // end foreach
        }   // end DoStop() method

        private static string GetServiceFolder(string strCacheFolder) {
            return Path.Combine(strCacheFolder, cm_strServiceFolder);
        }   // end GetServiceFolder() method

        private string GetServiceFile(string strCacheFolder) {
            return Path.Combine(GetServiceFolder(strCacheFolder), m_strFileName);
        }   // end GetServiceFile() method

        private void RemoveFlagFile(string strCacheFolder) {
            try {
                File.Delete( GetServiceFile( strCacheFolder ) );	// we don't care....
            } catch {
            }	// end try catch
        }	// end RemoveFlagFile() method

        private void TouchFlagFile(string strCacheFolder) {
            string strServiceFolder = GetServiceFolder(strCacheFolder);
            // ensure the service folder exists...
            if ( !System.IO.Directory.Exists ( strServiceFolder ) ) {
                try {
                    System.IO.Directory.CreateDirectory ( strServiceFolder );
                } catch {
                }	// end try catch
            }	// endif not already exists

            string strServiceFile = GetServiceFile ( strCacheFolder );
            // make sure that a flag file exists...
            if(!File.Exists(strServiceFile)) {
                try {
                    File.Create ( strServiceFile ).Close ();
                } catch {
                }	// end try catch
            }	// endif file does not exist

            File.SetLastWriteTime ( strServiceFile, DateTime.Now );
        }   // end TouchFlagFile() method
    }   // end class BackgroundBroadcast
}   // end namespace
