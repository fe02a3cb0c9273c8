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
