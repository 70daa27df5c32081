' A small stand-in for SQL Server (which can't be had here): it speaks TDS to the program's SqlClient and
' hands the SQL to PostgreSQL 15. This file holds the functions, operators and types created in each database
' on first use, so that T-SQL runs there unchanged where PostgreSQL allows it.
Public Module PgHelpers
    ''' <summary>
    ''' DATEADD parts not listed here, such as quarter, dayofyear or millisecond, all fall through
    ''' to days, whereas SQL Server honours them. CONVERT to date knows only styles 103 and 104 and
    ''' casts text of any other style directly. FORMAT maps only the letter pairs shown, so other
    ''' .NET format letters reach to_char unchanged. ISNULL takes the common type of both arguments
    ''' and does not cut the second one to the first one's length, as SQL Server does.
    ''' </summary>
    Public Const Sql As String = "
-- SUM of int gives int as in SQL Server (PostgreSQL: bigint): public is searched before pg_catalog
SET search_path = public, pg_catalog;
DO $$ BEGIN EXECUTE format('ALTER DATABASE %I SET search_path = public, pg_catalog', current_database()); END $$;
CREATE AGGREGATE sum(integer) (SFUNC = int4pl, STYPE = integer);
-- SQRT gives float
CREATE FUNCTION sqrt(numeric) RETURNS double precision LANGUAGE sql IMMUTABLE AS 'SELECT pg_catalog.sqrt($1::double precision)';

-- bit is boolean; 0/1 compare with and add to integers, and integers may be stored into bit columns
UPDATE pg_cast SET castcontext = 'a' WHERE castsource = 'integer'::regtype AND casttarget = 'boolean'::regtype;
CREATE FUNCTION tsql_bool_eq_int(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 = ($2 <> 0)';
CREATE FUNCTION tsql_bool_ne_int(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 <> ($2 <> 0)';
CREATE FUNCTION tsql_int_eq_bool(integer, boolean) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $2 = ($1 <> 0)';
CREATE OPERATOR = (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = tsql_bool_eq_int);
CREATE OPERATOR <> (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = tsql_bool_ne_int);
CREATE OPERATOR = (LEFTARG = integer, RIGHTARG = boolean, FUNCTION = tsql_int_eq_bool);
CREATE FUNCTION tsql_int_add_bool(integer, boolean) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT $1 + $2::integer';
CREATE FUNCTION tsql_bool_add_int(boolean, integer) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT $1::integer + $2';
CREATE FUNCTION tsql_num_add_bool(numeric, boolean) RETURNS numeric LANGUAGE sql IMMUTABLE AS 'SELECT $1 + $2::integer';
CREATE OPERATOR + (LEFTARG = integer, RIGHTARG = boolean, FUNCTION = tsql_int_add_bool);
CREATE OPERATOR + (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = tsql_bool_add_int);
CREATE OPERATOR + (LEFTARG = numeric, RIGHTARG = boolean, FUNCTION = tsql_num_add_bool);

-- text compared with an integer converts the text, as SQL Server does (CASE … THEN '5' … END = 1)
CREATE FUNCTION tsql_text_eq_int(text, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1::integer = $2';
CREATE FUNCTION tsql_int_eq_text(integer, text) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 = $2::integer';
CREATE OPERATOR = (LEFTARG = text, RIGHTARG = integer, FUNCTION = tsql_text_eq_int);
CREATE OPERATOR = (LEFTARG = integer, RIGHTARG = text, FUNCTION = tsql_int_eq_text);

-- text + text concatenates, NULL if either side is NULL
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);

-- ISNULL returns its first argument's type
CREATE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible LANGUAGE sql IMMUTABLE AS 'SELECT COALESCE($1, $2)';
CREATE FUNCTION isnull(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT COALESCE($1, $2 <> 0)';

CREATE FUNCTION getdate() RETURNS timestamp LANGUAGE sql STABLE AS 'SELECT localtimestamp(3)';

-- DATEADD(dd, n, d): the stand-in quotes the date part
CREATE FUNCTION dateadd(text, integer, timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$
  SELECT $3 + $2 * CASE lower($1)
    WHEN 'year' THEN interval '1 year' WHEN 'yy' THEN interval '1 year' WHEN 'yyyy' THEN interval '1 year'
    WHEN 'month' THEN interval '1 month' WHEN 'mm' THEN interval '1 month' WHEN 'm' THEN interval '1 month'
    WHEN 'week' THEN interval '7 days' WHEN 'wk' THEN interval '7 days' WHEN 'ww' THEN interval '7 days'
    WHEN 'hour' THEN interval '1 hour' WHEN 'hh' THEN interval '1 hour'
    WHEN 'minute' THEN interval '1 minute' WHEN 'mi' THEN interval '1 minute' WHEN 'n' THEN interval '1 minute'
    WHEN 'second' THEN interval '1 second' WHEN 'ss' THEN interval '1 second' WHEN 's' THEN interval '1 second'
    ELSE interval '1 day' END $$;

-- FORMAT(date, 'dd.MM.yyyy') with .NET format letters
CREATE FUNCTION format(timestamp, text) RETURNS text LANGUAGE sql IMMUTABLE AS $$
  SELECT to_char($1, replace(replace(replace(replace(replace(replace($2, 'yyyy', 'YYYY'), 'yy', 'YY'), 'dd', 'DD'), 'HH', 'HH24'), 'mm', 'MI'), 'ss', 'SS')) $$;

-- CONVERT(date, x, style): the stand-in rewrites it to tsql_date(x, style); 104 is dd.mm.yyyy
CREATE FUNCTION tsql_date(text, integer) RETURNS date LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE $2 WHEN 104 THEN to_date($1, 'DD.MM.YYYY') WHEN 103 THEN to_date($1, 'DD/MM/YYYY') ELSE $1::date END $$;
CREATE FUNCTION tsql_date(timestamp, integer) RETURNS date LANGUAGE sql IMMUTABLE AS 'SELECT $1::date';

-- geometry points: GEO.STX / GEO.STY are fields (the stand-in writes (GEO).STX); geometry::Point(x, y, srid)
CREATE TYPE geometry AS (stx double precision, sty double precision, srid integer);
CREATE FUNCTION geometry_point(double precision, double precision, integer) RETURNS geometry LANGUAGE sql IMMUTABLE
  AS 'SELECT ROW($1, $2, $3)::geometry';

-- after rows with explicit identity values (SET IDENTITY_INSERT … OFF, end of a script): continue after the highest
CREATE FUNCTION tsql_sync_identities() RETURNS void LANGUAGE plpgsql AS $$
DECLARE r record;
BEGIN
  FOR r IN SELECT c.relname, a.attname FROM pg_attribute a JOIN pg_class c ON c.oid = a.attrelid
           JOIN pg_namespace n ON n.oid = c.relnamespace WHERE a.attidentity <> '' AND n.nspname = 'public' LOOP
    EXECUTE format('SELECT setval(pg_get_serial_sequence(%L, %L), COALESCE((SELECT max(%I) FROM %I), 0) + 1, false)',
                   r.relname, r.attname, r.attname, r.relname);
  END LOOP;
END $$;
"
End Module
