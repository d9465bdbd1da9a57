namespace Galtarix.AscentCapture.ScanSource
{
    using System;
    using System.IO;
    using System.Text;
    using System.Threading;
    using System.Xml;
    using System.Xml.Serialization;

    /// <summary>
    /// A class for providing a cached copy of an XML file.
    /// Has methods for reading the cached copy if the cache is current.
    /// If the cache is out of date, indicates IsChanged() and provides a method for replacing the outdated cache.
    /// </summary>
    internal class CachedProfileXml
    {
        /// <summary>
        /// Data lock to guard against local multi-thread problems only.
        /// This locking does not guard against updating of the cache by cooperating
        /// non-threads for instance updates from asbatch opening a batch concurrently
        /// while asutil is adding a profile.
        /// </summary>
        private readonly ReaderWriterLock m_oDataLock = new ReaderWriterLock();

        /// <summary>
        /// Timeout for acquiring read or write locks.
        /// </summary>
        private readonly TimeSpan m_oReaderWriterLockTimeout = TimeSpan.FromSeconds(1);

        /// <summary>
        /// The full path to the file being cached.
        /// </summary>
        private readonly string m_strFilePath;

        /// <summary>
        /// The cached copy of the XML.
        /// </summary>
        private string m_strCachedContents;

        /// <summary>
        /// The file's last save time when m_strCachedContents was read from the file.
        /// Examined with Interlocked.Read to avoid dirty read (races between readers and writers).
        /// Updated with Interlocked.Exchange. Type limited to long by Interlocked class.
        /// </summary>
        private long m_lFileTimeTicks;

        /// <summary>
        /// The DisableSharingProfiles value used when creating the cached copy of the XML.
        /// </summary>
        private int m_nDisableSharingProfiles;

        /// <summary>
        /// Initializes a new instance of the CachedProfileXml class.
        /// </summary>
        /// <param name="strFilePath">The full path to the file being cached.</param>
        internal CachedProfileXml(string strFilePath)
        {
            m_strFilePath = strFilePath;
        }

        /// <summary>
        /// Gets a copy of the cached file.
        /// </summary>
        public string CachedContents
        {
            get
            {
                m_oDataLock.AcquireReaderLock(m_oReaderWriterLockTimeout);
                try
                {
                    return (string)m_strCachedContents.Clone();
                }
                finally
                {
                    m_oDataLock.ReleaseReaderLock();
                }
            }
        }

        /// <summary>
        /// Reads the file contents and returns the contents as deserialized objects of type SharedProfileFolders.
        /// If no file exists, an empty SharedProfileFolders object is returned.
        /// Updates the cache if the cache was not current.
        /// </summary>
        /// <param name="nDisableSharingProfiles">Disable sharing profiles value from the registry determining if the proper file is accessed.</param>
        /// <returns>Returns the deserialized SharedProfileFolders object.</returns>
        public SharedProfileFolders Read(int nDisableSharingProfiles)
        {
            XmlSerializer oXmlSerializer = new XmlSerializer(typeof(SharedProfileFolders));

            // If the cache is valid, use its copy
            if (!this.IsChanged(nDisableSharingProfiles))
            {
                using (StringReader oStringReader = new StringReader(this.CachedContents))
                {
                    return (SharedProfileFolders)oXmlSerializer.Deserialize(oStringReader);
                }
            }

            // Get the deserialized contents of the file.
            // If the file does not exist or sharing is disabled, use an empty object with the supplied disable value.
            // Otherwise, read the file and set the supplied disable value on its contents.
            SharedProfileFolders oSharedProfileFolders = new SharedProfileFolders { DisableSharingProfiles = nDisableSharingProfiles };
            if (oSharedProfileFolders.DisableSharingProfiles != ScanSource.cm_nSharingProfilesDisabled)
            {
                // do not access the file if there is no shared profile configured
                if (File.Exists(m_strFilePath))
                {
                    using (StreamReader oStreamReader = new StreamReader(m_strFilePath, new UTF8Encoding()))
                    {
                        oSharedProfileFolders = (SharedProfileFolders)oXmlSerializer.Deserialize(oStreamReader);
                        oSharedProfileFolders.DisableSharingProfiles = nDisableSharingProfiles;
                    }
                }
            }

            // Serialize to create the new cached contents
            string strNewCachedContents;
            using (MemoryStream oMemoryStream = new MemoryStream())
            {
                using (XmlTextWriter oXmlTextWriter = new XmlTextWriter(oMemoryStream, new UTF8Encoding()))
                {
                    oXmlTextWriter.Formatting = Formatting.Indented;
                    oXmlSerializer.Serialize(oXmlTextWriter, oSharedProfileFolders);
                    strNewCachedContents = Encoding.UTF8.GetString(oMemoryStream.ToArray());
                }
            }

            // Update the cache
            m_oDataLock.AcquireWriterLock(m_oReaderWriterLockTimeout);
            try
            {
                m_strCachedContents = strNewCachedContents;
                Interlocked.Exchange(ref m_lFileTimeTicks, this.SafeGetLastFileTime().Ticks);
                m_nDisableSharingProfiles = nDisableSharingProfiles;

                return oSharedProfileFolders;
            }
            finally
            {
                m_oDataLock.ReleaseWriterLock();
            }
        }

        /// <summary>
        /// Returns the file last save time, or file save time of 0 if the file was not found.
        /// Guards against File.Exists race conditions because the file may be deleted concurrently.
        /// Caller is responsible for using the ReaderWriterLock.
        /// </summary>
        /// <returns>The file's last write time or 0 if the file was not found.</returns>
        private DateTime SafeGetLastFileTime()
        {
            if (File.Exists(m_strFilePath))
            {
                try
                {
                    return File.GetLastWriteTime(m_strFilePath);
                }
                catch (IOException)
                {
                    // The file was deleted after we checked its existance with File.Exists.
                    // Return 0.
                }
            }

            return new DateTime(0);
        }

        /// <summary>
        /// Determines if the cached version of the file contents is outdated or not.
        /// If the cache is changed, multiple simultaneous stale cache misses are wasteful but safe, and 
        /// the write lock regulates possibly colliding decoupled changes.
        /// </summary>
        /// <param name="nDisableSharingProfiles">The "disable sharing profiles" value or 0 if HKLM and HKCU cannot be read.</param>
        /// <returns>Returns true if the caller should create a new cached copy due to out-dated cached content.</returns>
        public bool IsChanged(int nDisableSharingProfiles)
        {
            if (string.IsNullOrEmpty(m_strCachedContents) ||
                m_nDisableSharingProfiles != nDisableSharingProfiles)
            {
                return true;
            }

            return SafeGetLastFileTime() != new DateTime(Interlocked.Read(ref m_lFileTimeTicks));
        }
    }
}
