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
