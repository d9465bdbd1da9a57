-- Tables of the central site's ACI service (002). Procedures and functions: aciservice.<Name>.sql.
-- Transfer statuses (TStatus) are ACITransferStatusEnum numbers: 1 not started, 2 server processing, 3 complete,
-- 4 error, 5 needs cleanup, 6 server queued. ActionOrderNum is the queue position of an action
-- (TransferManager's map: 90 batch class insert, 100 batch insert, ... 850 delete).

-- The transfer queue: one row per transfer (TID) of a site. LockID is the lock of the server process working on
-- it (semaphore KdoSemap_AcisCTransfer named TID+SiteGUID); CleanupAt the end of the replication delay.
CREATE TABLE IF NOT EXISTS AcisCTransfer (
    TID TEXT NOT NULL,
    SiteGUID TEXT NOT NULL,
    TStatus INTEGER NOT NULL DEFAULT 6,
    ErrorDescription TEXT DEFAULT '',
    Priority INTEGER DEFAULT 5,
    Interactive SMALLINT DEFAULT 0,
    SiteID INTEGER DEFAULT 0,
    SiteName TEXT DEFAULT '',
    StationID TEXT DEFAULT '',
    ACVersion TEXT DEFAULT '',
    BatchDBVersion INTEGER DEFAULT 0,
    BatchCatDBVersion INTEGER DEFAULT 0,
    CultureName TEXT DEFAULT '',
    ActionOrderNum INTEGER DEFAULT 0,
    FileCache TEXT DEFAULT '',
    LockID TEXT,
    Computer TEXT,
    QueuedAt DATETIME DEFAULT CURRENT_TIMESTAMP,
    CleanupAt DATETIME,
    PRIMARY KEY (TID, SiteGUID)
);

-- The next transfer ID to hand out (one row).
CREATE TABLE IF NOT EXISTS AcisCTransferVars (
    ID INTEGER PRIMARY KEY CHECK (ID = 1),
    NextAcisCTransferID INTEGER NOT NULL
);
INSERT OR IGNORE INTO AcisCTransferVars (ID, NextAcisCTransferID) VALUES (1, 1);

-- Data of an older central site, written by the install API (IACIServerInstall.WriteAciData).
CREATE TABLE IF NOT EXISTS AcisC5Batch (
    TID TEXT,
    SiteGUID TEXT,
    sBatchID TEXT,
    sBatchName TEXT
);
CREATE TABLE IF NOT EXISTS AcisC5ModuleLaunch (
    TID TEXT,
    SiteGUID TEXT,
    CentralModuleLaunchID TEXT,
    ModuleLaunchID TEXT,
    ModuleName TEXT,
    UserID TEXT,
    StationID TEXT,
    StartDateTime DATETIME,
    EndDateTime DATETIME
);

-- Batch classes whose replication data (CAB) was written.
CREATE TABLE IF NOT EXISTS AcisCBatchClassRep (
    BatchDefGUID TEXT PRIMARY KEY,
    BatchDefName TEXT
);

-- Batches of the catalog that wait at the ACI service (process 15000) for a remote site and have been prepared
-- for download; DownloadState is an InProgressStateEnum number (1 ready for download, -1 error).
CREATE TABLE IF NOT EXISTS AcisCBatchDownload (
    ExternalBatchID INTEGER PRIMARY KEY,
    BatchGUID TEXT,
    DownloadState INTEGER NOT NULL
);

-- Statistics: whether user tracking is on (one row), module launches, batches per module and form types.
CREATE TABLE IF NOT EXISTS StatsSettings (
    ID INTEGER PRIMARY KEY CHECK (ID = 1),
    EnableUserTracking SMALLINT NOT NULL DEFAULT 0
);
INSERT OR IGNORE INTO StatsSettings (ID, EnableUserTracking) VALUES (1, 0);
CREATE TABLE IF NOT EXISTS StatsModuleLaunch (
    ModuleLaunchID TEXT PRIMARY KEY,
    StartDateTime DATETIME,
    EndDateTime DATETIME,
    TimeZone INTEGER,
    ModuleUniqueID TEXT,
    ModuleName TEXT,
    UserID TEXT,
    UserName TEXT,
    StationID TEXT,
    SiteID INTEGER,
    SiteName TEXT
);
CREATE TABLE IF NOT EXISTS StatsBatchModule (
    BatchModuleID TEXT PRIMARY KEY,
    ExternalBatchID INTEGER,
    ModuleLaunchID TEXT,
    StartDateTime DATETIME,
    EndDateTime DATETIME,
    TimeZone INTEGER,
    BatchDescription TEXT,
    ModuleCloseUniqueID TEXT,
    ModuleName TEXT,
    BatchStatus INTEGER,
    Priority INTEGER
);
CREATE TABLE IF NOT EXISTS StatsFormType (
    FormTypeEntryID TEXT PRIMARY KEY,
    BatchModuleID TEXT,
    FormTypeName TEXT,
    DocClassName TEXT,
    Documents INTEGER,
    RejectedDocs INTEGER,
    Pages INTEGER,
    RejectedPages INTEGER
);
