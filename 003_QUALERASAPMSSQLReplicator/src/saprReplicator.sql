-- The stored replication jobs: one row a job, and one row for each of its SAP fields (IsIndex 1
-- for the fields that are also in its index). Loaded by Replicator.New(ID).
CREATE TABLE saprReplicator (
    [ID] NVARCHAR(128) NOT NULL PRIMARY KEY,
    [SapTable] NVARCHAR(30) NOT NULL,
    [SqlTable] NVARCHAR(128) NOT NULL,
    [AllowNulls] BIT NOT NULL DEFAULT 0
);
CREATE TABLE saprReplicatorField (
    [ReplicatorID] NVARCHAR(128) NOT NULL REFERENCES saprReplicator ([ID]),
    [Position] INT NOT NULL,
    [FieldID] NVARCHAR(32) NOT NULL,
    [Length] INT NOT NULL DEFAULT 0,
    [Description] NVARCHAR(60) NULL,
    [IsKey] BIT NOT NULL DEFAULT 0,
    [IsIndex] BIT NOT NULL DEFAULT 0,
    PRIMARY KEY ([ReplicatorID], [Position])
);
