using System;
using System.Runtime.InteropServices;

namespace Galtarix.ACIS.ACISInterface
{
    /// <summary>
    /// File object.  A reason this is used instead of a byte array is a bug in .NET remoting where large byte arrays crash the .NET remoting process.
    /// 	This works around the bug, but is a hack.  When the bug gets fixed, this whole thing may need to go away.
    /// </summary>
	public interface IACIFile {
        /// <summary>
        /// Gets the file content
        /// </summary>
		byte[] Contents { get; }

        /// <summary>
        /// Gets last modified date/time
        /// </summary> 
        DateTime Modified { get; } // Local time stored on PC
	}

    /// <summary>
    /// File object.  A reason this is used instead of a byte array is a bug in .NET remoting where large byte arrays crash the .NET remoting process.
    /// 	This works around the bug, but is a hack.  When the bug gets fixed, this whole thing may need to go away.
    /// </summary>
    [Serializable]
    [System.Runtime.InteropServices.Guid("3390384B-90D4-3A07-B092-4AEA76F70894")]
	public class ACIFile : IACIFile {
        private Byte[] m_byContentsArray;
        private DateTime m_dtmModified;

        public ACIFile(byte[] byContentsArray, DateTime dtmModified)
        {
            m_byContentsArray = byContentsArray;
            m_dtmModified = DateTime.SpecifyKind(dtmModified, DateTimeKind.Local); // Local time stored on PC
        }

        public Byte[] Contents
        {
            get { return m_byContentsArray; }
        }

        public DateTime Modified
        {
            get { return DateTime.SpecifyKind(m_dtmModified, DateTimeKind.Utc); } // Local time stored on PC
        }
    }

    public interface IACIFilePart : IACIFile {
        /// <summary>
        /// Gets the total size of the file
        /// </summary>
        long Size { get; }
    }

    /// <summary>
    /// File object.  A reason this is used instead of a byte array is a bug in .NET remoting where large byte arrays crash the .NET remoting process.
    /// This works around the bug, but is a hack.  When the bug gets fixed, this whole thing may need to go away.
    /// the idea is that one can retrieve only a part of a file instead of the entire file. The size is the total size of the file.
    /// </summary>
    [Serializable]
    public class ACIFilePart : ACIFile, IACIFilePart {
        private long m_lSize;

        public ACIFilePart(byte[] byContentsArray, DateTime dtmModified, long lTotalSize)
            : base(byContentsArray, dtmModified) {
            m_lSize = lTotalSize;
        }

        public long Size {
            get { return m_lSize; }
        }
    }

    /// <summary>
    /// The status of the File data transfer
    /// </summary>
    [System.Runtime.InteropServices.Guid("E7643EFB-A5B7-3B57-B6FA-829FB8150506")]
    public enum ACITransferStatusEnum : int
	{
        Unknown = 0,
        NotStarted = 1,
        ServerProcessing = 2,
        Complete = 3,
        Error = 4,
        NeedsCleanup = 5,
        ServerQueued = 6,
        RemoteDownloaded = 7,
        Replicating = 8,

        // The central site's names for the same states.
        TRANSFER_COMPLETED = Complete,
        ACITransferStatus_Complete = Complete,
        ACITransferStatus_Failed = Error,
        ACITransferStatus_Running = ServerProcessing,
        ACITransferStatus_Cleanup = NeedsCleanup,
        ACITransferStatus_NotFound = Unknown,
        kC_New = NotStarted,
        kC_Pending = ServerQueued,
        kC_Processed = Complete,
        kC_Finished = Complete,
        ACI_Batch_Transfer_To_Local = Replicating,
        ACI_Batch_Transfer_No_Replication = Complete
	}
}
