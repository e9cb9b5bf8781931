-- The SQL Server objects that the shop's queries read, made in PostgreSQL for the SQL Server
-- stand-in. A database of the SQL Server instance (such as NETTRADE) is a schema here.
CREATE OR REPLACE FUNCTION getdate() RETURNS timestamp LANGUAGE sql AS 'SELECT localtimestamp';
CREATE SCHEMA IF NOT EXISTS sys;
CREATE OR REPLACE VIEW sys.databases AS SELECT upper(nspname)::text AS name FROM pg_namespace;
CREATE OR REPLACE VIEW sysobjects AS
  SELECT c.relowner::int AS uid, 'U'::text AS type, upper(c.relname)::text AS name
  FROM pg_class c WHERE c.relkind IN ('r', 'p');
