-- The capture system's batch catalog and administration tables that the stand-ins (Galtarix.BCDBCom over
-- Galtarix.IKdoLib) keep and that the product's SQL reads (012 ACDataReader: BatchDef, Queue; 002: BatchCatalog).
-- Plainest working form: only the columns the callers use.

-- One row per batch in the catalog. State is the batch state (2 ready, 4 in progress, 8 suspended, 32 error,
-- 64 completed, 128 reserved); ProcessID the module (Process.ProcessID) it waits for.
CREATE TABLE IF NOT EXISTS BatchCatalog (
    ExternalBatchID INTEGER PRIMARY KEY,
    BatchGUID TEXT,
    BatchName TEXT,
    ClassName TEXT,
    BatchDefID INTEGER DEFAULT 0,
    ProcessID INTEGER DEFAULT 0,
    State INTEGER DEFAULT 2,
    Priority INTEGER DEFAULT 5,
    ImageDir TEXT
);

-- The catalog's counters (one row).
CREATE TABLE IF NOT EXISTS BatchCatalogVars (
    ID INTEGER PRIMARY KEY CHECK (ID = 1),
    NextExternalBatchID INTEGER NOT NULL,
    NextSequenceNumber INTEGER NOT NULL
);
INSERT OR IGNORE INTO BatchCatalogVars (ID, NextExternalBatchID, NextSequenceNumber) VALUES (1, 1, 1);

-- The capture modules ("function processes"): UniqueID is the module's ID string, ProcessID its number.
CREATE TABLE IF NOT EXISTS Process (
    UniqueID TEXT PRIMARY KEY,
    ProcessID INTEGER NOT NULL UNIQUE,
    Name TEXT,
    Description TEXT,
    Deleted SMALLINT DEFAULT 0
);

-- Users and groups (IsGroup 1) of the user profiles.
CREATE TABLE IF NOT EXISTS UserProfile (
    ProfilePrimaryKey INTEGER PRIMARY KEY,
    UserID TEXT,
    Name TEXT,
    Description TEXT,
    Linked SMALLINT DEFAULT 0,
    IsGroup SMALLINT DEFAULT 0
);

-- Rights assigned to a user or group: RightType 2 = module (RightID is its ProcessID), 3 = batch class
-- (RightID is the class name).
CREATE TABLE IF NOT EXISTS UserRight (
    ProfilePrimaryKey INTEGER NOT NULL,
    RightType INTEGER NOT NULL,
    RightID TEXT NOT NULL,
    Deleted SMALLINT DEFAULT 0
);

CREATE TABLE IF NOT EXISTS GroupMember (
    GroupPrimaryKey INTEGER NOT NULL,
    MemberPrimaryKey INTEGER NOT NULL
);

-- Batch classes (BatchDef) and their module queues (Queue); PublishedBatchDefID 0 is the editable definition.
CREATE TABLE IF NOT EXISTS BatchDef (
    BatchDefID INTEGER PRIMARY KEY,
    Name TEXT,
    Description TEXT,
    PublishedBatchDefID INTEGER DEFAULT 0,
    BatchDefGUID TEXT,
    SiteGUID TEXT
);

CREATE TABLE IF NOT EXISTS Queue (
    QueueID INTEGER PRIMARY KEY,
    BatchDefID INTEGER NOT NULL,
    ProcessID INTEGER NOT NULL,
    PublishedBatchDefID INTEGER DEFAULT 0
);
