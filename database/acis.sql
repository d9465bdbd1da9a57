-- ACIS site-profile configuration (012 Galtarix.ACIS.ACISConfiguration): site profiles, the remote sites
-- assigned to them, and the batches' routings to sites. Column names are AcisConstant's field names.

-- A site profile with its polling settings (intervals in seconds, -1 = off). SystemProfile: 0 not a system
-- profile, 1 None, 2 Default (the profile a new remote site gets), 3 Central.
CREATE TABLE IF NOT EXISTS AcisProfile (
    ProfileID TEXT PRIMARY KEY,
    Name TEXT NOT NULL,
    Revision INTEGER DEFAULT 0,
    SystemProfile INTEGER DEFAULT 0,
    AllBatchClasses SMALLINT DEFAULT 0,
    RescanLocation INTEGER DEFAULT 0,
    RetainImages SMALLINT DEFAULT 1,
    CentralControl SMALLINT DEFAULT 0,
    RSAPollingStart DATETIME,
    RSAPollingInterval INTEGER,
    RSARetryUpto INTEGER,
    RSARetryInterval INTEGER,
    RSAStatusPollingInterval INTEGER,
    InteractivePollingInterval INTEGER
);

-- The modules of a profile (BatchClassID 0) or of an overridden batch class of it, and where they run:
-- Location 0 the batch's own site, 1 the central site, 2 the remote site SiteGUID.
CREATE TABLE IF NOT EXISTS AcisProfileModule (
    ID TEXT PRIMARY KEY,
    ProfileID TEXT NOT NULL,
    BatchClassID INTEGER DEFAULT 0,
    UniqueID TEXT NOT NULL,
    Location INTEGER DEFAULT 0,
    SiteGUID TEXT
);

CREATE TABLE IF NOT EXISTS AcisProfileBatchClass (
    ID TEXT PRIMARY KEY,
    ProfileID TEXT NOT NULL,
    BatchClassID INTEGER NOT NULL,
    Overridden SMALLINT DEFAULT 0,
    RescanLocation INTEGER DEFAULT 0,
    RetainImages SMALLINT DEFAULT 1
);

CREATE TABLE IF NOT EXISTS AcisProfileLicense (
    ID TEXT PRIMARY KEY,
    ProfileID TEXT NOT NULL,
    LicenseID INTEGER NOT NULL,
    Count INTEGER DEFAULT 0
);

CREATE TABLE IF NOT EXISTS AcisProfileVolLicenseLimit (
    ID TEXT PRIMARY KEY,
    ProfileID TEXT NOT NULL,
    LicenseID INTEGER NOT NULL,
    Period INTEGER DEFAULT -1,
    PeriodicLimit INTEGER DEFAULT 0,
    AbsoluteLimit INTEGER DEFAULT 0
);

CREATE TABLE IF NOT EXISTS AcisSitePriority (
    ProfileID TEXT NOT NULL,
    SiteGUID TEXT NOT NULL,
    Priority INTEGER DEFAULT 0
);

-- Volume licence limits a profile change removed, until LogDeletedLicenseLimits() logs them.
CREATE TABLE IF NOT EXISTS AcisDeletedLicenseLimit (
    ProfileID TEXT NOT NULL,
    ProfileName TEXT,
    LicenseID INTEGER NOT NULL,
    DeletedAt DATETIME
);

-- The remote sites known to the central site, each with its assigned profile.
CREATE TABLE IF NOT EXISTS AcisRemoteSite (
    SiteGUID TEXT PRIMARY KEY,
    SiteName TEXT,
    SiteID INTEGER DEFAULT 0,
    Revision INTEGER DEFAULT 0,
    ACVersion TEXT,
    LastUpload DATETIME,
    LastDownloadStart DATETIME,
    LastDownloadComplete DATETIME,
    LastACISAdminRevision INTEGER DEFAULT 0,
    BatchCatalogRevision INTEGER DEFAULT 0,
    LicenseVersion INTEGER DEFAULT 0,
    DatabaseVersion INTEGER DEFAULT 0,
    ProfileID TEXT
);

-- This central site (one row, made on first use) and the alternate central sites.
CREATE TABLE IF NOT EXISTS AcisCentralSite (
    SiteGUID TEXT PRIMARY KEY,
    SiteName TEXT,
    SiteURL TEXT,
    DatabaseVersion INTEGER DEFAULT 0,
    IsAlternate SMALLINT DEFAULT 0
);

-- The configuration's option (AcisOption value), one row.
CREATE TABLE IF NOT EXISTS AcisOptionSetting (
    ID INTEGER PRIMARY KEY CHECK (ID = 1),
    OptionValue INTEGER NOT NULL
);

-- A batch's routing to sites: the site that processes the batch's queue (module step) QueueID.
CREATE TABLE IF NOT EXISTS AcisBatchRouting (
    ExternalBatchID INTEGER NOT NULL,
    QueueID INTEGER NOT NULL,
    SiteGUID TEXT NOT NULL
);
