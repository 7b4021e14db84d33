-- SQL Server stand-in (stub): schema sys with the catalog views and the function that the SQL Server
-- Search Tool's queries name, over pg_catalog, for the user's objects in schema dbo: tables U, views V,
-- procedures P (a procedure, or a function that is not a trigger function) and triggers TR.
-- Names and types are citext, so they compare ignoring case as SQL Server's default collation does.
CREATE EXTENSION IF NOT EXISTS citext SCHEMA public;
CREATE SCHEMA IF NOT EXISTS dbo;
DROP SCHEMA IF EXISTS sys CASCADE;
CREATE SCHEMA sys;

CREATE VIEW sys.all_objects AS
SELECT c.oid::bigint AS object_id, c.relname::citext AS name, c.relnamespace::bigint AS schema_id,
       (CASE c.relkind WHEN 'v' THEN 'V' ELSE 'U' END)::citext AS type, 0 AS is_ms_shipped,
       CASE c.relkind WHEN 'v' THEN format(E'CREATE VIEW %I.%I AS\n%s', n.nspname, c.relname, pg_get_viewdef(c.oid, true)) END AS definition
  FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace
 WHERE n.nspname = 'dbo' AND c.relkind IN ('r', 'p', 'v')
UNION ALL
SELECT p.oid::bigint, p.proname::citext, p.pronamespace::bigint, 'P'::citext, 0, pg_get_functiondef(p.oid)
  FROM pg_proc p JOIN pg_namespace n ON n.oid = p.pronamespace
 WHERE n.nspname = 'dbo' AND p.prokind IN ('f', 'p') AND p.prorettype <> 'trigger'::regtype
UNION ALL
SELECT t.oid::bigint, t.tgname::citext, c.relnamespace::bigint, 'TR'::citext, 0,
       pg_get_triggerdef(t.oid, true) || E';\n' || pg_get_functiondef(t.tgfoid)
  FROM pg_trigger t JOIN pg_class c ON c.oid = t.tgrelid JOIN pg_namespace n ON n.oid = c.relnamespace
 WHERE n.nspname = 'dbo' AND NOT t.tgisinternal;

CREATE VIEW sys.objects AS SELECT object_id, name, schema_id, type, is_ms_shipped FROM sys.all_objects;
CREATE VIEW sys.sysobjects AS SELECT object_id AS id, name, type AS xtype FROM sys.all_objects;
CREATE VIEW sys.all_views AS SELECT object_id, name, schema_id, type FROM sys.all_objects WHERE type = 'V';
CREATE VIEW sys.all_sql_modules AS SELECT object_id, definition FROM sys.all_objects WHERE definition IS NOT NULL;
CREATE VIEW sys.sql_modules AS SELECT object_id, definition FROM sys.all_sql_modules;
CREATE VIEW sys.syscomments AS SELECT object_id AS id, definition AS text FROM sys.all_sql_modules;

CREATE VIEW sys.columns AS
SELECT a.attrelid::bigint AS object_id, a.attname::citext AS name, a.attnum::int AS column_id, a.attidentity <> '' AS is_identity
  FROM pg_attribute a WHERE a.attnum > 0 AND NOT a.attisdropped;

CREATE VIEW sys.index_columns AS
SELECT i.indrelid::bigint AS object_id, i.indexrelid::bigint AS index_id, k.column_id::int AS column_id
  FROM pg_index i CROSS JOIN LATERAL unnest(i.indkey::int2[]) AS k(column_id) WHERE k.column_id > 0;

CREATE FUNCTION sys.schema_name(schema_id bigint) RETURNS text LANGUAGE sql STABLE
    AS 'SELECT nspname::text FROM pg_namespace WHERE oid = schema_id::oid';

-- N'...' is bpchar here: its comparison with a name ignores case too.
CREATE FUNCTION sys.citext_eq_bpchar(public.citext, bpchar) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 = $2::public.citext';
CREATE OPERATOR sys.= (LEFTARG = public.citext, RIGHTARG = bpchar, FUNCTION = sys.citext_eq_bpchar);
