-- Stands in for SQL Server's own catalog and defaults: the PostgreSQL objects (schema mssql) that the
-- SQL Server stand-in's T-SQL translation relies on. Loaded by `up` as superuser; safe to run again.
CREATE SCHEMA IF NOT EXISTS mssql;

-- Latin1_General_CI_AS: case-insensitive, accent-sensitive; given to every text column the stand-in creates.
DO $$ BEGIN
  CREATE COLLATION mssql.ci (provider = icu, locale = 'und-u-ks-level2', deterministic = false);
EXCEPTION WHEN duplicate_object THEN NULL; END $$;

-- bit: 0/1 numbers, compared and summed as numbers; the stand-in reports such columns as BIT.
DO $$ BEGIN
  CREATE DOMAIN mssql.bit AS smallint;
EXCEPTION WHEN duplicate_object THEN NULL; END $$;

-- '+' joins strings.
DO $$ BEGIN
  CREATE OPERATOR mssql.+ (LEFTARG = text, RIGHTARG = text, FUNCTION = pg_catalog.textcat);
EXCEPTION WHEN duplicate_function THEN NULL; END $$;

-- Text compared with a number is read as a number, as SQL Server converts it.
DO $$ DECLARE op text; n int := 0; BEGIN
  FOREACH op IN ARRAY ARRAY['=', '<>', '<', '>', '<=', '>='] LOOP
    n := n + 1;
    EXECUTE format('CREATE OR REPLACE FUNCTION mssql.tn%s(text, numeric) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS %L', n, 'SELECT $1::numeric ' || op || ' $2');
    EXECUTE format('CREATE OR REPLACE FUNCTION mssql.nt%s(numeric, text) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS %L', n, 'SELECT $1 ' || op || ' $2::numeric');
    IF NOT EXISTS (SELECT FROM pg_operator WHERE oprname = op AND oprnamespace = 'mssql'::regnamespace AND oprleft = 'text'::regtype) THEN
      EXECUTE format('CREATE OPERATOR mssql.%s (LEFTARG = text, RIGHTARG = numeric, FUNCTION = mssql.tn%s)', op, n);
      EXECUTE format('CREATE OPERATOR mssql.%s (LEFTARG = numeric, RIGHTARG = text, FUNCTION = mssql.nt%s)', op, n);
    END IF;
  END LOOP;
END $$;

-- Each SQL Server database is a schema; the current one is the first of search_path.

CREATE OR REPLACE VIEW mssql.databases AS
  SELECT nspname::text COLLATE mssql.ci AS name, oid::int AS database_id
  FROM pg_namespace
  WHERE nspname NOT LIKE 'pg\_%' AND nspname NOT IN ('information_schema', 'mssql', 'public');

CREATE OR REPLACE VIEW mssql.tables AS
  SELECT current_schema()::text COLLATE mssql.ci AS table_catalog, 'dbo'::text COLLATE mssql.ci AS table_schema,
         c.relname::text COLLATE mssql.ci AS table_name,
         (CASE c.relkind WHEN 'v' THEN 'VIEW' ELSE 'BASE TABLE' END)::text COLLATE mssql.ci AS table_type
  FROM pg_class c
  WHERE c.relnamespace = (SELECT oid FROM pg_namespace WHERE nspname = current_schema()) AND c.relkind IN ('r', 'p', 'v');

CREATE OR REPLACE VIEW mssql.columns AS
  SELECT current_schema()::text COLLATE mssql.ci AS table_catalog, 'dbo'::text COLLATE mssql.ci AS table_schema,
         c.relname::text COLLATE mssql.ci AS table_name, a.attname::text COLLATE mssql.ci AS column_name,
         a.attnum::int AS ordinal_position, format_type(a.atttypid, a.atttypmod)::text COLLATE mssql.ci AS data_type,
         (CASE WHEN a.attnotnull THEN 'NO' ELSE 'YES' END)::text COLLATE mssql.ci AS is_nullable
  FROM pg_attribute a JOIN pg_class c ON c.oid = a.attrelid
  WHERE c.relnamespace = (SELECT oid FROM pg_namespace WHERE nspname = current_schema())
    AND c.relkind IN ('r', 'p', 'v') AND a.attnum > 0 AND NOT a.attisdropped;

CREATE OR REPLACE VIEW mssql.table_constraints AS
  SELECT current_schema()::text COLLATE mssql.ci AS constraint_catalog, 'dbo'::text COLLATE mssql.ci AS constraint_schema,
         k.conname::text COLLATE mssql.ci AS constraint_name,
         current_schema()::text COLLATE mssql.ci AS table_catalog, 'dbo'::text COLLATE mssql.ci AS table_schema,
         c.relname::text COLLATE mssql.ci AS table_name,
         (CASE k.contype WHEN 'p' THEN 'PRIMARY KEY' WHEN 'u' THEN 'UNIQUE' WHEN 'f' THEN 'FOREIGN KEY' ELSE 'CHECK' END)::text COLLATE mssql.ci AS constraint_type
  FROM pg_constraint k JOIN pg_class c ON c.oid = k.conrelid
  WHERE c.relnamespace = (SELECT oid FROM pg_namespace WHERE nspname = current_schema()) AND k.contype IN ('p', 'u', 'f', 'c');

GRANT USAGE ON SCHEMA mssql TO PUBLIC;
GRANT SELECT ON ALL TABLES IN SCHEMA mssql TO PUBLIC;
