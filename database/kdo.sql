-- Tables of the database layer stand-in (stubs/Galtarix.IKdoLib).
-- KdoSemaphore: one row per seized semaphore. SemType is the SemaphoreType number (kdoSemaphore 0,
-- KdoSemap_AcisCTransfer 1, KdoSemBatchClassDef 2); Holder is "machine:process id" of the holder, empty when
-- a procedure seized it for a process that then calls KdoSemaphore.Attach(LockID).
CREATE TABLE IF NOT EXISTS KdoSemaphore (
    SemType INTEGER NOT NULL,
    Name TEXT NOT NULL,
    LockID TEXT NOT NULL,
    Station TEXT,
    Holder TEXT,
    SeizedAt DATETIME,
    PRIMARY KEY (SemType, Name)
);
