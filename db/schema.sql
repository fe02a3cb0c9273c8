-- The program's database for PostgreSQL, standing in for its SQL Server database: the dbo schema
-- with the tables and functions that the jobs read. Applied to a new database by
-- scripts/services.sh (createdb NAME) and by the tests.
CREATE SCHEMA IF NOT EXISTS dbo;

-- KHData.LogError: failed commands and their SQL, for analysis on the server.
CREATE TABLE IF NOT EXISTS dbo.KHErrorLog (
    ID serial PRIMARY KEY,
    Logged timestamp NOT NULL DEFAULT now(),
    ErrorMessage text,
    SQLText text
);

-- Run by KHData on each new connection (its failure is ignored): cancels what blocks this session.
CREATE OR REPLACE FUNCTION dbo.ky_NETSPRemoveBlockers() RETURNS void AS $$
    SELECT pg_cancel_backend(b) FROM unnest(pg_blocking_pids(pg_backend_pid())) AS b;
$$ LANGUAGE sql;

-- The network folders that the service and the uploader must reach (statement Folders).
CREATE TABLE IF NOT EXISTS dbo.SystemConfig (
    ID serial PRIMARY KEY,
    SCWPFolder varchar(500),
    PrecedentFolder varchar(500)
);
CREATE TABLE IF NOT EXISTS dbo.UNCAlias (
    ID serial PRIMARY KEY,
    UNCAlias varchar(500) NOT NULL
);

-- The uploader's settings (KHCommonControls.SharedProc): names and values of up to 100 characters.
CREATE TABLE IF NOT EXISTS dbo.ConfigurationSettings (
    SettingName varchar(100) PRIMARY KEY,
    SettingValue varchar(100)
);

-- The practice's matters, documents and their older versions (a version's file is kept apart
-- once a newer one is current), precedents (templates), brief mirrors, diary links, attachments,
-- and the log of deleted documents.
CREATE TABLE IF NOT EXISTS dbo.Matters (
    MatterUniqueID int PRIMARY KEY,
    Code varchar(50)
);
CREATE TABLE IF NOT EXISTS dbo.Documents (
    TrackReference serial PRIMARY KEY,
    MatterUniqueID int NOT NULL,
    FilePath varchar(500) NOT NULL,
    Type varchar(10) NOT NULL DEFAULT 'doc',
    CurrentVersion int NOT NULL DEFAULT 1,
    Modified timestamp NOT NULL DEFAULT now()
);
CREATE TABLE IF NOT EXISTS dbo.DocumentVersions (
    TrackReference int NOT NULL,
    Version int NOT NULL,
    FilePath varchar(500) NOT NULL,
    PRIMARY KEY (TrackReference, Version)
);
CREATE TABLE IF NOT EXISTS dbo.Precedents (
    PrecedentID serial PRIMARY KEY,
    FilePath varchar(500) NOT NULL,
    TemplatePath varchar(500) NOT NULL,
    Modified timestamp NOT NULL DEFAULT now()
);
CREATE TABLE IF NOT EXISTS dbo.Briefs (
    TrackReference int PRIMARY KEY,
    FilePath varchar(500) NOT NULL,
    BriefPath varchar(500) NOT NULL,
    Modified timestamp NOT NULL DEFAULT now()
);
CREATE TABLE IF NOT EXISTS dbo.Diary (
    DiaryID serial PRIMARY KEY,
    Subject varchar(200)
);
CREATE TABLE IF NOT EXISTS dbo.KHDiaryLink (
    DiaryID int NOT NULL,
    MatterUniqueID int NOT NULL
);
CREATE TABLE IF NOT EXISTS dbo.Attachments (
    AttachmentID serial PRIMARY KEY,
    DiaryID int NOT NULL,
    TrackReference int NOT NULL
);
CREATE TABLE IF NOT EXISTS dbo.DeletionLog (
    TrackReference int PRIMARY KEY,
    MatterUniqueID int NOT NULL,
    FilePath varchar(500) NOT NULL,
    Deleted timestamp NOT NULL DEFAULT now()
);
-- Deleted items whose files and blobs the uploader has cleared out (statement AddDeletedItem).
CREATE TABLE IF NOT EXISTS dbo.BlobStorageDeletedItems (
    TrackReference int PRIMARY KEY,
    FilePath varchar(500) NOT NULL,
    Added timestamp NOT NULL DEFAULT now()
);
-- dbo.BlobStorageTransferTable is made by the uploader itself (statement CreateTableIfNotExist).

-- Checkouts of network documents (NetworkSecurity): the handlers' names and who holds which
-- document, on which machine, at which local path, with the network file's write time.
CREATE TABLE IF NOT EXISTS dbo.Handlers (
    Handler varchar(10) PRIMARY KEY,
    HandlerName varchar(100) NOT NULL
);
CREATE TABLE IF NOT EXISTS dbo.Checkouts (
    TrackReference int PRIMARY KEY,
    Handler varchar(10) NOT NULL,
    LocalHost varchar(100),
    LocalPath varchar(500),
    LastWriteTime timestamp,
    CheckedOutAt timestamp NOT NULL DEFAULT now()
);

-- (HomeIdentifier): the document at that network path.
CREATE OR REPLACE FUNCTION dbo.ky_NETSPGetDocumentTrackreference(varchar)
RETURNS TABLE ("TrackReference" int, "CurrentVersion" int) AS $$
    SELECT TrackReference, CurrentVersion FROM dbo.Documents WHERE FilePath = $1;
$$ LANGUAGE sql;

-- A checkout as the procedures return it.
CREATE TYPE dbo.CheckoutRow AS ("TrackReference" int, "HomeIdentifier" varchar, "Handler" varchar, "HandlerName" varchar,
                                "LastWriteTime" timestamp, "LocalPath" varchar, "CheckedOutAt" timestamp);
CREATE OR REPLACE FUNCTION dbo.ky_NETSPCheckout(int) RETURNS SETOF dbo.CheckoutRow AS $$
    SELECT c.TrackReference, d.FilePath, c.Handler, COALESCE(h.HandlerName, ''), c.LastWriteTime, COALESCE(c.LocalPath, ''), c.CheckedOutAt
    FROM dbo.Checkouts c JOIN dbo.Documents d ON d.TrackReference = c.TrackReference
    LEFT JOIN dbo.Handlers h ON h.Handler = c.Handler
    WHERE c.TrackReference = $1;
$$ LANGUAGE sql;

-- (TrackReference or 0, HomeIdentifier, Handler, LastWriteTime): checks the document out to the
-- handler unless it is checked out already; either way the checkout that stands.
CREATE OR REPLACE FUNCTION dbo.ky_NETSPCheckoutDocument(int, varchar, varchar, timestamp) RETURNS SETOF dbo.CheckoutRow AS $$
    INSERT INTO dbo.Checkouts (TrackReference, Handler, LastWriteTime)
    SELECT d.TrackReference, $3, $4 FROM dbo.Documents d
    WHERE (d.TrackReference = $1 OR $1 = 0 AND d.FilePath = $2)
      AND NOT EXISTS (SELECT 1 FROM dbo.Checkouts c WHERE c.TrackReference = d.TrackReference);
    SELECT c.* FROM dbo.Documents d, dbo.ky_NETSPCheckout(d.TrackReference) c
    WHERE d.TrackReference = $1 OR $1 = 0 AND d.FilePath = $2;
$$ LANGUAGE sql;

-- (TrackReference, Handler, LocalHost, LocalPath): where the handler's checked-out copy lives.
CREATE OR REPLACE FUNCTION dbo.ky_NETSPCheckoutDocumentSetLocalPath(int, varchar, varchar, varchar) RETURNS SETOF dbo.CheckoutRow AS $$
    UPDATE dbo.Checkouts SET LocalHost = $3, LocalPath = $4 WHERE TrackReference = $1 AND Handler = $2;
    SELECT * FROM dbo.ky_NETSPCheckout($1);
$$ LANGUAGE sql;

-- (TrackReference, Handler): ends the handler's checkout.
CREATE OR REPLACE FUNCTION dbo.ky_NETSPUndoCheckout(int, varchar) RETURNS void AS $$
    DELETE FROM dbo.Checkouts WHERE TrackReference = $1 AND Handler = $2;
$$ LANGUAGE sql;

-- (TrackReference, Version): the file of that version (the current one for 0 or the current
-- number) and the document's matter and type.
CREATE OR REPLACE FUNCTION dbo.ky_NETSPGetAzureDATInfo(int, int)
RETURNS TABLE ("FilePath" varchar, "MatterUniqueID" int, "TrackReference" int, "Type" varchar, "IsCurrent" boolean, "RetrievedVersion" int) AS $$
    SELECT COALESCE(v.FilePath, d.FilePath), d.MatterUniqueID, d.TrackReference, d.Type, v.FilePath IS NULL, COALESCE(v.Version, d.CurrentVersion)
    FROM dbo.Documents d
    LEFT JOIN dbo.DocumentVersions v ON v.TrackReference = d.TrackReference AND v.Version = $2 AND $2 <> d.CurrentVersion
    WHERE d.TrackReference = $1;
$$ LANGUAGE sql;
