-- Tables of the capture system's administration database (Galtarix.AbsDB stand-in) that the database utility
-- (005 DBUtil) reads and changes: the site record, the unique document ID counter, and the document classes of
-- each batch class (BatchDef) with their release setups. Plainest working form: only the columns the callers use.

-- The site (one row).
CREATE TABLE IF NOT EXISTS SiteInfo (
    ID INTEGER PRIMARY KEY CHECK (ID = 1),
    SiteID INTEGER NOT NULL,
    SiteName TEXT NOT NULL,
    SiteGUID TEXT NOT NULL
);
INSERT OR IGNORE INTO SiteInfo (ID, SiteID, SiteName, SiteGUID) VALUES (1, 1, 'Site 1', lower(hex(randomblob(16))));

-- The next unique document ID (one row).
CREATE TABLE IF NOT EXISTS AbsCounters (
    ID INTEGER PRIMARY KEY CHECK (ID = 1),
    UniqueDocID INTEGER NOT NULL
);
INSERT OR IGNORE INTO AbsCounters (ID, UniqueDocID) VALUES (1, 1);

-- The document classes of a batch class; Active 0 = not in use.
CREATE TABLE IF NOT EXISTS DocumentClass (
    BatchDefID INTEGER NOT NULL,
    Name TEXT NOT NULL,
    Active SMALLINT DEFAULT 1,
    PRIMARY KEY (BatchDefID, Name)
);

-- A document class's release setups (release scripts): connection string, release folders, script version.
CREATE TABLE IF NOT EXISTS ReleaseSetup (
    ReleaseSetupID INTEGER PRIMARY KEY,
    BatchDefID INTEGER NOT NULL,
    DocClassName TEXT NOT NULL,
    Name TEXT,
    Active SMALLINT DEFAULT 1,
    ConnectString TEXT DEFAULT '',
    ReleaseDir TEXT DEFAULT '',
    TextFileDir TEXT DEFAULT '',
    GaltarixPDFDir TEXT DEFAULT '',
    RelVersion INTEGER DEFAULT 1  -- release script version; 2: the utility does not check the folders
);

-- The patches applied to the system database by the database utility (-patch, -PatchCOD1292).
CREATE TABLE IF NOT EXISTS DbPatch (
    Name TEXT PRIMARY KEY,
    ServicePack INTEGER NOT NULL,
    AppliedAt TEXT
);

-- Settings of the system database (LocalizationID).
CREATE TABLE IF NOT EXISTS DbSetting (
    Name TEXT PRIMARY KEY,
    Value TEXT
);
