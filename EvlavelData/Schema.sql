-- The Evlavel database that ComponentLogon reads, for PostgreSQL (which stands in for SQL Server).
CREATE SCHEMA IF NOT EXISTS dbo;

CREATE TABLE IF NOT EXISTS dbo."CK" ("CK" varchar(200) NOT NULL);

CREATE TABLE IF NOT EXISTS dbo."Handlers" (
    "Handler" varchar(10) PRIMARY KEY,
    "Password" varchar(200) NOT NULL,
    "Active" varchar(200) NOT NULL,
    "Supervisor" varchar(200) NOT NULL,
    "BitWiseID" bigint NOT NULL
);

CREATE OR REPLACE FUNCTION dbo."ky_NETGetCK"() RETURNS TABLE ("CK" varchar) AS $$
    SELECT "CK" FROM dbo."CK";
$$ LANGUAGE sql;

CREATE OR REPLACE FUNCTION dbo."ky_NETGetHandlerLogon"(handler varchar(10))
RETURNS TABLE ("Password" varchar, "Active" varchar, "Supervisor" varchar, "BitWiseID" bigint) AS $$
    SELECT "Password", "Active", "Supervisor", "BitWiseID" FROM dbo."Handlers" WHERE "Handler" = handler;
$$ LANGUAGE sql;
