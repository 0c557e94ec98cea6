-- Stand-in for SQL Server, which is not to be had here: teaches a new PostgreSQL database the
-- T-SQL that cashreport's queries use. Run once on the database; stubs/ADODB rewrites the rest.
CREATE SCHEMA IF NOT EXISTS dbo;
DO $$ BEGIN EXECUTE format('ALTER DATABASE %I SET search_path = dbo, public', current_database()); END $$;
CREATE DOMAIN datetime AS timestamp;
CREATE FUNCTION isnull(anyelement, anyelement) RETURNS anyelement LANGUAGE sql IMMUTABLE
    AS 'SELECT coalesce($1, $2)';
-- convert(varchar, x, style) reaches here as convert(x, style): 101 mm/dd/yyyy, 8 hh:mi:ss.
CREATE FUNCTION convert(timestamp, integer) RETURNS text LANGUAGE sql IMMUTABLE
    AS $$ SELECT to_char($1, CASE $2 WHEN 101 THEN 'MM/DD/YYYY' WHEN 8 THEN 'HH24:MI:SS' END) $$;
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
