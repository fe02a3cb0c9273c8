-- The program's database for PostgreSQL, standing in for its SQL Server database: the dbo schema
-- with the tables and functions that the jobs read. Applied to a new database by
-- scripts/services.sh (createdb NAME) and by the tests.
CREATE SCHEMA IF NOT EXISTS dbo;
