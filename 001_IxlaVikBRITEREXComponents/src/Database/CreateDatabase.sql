-- The head of the SQL Server script that the build keeps in SQL_SCRIPT of BRITEREXEmpty.mdb, before
-- BRITEREX.sql: CSession.CreateSQLDatabase runs it on the server, one GO-separated batch at a time.
IF EXISTS (SELECT name FROM master.dbo.sysdatabases WHERE name = N'BRITEREX') DROP DATABASE BRITEREX
GO
CREATE DATABASE BRITEREX
GO
USE BRITEREX
GO
