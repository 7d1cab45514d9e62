-- STAND-IN: catalogues de SQL Server et de HANA sur PostgreSQL. Des vues sur information_schema,
-- sous les noms et colonnes que lisent les requêtes d'ADONETTools, et une fonction ucase, pour que
-- ces requêtes tournent telles quelles sur la base de test ("obsatix"."sys"."tables" s'y résout).

-- SQL Server : "<base>"."sys"."tables", "procedures", "views", "objects"
CREATE SCHEMA IF NOT EXISTS sys;
CREATE OR REPLACE VIEW sys.tables AS
    SELECT table_name AS name FROM information_schema.tables
    WHERE table_type = 'BASE TABLE' AND table_schema NOT IN ('pg_catalog', 'information_schema');
CREATE OR REPLACE VIEW sys.procedures AS
    SELECT routine_name AS name FROM information_schema.routines
    WHERE routine_type = 'PROCEDURE' AND routine_schema NOT IN ('pg_catalog', 'information_schema');
CREATE OR REPLACE VIEW sys.views AS
    SELECT table_name AS name FROM information_schema.views
    WHERE table_schema NOT IN ('pg_catalog', 'information_schema');
CREATE OR REPLACE VIEW sys.objects AS
    SELECT CAST('FN' AS varchar(2)) AS type, routine_name AS "NAME" FROM information_schema.routines
    WHERE routine_type = 'FUNCTION' AND routine_schema NOT IN ('pg_catalog', 'information_schema');

-- HANA : "SYS"."TABLES", "PROCEDURES", "FUNCTIONS", "VIEWS"
CREATE SCHEMA IF NOT EXISTS "SYS";
CREATE OR REPLACE VIEW "SYS"."TABLES" AS
    SELECT table_schema AS "SCHEMA_NAME", table_name AS "TABLE_NAME" FROM information_schema.tables
    WHERE table_type = 'BASE TABLE';
CREATE OR REPLACE VIEW "SYS"."PROCEDURES" AS
    SELECT routine_schema AS "SCHEMA_NAME", routine_name AS "PROCEDURE_NAME" FROM information_schema.routines
    WHERE routine_type = 'PROCEDURE';
CREATE OR REPLACE VIEW "SYS"."FUNCTIONS" AS
    SELECT routine_schema AS "SCHEMA_NAME", routine_name AS "FUNCTION_NAME" FROM information_schema.routines
    WHERE routine_type = 'FUNCTION';
CREATE OR REPLACE VIEW "SYS"."VIEWS" AS
    SELECT table_schema AS "SCHEMA_NAME", table_name AS "VIEW_NAME" FROM information_schema.views;

-- HANA : PUBLIC.TABLES, PUBLIC.TABLE_COLUMNS et UCASE(), lus sans guillemets par HANARestoreCase
CREATE OR REPLACE VIEW public.tables AS
    SELECT "TABLE_NAME" AS table_name FROM "SYS"."TABLES" WHERE "SCHEMA_NAME" = 'public';
CREATE OR REPLACE VIEW public.table_columns AS
    SELECT table_name, column_name FROM information_schema.columns WHERE table_schema = 'public';
CREATE OR REPLACE FUNCTION ucase(text) RETURNS text AS 'SELECT upper($1)' LANGUAGE sql IMMUTABLE;
