-- SQL Server stand-in (not SQL Server): PostgreSQL compatibility functions, operators and catalog
-- views that the T-SQL executor (Tsql*.vb) relies on. Loaded once into database taltenix before schema.sql.
-- Names: company DB TALTENIX -> schema taltenix, system DB [<db>SYSTEM].TALTENIX -> taltenix_sys, dbo -> public.
SET client_min_messages = warning;
CREATE EXTENSION IF NOT EXISTS citext;
CREATE SCHEMA IF NOT EXISTS taltenix;
CREATE SCHEMA IF NOT EXISTS taltenix_sys;
CREATE SCHEMA IF NOT EXISTS erp;
CREATE SCHEMA IF NOT EXISTS sys;

-- string + string (NULL + x gives NULL, as CONCAT_NULL_YIELDS_NULL)
CREATE OR REPLACE FUNCTION public.tsql_plus(text, text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1 || $2';
DROP OPERATOR IF EXISTS public.+ (text, text);
CREATE OPERATOR public.+ (LEFTARG = text, RIGHTARG = text, FUNCTION = public.tsql_plus);

-- CAST(x AS bit) gives boolean; T-SQL compares it with 1/0
CREATE OR REPLACE FUNCTION public.tsql_bool_eq(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 = ($2 <> 0)';
CREATE OR REPLACE FUNCTION public.tsql_bool_ne(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 <> ($2 <> 0)';
DROP OPERATOR IF EXISTS public.= (boolean, integer);
DROP OPERATOR IF EXISTS public.<> (boolean, integer);
CREATE OPERATOR public.= (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = public.tsql_bool_eq);
CREATE OPERATOR public.<> (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = public.tsql_bool_ne);

-- CAST(x AS int) truncates in T-SQL (PostgreSQL rounds)
CREATE OR REPLACE FUNCTION public.tsql_int(integer) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT $1';
CREATE OR REPLACE FUNCTION public.tsql_int(smallint) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT $1::integer';
CREATE OR REPLACE FUNCTION public.tsql_int(bigint) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT $1::integer';
CREATE OR REPLACE FUNCTION public.tsql_int(numeric) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT trunc($1)::integer';
CREATE OR REPLACE FUNCTION public.tsql_int(double precision) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT trunc($1)::integer';
CREATE OR REPLACE FUNCTION public.tsql_int(boolean) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT $1::integer';
CREATE OR REPLACE FUNCTION public.tsql_int(text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT trim($1)::numeric::integer';

-- TRY_CAST / TRY_CONVERT: tsql_try(text, NULL::type)
CREATE OR REPLACE FUNCTION public.tsql_try(v text, soort anyelement) RETURNS anyelement LANGUAGE plpgsql STABLE AS $$
DECLARE r soort%TYPE;
BEGIN
  IF v IS NULL THEN RETURN NULL; END IF;
  EXECUTE format('SELECT %L::%s', trim(v), pg_typeof(soort)) INTO r;
  RETURN r;
EXCEPTION WHEN others THEN RETURN NULL;
END $$;

-- dates
-- GETDATE() is a SQL Server datetime: 1/300 second steps, so what it stores compares equal to what the client reads back
CREATE OR REPLACE FUNCTION public.getdate() RETURNS timestamp(3) LANGUAGE sql STABLE AS $$SELECT (date_trunc('second', statement_timestamp()) + round(extract(microseconds FROM statement_timestamp())::numeric % 1000000 * 0.0003) / 300 * interval '1 second')::timestamp(3)$$;
CREATE OR REPLACE FUNCTION public.tsql_interval(unit text, n double precision) RETURNS interval LANGUAGE sql IMMUTABLE AS $$
SELECT CASE lower(unit)
  WHEN 'year' THEN make_interval(years => trunc(n)::int) WHEN 'yy' THEN make_interval(years => trunc(n)::int) WHEN 'yyyy' THEN make_interval(years => trunc(n)::int)
  WHEN 'quarter' THEN make_interval(months => 3 * trunc(n)::int) WHEN 'qq' THEN make_interval(months => 3 * trunc(n)::int)
  WHEN 'month' THEN make_interval(months => trunc(n)::int) WHEN 'mm' THEN make_interval(months => trunc(n)::int) WHEN 'm' THEN make_interval(months => trunc(n)::int)
  WHEN 'week' THEN make_interval(weeks => trunc(n)::int) WHEN 'wk' THEN make_interval(weeks => trunc(n)::int) WHEN 'ww' THEN make_interval(weeks => trunc(n)::int)
  WHEN 'hour' THEN make_interval(hours => trunc(n)::int) WHEN 'hh' THEN make_interval(hours => trunc(n)::int)
  WHEN 'minute' THEN make_interval(mins => trunc(n)::int) WHEN 'mi' THEN make_interval(mins => trunc(n)::int) WHEN 'n' THEN make_interval(mins => trunc(n)::int)
  WHEN 'second' THEN make_interval(secs => trunc(n)) WHEN 'ss' THEN make_interval(secs => trunc(n)) WHEN 's' THEN make_interval(secs => trunc(n))
  WHEN 'millisecond' THEN make_interval(secs => trunc(n) / 1000.0) WHEN 'ms' THEN make_interval(secs => trunc(n) / 1000.0)
  ELSE make_interval(days => trunc(n)::int) END $$;
CREATE OR REPLACE FUNCTION public.dateadd(unit text, n double precision, d timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS 'SELECT $3 + public.tsql_interval($1, $2)';
CREATE OR REPLACE FUNCTION public.dateadd(unit text, n double precision, d date) RETURNS date LANGUAGE sql IMMUTABLE AS 'SELECT ($3 + public.tsql_interval($1, $2))::date';
-- a date sent as an untyped parameter (a NULL DateTime?) or as text: T-SQL converts it to datetime
CREATE OR REPLACE FUNCTION public.dateadd(unit text, n double precision, d text) RETURNS timestamp LANGUAGE sql IMMUTABLE AS 'SELECT $3::timestamp + public.tsql_interval($1, $2)';
CREATE OR REPLACE FUNCTION public.datepart(unit text, d timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
SELECT CASE lower(unit)
  WHEN 'year' THEN extract(year FROM d) WHEN 'yy' THEN extract(year FROM d) WHEN 'yyyy' THEN extract(year FROM d)
  WHEN 'quarter' THEN extract(quarter FROM d) WHEN 'qq' THEN extract(quarter FROM d)
  WHEN 'month' THEN extract(month FROM d) WHEN 'mm' THEN extract(month FROM d) WHEN 'm' THEN extract(month FROM d)
  WHEN 'dayofyear' THEN extract(doy FROM d) WHEN 'dy' THEN extract(doy FROM d) WHEN 'y' THEN extract(doy FROM d)
  WHEN 'week' THEN ((extract(doy FROM d)::int + extract(dow FROM date_trunc('year', d))::int - 1) / 7 + 1) WHEN 'wk' THEN ((extract(doy FROM d)::int + extract(dow FROM date_trunc('year', d))::int - 1) / 7 + 1)
  WHEN 'iso_week' THEN extract(week FROM d) WHEN 'isowk' THEN extract(week FROM d)
  WHEN 'weekday' THEN extract(dow FROM d) + 1 WHEN 'dw' THEN extract(dow FROM d) + 1
  WHEN 'hour' THEN extract(hour FROM d) WHEN 'hh' THEN extract(hour FROM d)
  WHEN 'minute' THEN extract(minute FROM d) WHEN 'mi' THEN extract(minute FROM d)
  WHEN 'second' THEN trunc(extract(second FROM d)) WHEN 'ss' THEN trunc(extract(second FROM d))
  WHEN 'millisecond' THEN trunc(extract(milliseconds FROM d))::int % 1000
  ELSE extract(day FROM d) END::integer $$;
CREATE OR REPLACE FUNCTION public.datediff(unit text, a timestamp, b timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
SELECT CASE
  WHEN lower(unit) IN ('year', 'yy', 'yyyy') THEN extract(year FROM b) - extract(year FROM a)
  WHEN lower(unit) IN ('quarter', 'qq') THEN (extract(year FROM b) - extract(year FROM a)) * 4 + extract(quarter FROM b) - extract(quarter FROM a)
  WHEN lower(unit) IN ('month', 'mm', 'm') THEN (extract(year FROM b) - extract(year FROM a)) * 12 + extract(month FROM b) - extract(month FROM a)
  WHEN lower(unit) IN ('week', 'wk', 'ww') THEN ((b::date - extract(dow FROM b)::int) - (a::date - extract(dow FROM a)::int)) / 7
  WHEN lower(unit) IN ('hour', 'hh') THEN extract(epoch FROM date_trunc('hour', b) - date_trunc('hour', a)) / 3600
  WHEN lower(unit) IN ('minute', 'mi', 'n') THEN extract(epoch FROM date_trunc('minute', b) - date_trunc('minute', a)) / 60
  WHEN lower(unit) IN ('second', 'ss', 's') THEN extract(epoch FROM date_trunc('second', b) - date_trunc('second', a))
  WHEN lower(unit) IN ('millisecond', 'ms') THEN extract(epoch FROM b - a) * 1000
  ELSE b::date - a::date END::integer $$;
CREATE OR REPLACE FUNCTION public.year(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT extract(year FROM $1)::integer';
CREATE OR REPLACE FUNCTION public.month(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT extract(month FROM $1)::integer';
CREATE OR REPLACE FUNCTION public.day(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT extract(day FROM $1)::integer';
CREATE OR REPLACE FUNCTION public.eomonth(d timestamp, n integer DEFAULT 0) RETURNS date LANGUAGE sql IMMUTABLE AS
  $$SELECT (date_trunc('month', d) + make_interval(months => n + 1) - interval '1 day')::date$$;
CREATE OR REPLACE FUNCTION public.datetimefromparts(y int, m int, d int, h int, mi int, s int, ms int) RETURNS timestamp LANGUAGE sql IMMUTABLE AS
  'SELECT make_timestamp(y, m, d, h, mi, s + ms / 1000.0)';
-- CONVERT(nvarchar, date, style)
CREATE OR REPLACE FUNCTION public.tsql_datumtekst(d timestamp, stijl integer) RETURNS text LANGUAGE sql IMMUTABLE AS $$
SELECT to_char(d, CASE stijl
  WHEN 1 THEN 'MM/DD/YY' WHEN 101 THEN 'MM/DD/YYYY' WHEN 3 THEN 'DD/MM/YY' WHEN 103 THEN 'DD/MM/YYYY'
  WHEN 4 THEN 'DD.MM.YY' WHEN 104 THEN 'DD.MM.YYYY' WHEN 5 THEN 'DD-MM-YY' WHEN 105 THEN 'DD-MM-YYYY'
  WHEN 8 THEN 'HH24:MI:SS' WHEN 108 THEN 'HH24:MI:SS' WHEN 112 THEN 'YYYYMMDD' WHEN 23 THEN 'YYYY-MM-DD'
  WHEN 20 THEN 'YYYY-MM-DD HH24:MI:SS' WHEN 120 THEN 'YYYY-MM-DD HH24:MI:SS' WHEN 21 THEN 'YYYY-MM-DD HH24:MI:SS.MS'
  WHEN 121 THEN 'YYYY-MM-DD HH24:MI:SS.MS' WHEN 126 THEN 'YYYY-MM-DD"T"HH24:MI:SS.MS' ELSE 'YYYY-MM-DD HH24:MI:SS' END) $$;

-- FORMAT(value, .NET pattern[, culture])
CREATE OR REPLACE FUNCTION public.tsql_format(d timestamp, patroon text, cultuur text DEFAULT NULL) RETURNS text LANGUAGE sql IMMUTABLE AS $$
SELECT to_char(d, replace(replace(replace(replace(replace(replace(replace(replace(replace(patroon,
  'yyyy', 'YYYY'), 'yy', 'YY'), 'HH', 'HH24'), 'hh', 'HH12'), 'mm', 'MI'), 'ss', 'SS'), 'dd', 'DD'), 'fff', 'MS'), 'tt', 'AM')) $$;
CREATE OR REPLACE FUNCTION public.tsql_format(v numeric, patroon text, cultuur text DEFAULT NULL) RETURNS text LANGUAGE plpgsql IMMUTABLE AS $$
DECLARE s text; dec int; pt text := coalesce(patroon, ''); nl boolean := coalesce(lower(cultuur), '') LIKE 'nl%' OR lower(coalesce(cultuur, '')) LIKE 'fr%' OR lower(coalesce(cultuur, '')) LIKE 'de%';
BEGIN
  IF v IS NULL THEN RETURN NULL; END IF;
  IF pt ~* '^[NF][0-9]*$' THEN
    dec := coalesce(nullif(substr(pt, 2), '')::int, 2);
    s := to_char(round(v, dec), CASE WHEN upper(left(pt, 1)) = 'N' THEN 'FM999G999G999G999G990' ELSE 'FM999999999999990' END || CASE WHEN dec > 0 THEN 'D' || repeat('0', dec) ELSE '' END);
  ELSE
    dec := coalesce(length(substring(pt FROM '\.([0#]+)')), 0);
    s := round(v, dec)::text;
    IF position('#' IN pt) > 0 AND position('.' IN s) > 0 AND substring(pt FROM '\.(0*)') = '' THEN s := rtrim(rtrim(s, '0'), '.'); END IF;
    IF position(',' IN pt) > 0 THEN s := to_char(round(v, dec), 'FM999G999G999G999G990' || CASE WHEN dec > 0 THEN 'D' || repeat('0', dec) ELSE '' END); END IF;
  END IF;
  IF nl THEN s := translate(s, '.,', ',.'); END IF;
  RETURN s;
END $$;
CREATE OR REPLACE FUNCTION public.tsql_format(v double precision, patroon text, cultuur text DEFAULT NULL) RETURNS text LANGUAGE sql IMMUTABLE AS
  'SELECT public.tsql_format($1::numeric, $2, $3)';

-- strings
CREATE OR REPLACE FUNCTION public.len(text) RETURNS integer LANGUAGE sql IMMUTABLE AS $$SELECT length(rtrim($1, ' '))$$;
-- LTRIM/RTRIM of a number trim its text (T-SQL converts implicitly)
CREATE OR REPLACE FUNCTION public.ltrim(integer) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1::text';
CREATE OR REPLACE FUNCTION public.rtrim(integer) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1::text';
CREATE OR REPLACE FUNCTION public.datalength(text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT 2 * length($1)';
CREATE OR REPLACE FUNCTION public.datalength(bytea) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT octet_length($1)';
CREATE OR REPLACE FUNCTION public.charindex(zoek text, tekst text, start integer DEFAULT 1) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
SELECT CASE WHEN strpos(lower(substr(tekst, greatest(start, 1))), lower(zoek)) = 0 THEN 0
  ELSE strpos(lower(substr(tekst, greatest(start, 1))), lower(zoek)) + greatest(start, 1) - 1 END $$;
CREATE OR REPLACE FUNCTION public.stuff(s text, start integer, n integer, r text) RETURNS text LANGUAGE sql IMMUTABLE AS
  $$SELECT CASE WHEN start < 1 OR start > length(s) THEN NULL ELSE overlay(s PLACING coalesce(r, '') FROM start FOR n) END$$;
CREATE OR REPLACE FUNCTION public.quotename(s text, q text DEFAULT '[') RETURNS text LANGUAGE sql IMMUTABLE AS $$
SELECT CASE WHEN q = '"' THEN '"' || replace(s, '"', '""') || '"' WHEN q = '''' THEN '''' || replace(s, '''', '''''') || ''''
  ELSE '[' || replace(s, ']', ']]') || ']' END $$;
CREATE OR REPLACE FUNCTION public.json_value(j text, pad text) RETURNS text LANGUAGE sql IMMUTABLE AS
  $$SELECT jsonb_path_query_first(j::jsonb, pad::jsonpath) #>> '{}'$$;
CREATE OR REPLACE FUNCTION public.round(double precision, integer) RETURNS double precision LANGUAGE sql IMMUTABLE AS 'SELECT round($1::numeric, $2)::double precision';
CREATE OR REPLACE FUNCTION public.round(numeric, integer, integer) RETURNS numeric LANGUAGE sql IMMUTABLE AS 'SELECT CASE WHEN $3 <> 0 THEN trunc($1, $2) ELSE round($1, $2) END';
CREATE OR REPLACE FUNCTION public.round(double precision, integer, integer) RETURNS double precision LANGUAGE sql IMMUTABLE AS 'SELECT public.round($1::numeric, $2, $3)::double precision';

-- T-SQL LIKE (case-insensitive, [..] classes): a ~~~ b, a !~~~ b
CREATE OR REPLACE FUNCTION public.tsql_like_re(p text) RETURNS text LANGUAGE plpgsql IMMUTABLE STRICT AS $$
DECLARE r text := '^'; i int := 1; n int := length(p); c text; j int;
BEGIN
  WHILE i <= n LOOP
    c := substr(p, i, 1);
    IF c = '%' THEN r := r || '.*';
    ELSIF c = '_' THEN r := r || '.';
    ELSIF c = '[' THEN
      j := strpos(substr(p, i + 1), ']');
      IF j = 0 THEN r := r || '\['; ELSE
        IF j = 1 AND substr(p, i + 2, 1) = ']' THEN j := 2; END IF;
        c := substr(p, i + 1, j - 1);
        r := r || '[' || CASE WHEN left(c, 1) = '^' THEN '^' || replace(substr(c, 2), '\', '\\') ELSE replace(replace(c, '\', '\\'), '[', '\[') END || ']';
        i := i + j;
      END IF;
    ELSIF c ~ '[\\.^$|?*+(){}]' THEN r := r || '\' || c;
    ELSE r := r || c;
    END IF;
    i := i + 1;
  END LOOP;
  RETURN r || '$';
END $$;
CREATE OR REPLACE FUNCTION public.tsql_like(a text, p text) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 ~* public.tsql_like_re($2)';
CREATE OR REPLACE FUNCTION public.tsql_notlike(a text, p text) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT NOT ($1 ~* public.tsql_like_re($2))';
DROP OPERATOR IF EXISTS public.~~~ (text, text);
DROP OPERATOR IF EXISTS public.!~~~ (text, text);
CREATE OPERATOR public.~~~ (LEFTARG = text, RIGHTARG = text, FUNCTION = public.tsql_like);
CREATE OPERATOR public.!~~~ (LEFTARG = text, RIGHTARG = text, FUNCTION = public.tsql_notlike);

-- identity of the last insert in this session
CREATE OR REPLACE FUNCTION public.scope_identity() RETURNS numeric LANGUAGE plpgsql VOLATILE AS $$
BEGIN RETURN lastval(); EXCEPTION WHEN others THEN RETURN NULL; END $$;

-- databases: DEMO and DEMOSYSTEM are schemas taltenix and taltenix_sys; every other database X and XSYSTEM (made by
-- RESTORE DATABASE) are schemas tx_x and tx_x_sys; master, tempdb, model and msdb use DEMO's (as TsqlVertaler.Schema)
CREATE OR REPLACE FUNCTION public.tsql_schema(db text) RETURNS text LANGUAGE sql IMMUTABLE AS $$
SELECT CASE WHEN b IN ('', 'demo', 'master', 'tempdb', 'model', 'msdb') THEN 'taltenix' ELSE 'tx_' || regexp_replace(b, '[^a-z0-9_]', '_', 'g') END
  || CASE WHEN s THEN '_sys' ELSE '' END
FROM (SELECT lower(coalesce(db, '')) ~ 'system$' AS s, regexp_replace(lower(coalesce(db, '')), 'system$', '') AS b) AS x $$;
CREATE TABLE IF NOT EXISTS public.tsql_database (database_id integer PRIMARY KEY, name citext NOT NULL UNIQUE, create_date timestamp NOT NULL DEFAULT localtimestamp);
INSERT INTO public.tsql_database (database_id, name) VALUES (5, 'DEMO'), (6, 'DEMOSYSTEM') ON CONFLICT DO NOTHING;

-- names: a T-SQL object name ('TALTENIX.x', '[db].TALTENIX.x', 'tempdb..#t') for the session database -> schema, table
CREATE OR REPLACE FUNCTION public.tsql_delen(naam text, db text, OUT schema_naam text, OUT tabel text) LANGUAGE plpgsql IMMUTABLE AS $$
DECLARE d text[]; n int; s text; dbn text := coalesce(db, '');
BEGIN
  d := string_to_array(regexp_replace(coalesce(naam, ''), '[\[\]"]', '', 'g'), '.');
  n := coalesce(array_length(d, 1), 0);
  IF n = 0 THEN RETURN; END IF;
  tabel := lower(d[n]);
  s := CASE WHEN n >= 2 THEN lower(d[n - 1]) ELSE '' END;
  IF n >= 3 AND d[n - 2] <> '' THEN dbn := d[n - 2]; END IF;
  IF left(tabel, 1) = '#' THEN schema_naam := 'pg_temp'; RETURN; END IF;
  schema_naam := CASE WHEN s = 'taltenix' THEN public.tsql_schema(dbn)
                      WHEN s IN ('', 'dbo') THEN 'public' ELSE s END;
END $$;
CREATE OR REPLACE FUNCTION public.object_id(naam text, soort text DEFAULT NULL, db text DEFAULT NULL) RETURNS integer LANGUAGE plpgsql STABLE AS $$
DECLARE s text; t text; o oid;
BEGIN
  SELECT schema_naam, tabel INTO s, t FROM public.tsql_delen(naam, coalesce(db, current_setting('tsql.db', true)));
  IF t IS NULL THEN RETURN NULL; END IF;
  IF upper(coalesce(soort, '')) IN ('P', 'FN', 'IF', 'TF') THEN
    SELECT p.oid INTO o FROM pg_proc p JOIN pg_namespace n ON n.oid = p.pronamespace WHERE n.nspname = s AND lower(p.proname) = t LIMIT 1;
    RETURN o::bigint::integer;
  END IF;
  SELECT c.oid INTO o FROM pg_class c WHERE c.oid = to_regclass(format('%I.%I', s, t))
    AND (soort IS NULL OR (upper(soort) = 'U' AND c.relkind IN ('r', 'p')) OR (upper(soort) = 'V' AND c.relkind IN ('v', 'm')) OR upper(soort) NOT IN ('U', 'V'));
  IF o IS NULL AND soort IS NULL THEN
    SELECT p.oid INTO o FROM pg_proc p JOIN pg_namespace n ON n.oid = p.pronamespace WHERE n.nspname = s AND lower(p.proname) = t LIMIT 1;
  END IF;
  RETURN o::bigint::integer;
END $$;
CREATE OR REPLACE FUNCTION public.tsql_typeid(t oid) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
SELECT CASE format_type(t, NULL) WHEN 'integer' THEN 56 WHEN 'bigint' THEN 127 WHEN 'smallint' THEN 52 WHEN 'boolean' THEN 104
  WHEN 'double precision' THEN 62 WHEN 'real' THEN 59 WHEN 'numeric' THEN 106 WHEN 'date' THEN 40
  WHEN 'time without time zone' THEN 41 WHEN 'timestamp without time zone' THEN 61 WHEN 'timestamp with time zone' THEN 43
  WHEN 'bytea' THEN 165 WHEN 'uuid' THEN 36 WHEN 'character' THEN 239 ELSE 231 END $$;
CREATE OR REPLACE FUNCTION public.tsql_maxlengte(t oid, m integer) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
SELECT CASE format_type(t, NULL) WHEN 'integer' THEN 4 WHEN 'bigint' THEN 8 WHEN 'smallint' THEN 2 WHEN 'boolean' THEN 1
  WHEN 'double precision' THEN 8 WHEN 'real' THEN 4 WHEN 'numeric' THEN 9 WHEN 'date' THEN 3 WHEN 'time without time zone' THEN 5
  WHEN 'timestamp without time zone' THEN 8 WHEN 'timestamp with time zone' THEN 10 WHEN 'uuid' THEN 16
  ELSE CASE WHEN m > 4 THEN 2 * (m - 4) ELSE -1 END END $$;
CREATE OR REPLACE FUNCTION public.col_length(tabel text, kolom text, db text DEFAULT NULL) RETURNS integer LANGUAGE sql STABLE AS $$
SELECT public.tsql_maxlengte(a.atttypid, a.atttypmod) FROM pg_attribute a
WHERE a.attrelid = public.object_id(tabel, NULL, db)::bigint::oid AND lower(a.attname) = lower(kolom) AND a.attnum > 0 AND NOT a.attisdropped $$;
CREATE OR REPLACE FUNCTION public.type_name(id integer) RETURNS citext LANGUAGE sql IMMUTABLE AS $$
SELECT CASE id WHEN 56 THEN 'int' WHEN 127 THEN 'bigint' WHEN 52 THEN 'smallint' WHEN 104 THEN 'bit' WHEN 62 THEN 'float' WHEN 59 THEN 'real'
  WHEN 106 THEN 'decimal' WHEN 40 THEN 'date' WHEN 41 THEN 'time' WHEN 61 THEN 'datetime' WHEN 43 THEN 'datetimeoffset' WHEN 165 THEN 'varbinary'
  WHEN 36 THEN 'uniqueidentifier' WHEN 239 THEN 'nchar' WHEN 231 THEN 'nvarchar' END::citext $$;
CREATE OR REPLACE FUNCTION public.object_name(id integer) RETURNS citext LANGUAGE sql STABLE AS 'SELECT relname::citext FROM pg_class WHERE oid = $1::bigint::oid';
CREATE OR REPLACE FUNCTION public.schema_name(id integer DEFAULT NULL) RETURNS citext LANGUAGE sql STABLE AS
  $$SELECT coalesce((SELECT CASE WHEN nspname = 'public' THEN 'dbo' WHEN nspname IN ('taltenix', 'taltenix_sys') OR nspname LIKE 'tx\_%' THEN 'TALTENIX' ELSE nspname END FROM pg_namespace WHERE oid = $1::bigint::oid), 'dbo')::citext$$;
CREATE OR REPLACE FUNCTION public.schema_id(naam text DEFAULT NULL) RETURNS integer LANGUAGE sql STABLE AS
  $$SELECT oid::bigint::integer FROM pg_namespace WHERE nspname = CASE lower(coalesce(naam, 'dbo')) WHEN 'dbo' THEN 'public' ELSE lower(naam) END$$;
CREATE OR REPLACE FUNCTION public.db_id(naam text DEFAULT NULL) RETURNS integer LANGUAGE sql STABLE AS $$
SELECT CASE lower(coalesce(naam, current_setting('tsql.db', true), 'master')) WHEN 'master' THEN 1 WHEN 'tempdb' THEN 2 WHEN 'model' THEN 3 WHEN 'msdb' THEN 4
  ELSE (SELECT d.database_id FROM public.tsql_database AS d WHERE d.name = coalesce(naam, current_setting('tsql.db', true))) END $$;
CREATE OR REPLACE FUNCTION public.has_dbaccess(naam text) RETURNS integer LANGUAGE sql STABLE AS 'SELECT CASE WHEN public.db_id($1) IS NULL THEN NULL ELSE 1 END';
CREATE OR REPLACE FUNCTION public.is_srvrolemember(rol text, login text DEFAULT NULL) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT 0';
CREATE OR REPLACE FUNCTION public.is_member(rol text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT 0';
CREATE OR REPLACE FUNCTION public.serverproperty(naam text) RETURNS citext LANGUAGE sql STABLE AS $$
SELECT CASE lower(naam) WHEN 'productversion' THEN '16.0.1000.6' WHEN 'edition' THEN 'Developer Edition (stand-in)' WHEN 'engineedition' THEN '3'
  WHEN 'servername' THEN 'PRIVONIX' WHEN 'machinename' THEN 'PRIVONIX' WHEN 'collation' THEN 'Latin1_General_CI_AS' WHEN 'productlevel' THEN 'RTM'
  WHEN 'productmajorversion' THEN '16' WHEN 'instancedefaultbackuppath' THEN current_setting('data_directory') || '/tsql-backup'
  WHEN 'instancedefaultdatapath' THEN current_setting('data_directory') || '/tsql-data' WHEN 'instancedefaultlogpath' THEN current_setting('data_directory') || '/tsql-data' END::citext $$;
-- every login may do everything here (LOGIN7 checks no password); a database that does not exist gives NULL
CREATE OR REPLACE FUNCTION public.has_perms_by_name(naam text, klasse text, recht text) RETURNS integer LANGUAGE sql STABLE AS
  $$SELECT CASE WHEN upper(klasse) = 'DATABASE' AND public.db_id(naam) IS NULL THEN NULL ELSE 1 END$$;
CREATE OR REPLACE FUNCTION public.tsql_schemas() RETURNS name[] LANGUAGE sql STABLE AS $$
SELECT ARRAY[public.tsql_schema(current_setting('tsql.db', true))]::name[] || CASE WHEN current_setting('tsql.db', true) ILIKE '%system' THEN ARRAY['public', 'sys']::name[]
  ELSE ARRAY['public', 'erp', 'sys']::name[] END || (SELECT array_agg(nspname) FROM pg_namespace WHERE oid = pg_my_temp_schema()) $$;

-- catalog views (sys.*) over pg_catalog, limited to the schemas of the session's database
CREATE OR REPLACE VIEW sys.schemas AS
  SELECT n.oid::bigint::integer AS schema_id, public.schema_name(n.oid::bigint::integer) AS name
  FROM pg_namespace n WHERE n.nspname = ANY (public.tsql_schemas());
CREATE OR REPLACE VIEW sys.objects AS
  SELECT c.oid::bigint::integer AS object_id, c.relname::citext AS name, c.relnamespace::bigint::integer AS schema_id,
         (CASE c.relkind WHEN 'v' THEN 'V' WHEN 'i' THEN 'IX' ELSE 'U' END)::citext AS type, 0 AS is_ms_shipped
  FROM pg_class c WHERE c.relkind IN ('r', 'p', 'v') AND c.relnamespace::regnamespace::name = ANY (public.tsql_schemas());
CREATE OR REPLACE VIEW sys.tables AS SELECT object_id, name, schema_id, type, is_ms_shipped FROM sys.objects WHERE type = 'U';
CREATE OR REPLACE VIEW sys.views AS SELECT object_id, name, schema_id, type, is_ms_shipped FROM sys.objects WHERE type = 'V';
CREATE OR REPLACE VIEW sys.columns AS
  SELECT a.attrelid::bigint::integer AS object_id, a.attname::citext AS name, a.attnum::integer AS column_id,
         public.tsql_typeid(a.atttypid) AS system_type_id, public.tsql_typeid(a.atttypid) AS user_type_id,
         public.tsql_maxlengte(a.atttypid, a.atttypmod)::smallint AS max_length,
         (CASE WHEN format_type(a.atttypid, NULL) = 'numeric' THEN ((a.atttypmod - 4) >> 16) & 65535 ELSE 0 END)::smallint AS precision,
         (CASE WHEN format_type(a.atttypid, NULL) = 'numeric' THEN (a.atttypmod - 4) & 65535 ELSE 0 END)::smallint AS scale,
         (NOT a.attnotnull) AS is_nullable, (a.attidentity <> '') AS is_identity, (a.attgenerated <> '') AS is_computed
  FROM pg_attribute a JOIN pg_class c ON c.oid = a.attrelid
  WHERE a.attnum > 0 AND NOT a.attisdropped AND c.relkind IN ('r', 'p', 'v') AND c.relnamespace::regnamespace::name = ANY (public.tsql_schemas());
CREATE OR REPLACE VIEW sys.types AS
  SELECT v.id AS system_type_id, v.id AS user_type_id, v.naam::citext AS name
  FROM (VALUES (56, 'int'), (127, 'bigint'), (52, 'smallint'), (48, 'tinyint'), (104, 'bit'), (62, 'float'), (59, 'real'), (106, 'decimal'),
    (108, 'numeric'), (40, 'date'), (41, 'time'), (61, 'datetime'), (42, 'datetime2'), (43, 'datetimeoffset'), (165, 'varbinary'),
    (36, 'uniqueidentifier'), (239, 'nchar'), (231, 'nvarchar'), (167, 'varchar'), (175, 'char'), (99, 'ntext'), (35, 'text'), (34, 'image'), (189, 'timestamp')) AS v (id, naam);
-- index names hold per table in SQL Server: the stand-in names index ix of table t "t$ix" (TsqlVertaler.IndexNaam) and shows ix
CREATE OR REPLACE VIEW sys.indexes AS
  SELECT i.indrelid::bigint::integer AS object_id,
         (CASE WHEN starts_with(c.relname, t.relname || '$') THEN substr(c.relname, length(t.relname) + 2) ELSE c.relname END)::citext AS name,
         i.indexrelid::bigint::integer AS index_id,
         i.indisunique AS is_unique, i.indisprimary AS is_primary_key, (CASE WHEN i.indisprimary THEN 1 ELSE 2 END)::smallint AS type
  FROM pg_index i JOIN pg_class c ON c.oid = i.indexrelid JOIN pg_class t ON t.oid = i.indrelid
  WHERE c.relnamespace::regnamespace::name = ANY (public.tsql_schemas());
-- a table's rows (the KBO register's counts read them): one heap partition (index_id 0) a table, counted exactly
CREATE OR REPLACE VIEW sys.partitions AS
  SELECT c.oid::bigint::integer AS object_id, 0 AS index_id, 1 AS partition_number,
         (xpath('/row/n/text()', query_to_xml(format('SELECT count(*) AS n FROM %I.%I', c.relnamespace::regnamespace::name, c.relname), false, true, '')))[1]::text::bigint AS rows
  FROM pg_class c WHERE c.relkind IN ('r', 'p') AND c.relnamespace::regnamespace::name = ANY (public.tsql_schemas());
-- sp_rename of a table takes its indexes' names along (called before the table's rename)
CREATE OR REPLACE FUNCTION public.tsql_indexen_hernoemen(tabel regclass, nieuw text) RETURNS void LANGUAGE plpgsql AS $$
DECLARE r record;
BEGIN
  FOR r IN SELECT c.relnamespace::regnamespace::name AS s, c.relname AS n, t.relname AS oud FROM pg_index i JOIN pg_class c ON c.oid = i.indexrelid
           JOIN pg_class t ON t.oid = i.indrelid WHERE i.indrelid = tabel AND starts_with(c.relname, t.relname || '$') LOOP
    EXECUTE format('ALTER INDEX %I.%I RENAME TO %I', r.s, r.n, nieuw || '$' || substr(r.n, length(r.oud) + 2));
  END LOOP;
END $$;
CREATE OR REPLACE VIEW sys.parameters AS
  SELECT p.oid::bigint::integer AS object_id, ('@' || a.naam)::citext AS name, a.nr::integer AS parameter_id
  FROM pg_proc p, unnest(p.proargnames) WITH ORDINALITY AS a (naam, nr) WHERE p.pronamespace::regnamespace::name IN ('taltenix', 'taltenix_sys', 'erp') OR p.pronamespace::regnamespace::name LIKE 'tx\_%';
-- the databases: the server's own and those of public.tsql_database; WAL recycled at checkpoints (no archiving) is SIMPLE recovery
CREATE OR REPLACE VIEW sys.databases AS
  SELECT v.naam::citext AS name, v.id AS database_id, 0 AS state, 0::smallint AS is_read_only, 0 AS is_auto_close_on, 0 AS is_auto_shrink_on,
         (CASE WHEN current_setting('archive_mode') = 'off' THEN 'SIMPLE' ELSE 'FULL' END)::citext AS recovery_model_desc, 160 AS compatibility_level,
         (CASE WHEN current_setting('data_checksums') = 'on' THEN 'CHECKSUM' ELSE 'NONE' END)::citext AS page_verify_option_desc, v.create_date,
         (CASE WHEN current_setting('archive_mode') = 'off' THEN 3 ELSE 1 END)::smallint AS recovery_model
  FROM (SELECT * FROM (VALUES ('master', 1), ('tempdb', 2), ('model', 3), ('msdb', 4)) AS s (naam, id), (SELECT pg_postmaster_start_time()::timestamp AS create_date) AS t
        UNION ALL SELECT d.name, d.database_id, d.create_date FROM public.tsql_database AS d) AS v;

-- Files, back-ups and the dm_* views the maintenance screen reads, from PostgreSQL's own catalog and statistics
-- files: one data file (the database's tables with their indexes, in 8 KB pages) and one log file (the server's WAL)
CREATE OR REPLACE VIEW sys.master_files AS
  SELECT d.database_id, f.file_id, f.type, (d.name || f.achter)::citext AS name, (current_setting('data_directory') || '/' || d.name || f.achter)::citext AS physical_name,
         (CASE f.type WHEN 0 THEN (SELECT coalesce(sum(pg_total_relation_size(c.oid)), 0) FROM pg_class AS c
                                   WHERE c.relkind IN ('r', 'p', 'm') AND c.relnamespace::regnamespace::name = public.tsql_schema(d.name))
                 ELSE (SELECT coalesce(sum(w.size), 0) FROM pg_ls_waldir() AS w) END / 8192)::integer AS size
  FROM public.tsql_database AS d, (VALUES (1, 0::smallint, ''), (2, 1::smallint, '_log')) AS f (file_id, type, achter);
CREATE OR REPLACE FUNCTION sys.database_files(db text) RETURNS TABLE (file_id integer, type smallint, name citext, physical_name citext, size integer) LANGUAGE sql STABLE AS
  $$SELECT f.file_id, f.type, f.name, f.physical_name, f.size FROM sys.master_files AS f WHERE f.database_id = public.db_id(db)$$;
CREATE OR REPLACE VIEW sys.database_files AS SELECT * FROM sys.database_files(current_setting('tsql.db', true));
-- msdb: the back-ups BACKUP DATABASE made (TsqlUitvoerder)
CREATE SCHEMA IF NOT EXISTS msdb;
CREATE TABLE IF NOT EXISTS msdb.backupset (backup_set_id integer GENERATED BY DEFAULT AS IDENTITY PRIMARY KEY, database_name citext NOT NULL, type citext NOT NULL,
  backup_start_date timestamp, backup_finish_date timestamp, physical_device_name citext);
CREATE OR REPLACE VIEW sys.dm_os_sys_info AS SELECT pg_postmaster_start_time()::timestamp AS sqlserver_start_time;
CREATE OR REPLACE FUNCTION public.objectproperty(id integer, eigenschap text) RETURNS integer LANGUAGE sql STABLE AS $$
SELECT CASE lower(eigenschap) WHEN 'isusertable' THEN (c.relkind IN ('r', 'p'))::integer WHEN 'isview' THEN (c.relkind = 'v')::integer END
FROM pg_class AS c WHERE c.oid = id::bigint::oid AND c.relnamespace::regnamespace::name NOT IN ('pg_catalog', 'information_schema') $$;
-- statistics: PostgreSQL keeps them per table (ANALYZE); rows and changes since the last one from pg_stat_user_tables
CREATE OR REPLACE VIEW sys.stats AS
  SELECT c.oid::bigint::integer AS object_id, 1 AS stats_id, c.relname::citext AS name FROM pg_class AS c
  WHERE c.relkind IN ('r', 'p') AND c.relnamespace::regnamespace::name = ANY (public.tsql_schemas());
CREATE OR REPLACE FUNCTION sys.dm_db_stats_properties(o integer, s integer) RETURNS TABLE (object_id integer, stats_id integer, last_updated timestamp, rows bigint,
  modification_counter bigint) LANGUAGE sql STABLE AS
  $$SELECT o, s, greatest(t.last_analyze, t.last_autoanalyze)::timestamp, t.n_live_tup, t.n_mod_since_analyze FROM pg_stat_user_tables AS t WHERE t.relid = o::bigint::oid$$;
-- index fragmentation: pgstattuple's leaf fragmentation of each B-tree index of the database
CREATE EXTENSION IF NOT EXISTS pgstattuple;
CREATE OR REPLACE FUNCTION sys.dm_db_index_physical_stats(db integer, o integer, i integer, deel integer, modus text) RETURNS TABLE (database_id integer,
  object_id integer, index_id integer, avg_fragmentation_in_percent double precision, page_count bigint) LANGUAGE sql STABLE AS $$
SELECT db, x.indrelid::bigint::integer, x.indexrelid::bigint::integer,
       CASE WHEN am.amname = 'btree' AND pg_relation_size(x.indexrelid) > 8192 THEN coalesce(nullif((public.pgstatindex(x.indexrelid::regclass)).leaf_fragmentation, 'NaN'), 0) ELSE 0 END,
       pg_relation_size(x.indexrelid) / 8192
FROM pg_index AS x JOIN pg_class AS t ON t.oid = x.indrelid JOIN pg_class AS ic ON ic.oid = x.indexrelid JOIN pg_am AS am ON am.oid = ic.relam
WHERE t.relnamespace::regnamespace::name = public.tsql_schema((SELECT d.name FROM sys.databases AS d WHERE d.database_id = db))
  AND (o IS NULL OR x.indrelid = o::bigint::oid) $$;
-- missing indexes: PostgreSQL records no index a query would have wanted, so these views hold no rows
CREATE OR REPLACE VIEW sys.dm_db_missing_index_details AS
  SELECT 0 AS index_handle, 0 AS database_id, 0 AS object_id, ''::citext AS statement, ''::citext AS equality_columns, ''::citext AS inequality_columns,
         ''::citext AS included_columns WHERE false;
CREATE OR REPLACE VIEW sys.dm_db_missing_index_groups AS SELECT 0 AS index_group_handle, 0 AS index_handle WHERE false;
CREATE OR REPLACE VIEW sys.dm_db_missing_index_group_stats AS
  SELECT 0 AS group_handle, 0::bigint AS user_seeks, 0::bigint AS user_scans, 0::double precision AS avg_total_user_cost, 0::double precision AS avg_user_impact WHERE false;

-- The host database's stored procedures that the program calls by name (RPC: the executor runs the function of the
-- same schema and name with lower-cased named arguments). Written from their callers; they read the tables as the
-- program itself reads them (SqlProjecten.Analyse, UblFactuur).

-- VAT of a document per VAT code, on the line amounts after the customer and payment discount (as UblFactuur reckons it);
-- document types: 0 invoice (with its type), 1 delivery note, 4 sales estimate
CREATE OR REPLACE FUNCTION taltenix.spcollecttotalspervatcode(documentid text, documenttype integer, datefrom timestamp, dateto timestamp, country integer,
  "type" integer, round2decimals integer DEFAULT 0) RETURNS TABLE (vatcode integer, percentage numeric, totexcl numeric, totvat numeric) LANGUAGE plpgsql STABLE AS $$
BEGIN
  RETURN QUERY
  WITH kop AS (
    SELECT coalesce(k.customer_discount, 0) AS kk, coalesce(k.payment_discount, 0) AS bk, 0::numeric AS rk FROM taltenix.invoice AS k WHERE $2 = 0 AND k.id = $1 AND k."type" = $6
    UNION ALL SELECT coalesce(k.customer_discount, 0), coalesce(k.payment_discount, 0), coalesce(k.returning_costs, 0) FROM taltenix.delivery AS k WHERE $2 = 1 AND k.id = $1
    UNION ALL SELECT coalesce(k.customer_discount, 0), coalesce(k.payment_discount, 0), 0 FROM taltenix.sales_estimate AS k WHERE $2 = 4 AND k.id = $1),
  lijn AS (
    SELECT l.vat_code, coalesce(l.quantity, 0) AS q, coalesce(l.unit_price, 0) AS p, coalesce(l.auvibel, 0) + coalesce(l.recupel_excl, 0) + coalesce(l.bebat, 0) AS b
    FROM taltenix.invoice_line AS l WHERE $2 = 0 AND l.invoice_id = $1 AND l."type" = $6
    UNION ALL SELECT l.vat_code, coalesce(l.quantity, 0), coalesce(l.unit_price, 0), coalesce(l.auvibel, 0) + coalesce(l.recupel_excl, 0) + coalesce(l.bebat, 0)
    FROM taltenix.delivery_line AS l WHERE $2 = 1 AND l.invoice_id = $1
    UNION ALL SELECT l.vat_code, coalesce(l.quantity, 0), coalesce(l.unit_price, 0), coalesce(l.auvibel, 0) + coalesce(l.recupel_excl, 0) + coalesce(l.bebat, 0)
    FROM taltenix.sales_estimate_line AS l WHERE $2 = 4 AND l.invoice_id = $1),
  per AS (
    SELECT l.vat_code AS c, round(sum(CASE WHEN coalesce($7, 0) <> 0 THEN round(l.q * l.p, 2) ELSE l.q * l.p END * (1 - kop.kk / 100) * (1 - kop.bk / 100) * (1 - kop.rk / 100) + l.q * l.b), 2) AS excl
    FROM lijn AS l CROSS JOIN kop GROUP BY l.vat_code)
  SELECT per.c, coalesce(v.percentage, 0), per.excl, round(per.excl * coalesce(v.percentage, 0) / 100, 2)
  FROM per LEFT JOIN taltenix_sys.vat_code AS v ON v.id = per.c ORDER BY 1;
END $$;

-- a project's result per cost kind: estimate (linked estimates), extra sales (invoiceable follow-up), cost (follow-up), profit and profit %
CREATE OR REPLACE FUNCTION taltenix.spprojecttotals(projectid text) RETURNS TABLE (
  estimatematerial numeric, estimatelab numeric, estimateequipment numeric, estimatesubcontract numeric, estimateextra numeric, estimatetransport numeric,
  prjsalesmaterial numeric, prjsaleslab numeric, prjsalesequipment numeric, prjsalessubcontract numeric, prjsalesextra numeric, prjsalestransport numeric,
  prjcostmaterial numeric, prjcostlab numeric, prjcostequipment numeric, prjcostsubcontract numeric, prjcostextra numeric, prjcosttransport numeric,
  profitmaterial numeric, profitlabor numeric, profitequipment numeric, profitsubcontract numeric, profitextra numeric, profittransport numeric,
  profitpercmaterial numeric, profitperclab numeric, profitpercequipment numeric, profitpercsubcontract numeric, profitpercextra numeric, profitperctransport numeric,
  estimatetotprice numeric, prjsalestotal numeric, prjcosttotal numeric, profittotal numeric, profitperctotal numeric) LANGUAGE plpgsql STABLE AS $$
DECLARE e numeric[]; s numeric[]; k numeric[]; w numeric[] := '{}'; pc numeric[] := '{}'; et numeric; st numeric; kt numeric; i integer; uv numeric; tv numeric; uk numeric; tk numeric;
BEGIN
  -- kinds in order: material (and element), labour, equipment, subcontract, extra (diversen), transport
  SELECT ARRAY[coalesce(sum(ei.total_costprice_material * (1 + coalesce(ei.factor_material, 0) / 100)), 0), coalesce(sum(ei.total_costprice_labor * (1 + coalesce(ei.factor_labor, 0) / 100)), 0),
               coalesce(sum(ei.total_costprice_equipment * (1 + coalesce(ei.factor_equipment, 0) / 100)), 0), coalesce(sum(ei.total_costprice_subcontract * (1 + coalesce(ei.factor_subcontract, 0) / 100)), 0),
               coalesce(sum(ei.extra_cost), 0), 0]
    INTO e FROM taltenix.project_estimates AS pe JOIN taltenix.estimate_item AS ei ON ei.estimate_id = pe.estimate_id WHERE pe.project_id = $1;
  SELECT coalesce(sum(es.total_price), 0) INTO et FROM taltenix.project_estimates AS pe JOIN taltenix.estimate AS es ON es.id = pe.estimate_id WHERE pe.project_id = $1;
  SELECT ARRAY[coalesce(sum(f.total_salesprice) FILTER (WHERE f.invoice = 1 AND f.art_type IN (1, 5)), 0), 0, coalesce(sum(f.total_salesprice) FILTER (WHERE f.invoice = 1 AND f.art_type = 3), 0),
               coalesce(sum(f.total_salesprice) FILTER (WHERE f.invoice = 1 AND f.art_type = 4), 0), coalesce(sum(f.total_salesprice) FILTER (WHERE f.invoice = 1 AND coalesce(f.art_type, 0) NOT IN (1, 3, 4, 5)), 0), 0],
         ARRAY[coalesce(sum(f.total_costprice) FILTER (WHERE f.art_type IN (1, 5)), 0), 0, coalesce(sum(f.total_costprice) FILTER (WHERE f.art_type = 3), 0),
               coalesce(sum(f.total_costprice) FILTER (WHERE f.art_type = 4), 0), coalesce(sum(f.total_costprice) FILTER (WHERE coalesce(f.art_type, 0) NOT IN (1, 3, 4, 5)), 0), 0]
    INTO s, k FROM taltenix.followup_cost AS f WHERE f.project_id = $1;
  SELECT coalesce(sum(l.total_salesprice) FILTER (WHERE l.invoice = 1), 0), coalesce(sum(l.total_transport_salesprice) FILTER (WHERE l.invoice = 1), 0),
         coalesce(sum(l.total_costprice), 0), coalesce(sum(l.total_transport_costprice), 0)
    INTO uv, tv, uk, tk FROM taltenix.followup_labor_analytical AS l WHERE l.project_id = $1;
  s[2] := uv; s[6] := tv; k[2] := uk; k[6] := tk;
  FOR i IN 1..6 LOOP
    e[i] := round(e[i], 4);
    w[i] := e[i] + s[i] - k[i];
    pc[i] := CASE WHEN e[i] + s[i] <> 0 THEN round(w[i] / (e[i] + s[i]) * 100, 2) ELSE 0 END;
  END LOOP;
  st := s[1] + s[2] + s[3] + s[4] + s[5] + s[6];
  kt := k[1] + k[2] + k[3] + k[4] + k[5] + k[6];
  RETURN QUERY SELECT e[1], e[2], e[3], e[4], e[5], e[6], s[1], s[2], s[3], s[4], s[5], s[6], k[1], k[2], k[3], k[4], k[5], k[6],
    w[1], w[2], w[3], w[4], w[5], w[6], pc[1], pc[2], pc[3], pc[4], pc[5], pc[6],
    et, st, kt, et + st - kt, CASE WHEN et + st <> 0 THEN round((et + st - kt) / (et + st) * 100, 2) ELSE 0 END;
END $$;

-- The host database's stock procedures (ERP.*) that SqlVoorraadbeheer calls by name, on the tables the stock screens read;
-- each does what the program's own inline version does (SqlVoorraadbeheer.LocatieBewerkingen, .PlaatsBewerkingen, .Voorraadbewegingen, .TellingEnLeverancier, SqlVoorraad.BoekAsync).

-- the current cost price of an article: its stock row, else the library (as SqlVoorraadbeheer.KostprijsAsync)
CREATE OR REPLACE FUNCTION erp.voorraad_kostprijs(art integer, soort integer) RETURNS numeric LANGUAGE plpgsql STABLE AS $$
BEGIN RETURN coalesce((SELECT s.costprice FROM taltenix.stock AS s WHERE s.art_id = art AND s.art_type = soort),
  CASE soort WHEN 1 THEN (SELECT m.costprice FROM taltenix.material AS m WHERE m.id = art)
             WHEN 3 THEN (SELECT e.costprice FROM taltenix.equipment AS e WHERE e.id = art)
             WHEN 5 THEN (SELECT e.costprice_material FROM taltenix.element AS e WHERE e.id = art) END, 0); END $$;

-- an article first in stock gets its stock row from the library; true when made here (as SqlVoorraad.NieuwInVoorraadAsync)
CREATE OR REPLACE FUNCTION erp.voorraad_nieuw(art integer, soort integer) RETURNS boolean LANGUAGE plpgsql AS $$
BEGIN
  IF EXISTS (SELECT 1 FROM taltenix.stock AS s WHERE s.art_id = art AND s.art_type = soort) THEN RETURN false; END IF;
  IF soort = 1 THEN
    INSERT INTO taltenix.stock (art_id, art_type, material_id, call_id, descr_l1, descr_l2, descr_l3, descr_l4, ref, group_id, costprice, unit,
      minimum, maximum, reorder_qty, ordered, supplier_id, supp_ref, catalog_id, catalog_price, discount, vendor_id, fl_active, ts_crea, ts_modif)
    SELECT m.id, 1, m.id, m.call_id, m.descr_l1, m.descr_l2, m.descr_l3, m.descr_l4, m.ref, m.group_id, m.costprice, m.unit, 0, 0, coalesce(m.unitpack, 0), 0, m.supplier_id,
      (SELECT ms.supp_ref FROM taltenix.mat_supplier AS ms WHERE ms.mat_id = m.id AND ms.supplier_id = m.supplier_id LIMIT 1),
      m.catalog_id, m.catalog_price, m.discount, m.vendor_id, 1, getdate(), getdate()
    FROM taltenix.material AS m WHERE m.id = art;
    UPDATE taltenix.material SET fl_stock = 1 WHERE id = art;
  ELSIF soort IN (3, 4, 5) THEN
    INSERT INTO taltenix.stock (art_id, art_type, call_id, descr_l1, descr_l2, descr_l3, descr_l4, ref, group_id, costprice, unit,
      minimum, maximum, reorder_qty, ordered, supplier_id, fl_active, ts_crea, ts_modif)
    SELECT a.id, soort, a.call_id, a.descr_l1, a.descr_l2, a.descr_l3, a.descr_l4, a.ref, a.group_id, a.costprice, a.unit, 0, 0, 0, 0, 0, 1, getdate(), getdate()
    FROM (SELECT id, call_id, descr_l1, descr_l2, descr_l3, descr_l4, ref, group_id, costprice, unit FROM taltenix.equipment WHERE soort = 3
          UNION ALL SELECT id, call_id, descr_l1, descr_l2, descr_l3, descr_l4, ref, group_id, costprice, unit FROM taltenix.subcontract WHERE soort = 4
          UNION ALL SELECT id, call_id, descr_l1, descr_l2, descr_l3, descr_l4, ref, group_id, costprice, unit FROM taltenix.element WHERE soort = 5) AS a
    WHERE a.id = art;
  END IF;
  IF NOT FOUND THEN RAISE EXCEPTION 'Artikel % (soort %) bestaat niet (meer) in de bibliotheek: niets geboekt.', art, soort; END IF;
  RETURN true;
END $$;

-- a min/max row for the location where those are kept per location (as SqlVoorraad.ZorgStockLocAsync)
CREATE OR REPLACE FUNCTION erp.voorraad_stockloc(art integer, soort integer, loc integer) RETURNS void LANGUAGE plpgsql AS $$
BEGIN INSERT INTO taltenix.stock_loc (art_id, art_type, location_id, minimum, maximum, fl_under_minimum_mark, fl_over_maximum_mark)
SELECT art, soort, loc, 0, 0, 0, 0
WHERE EXISTS (SELECT 1 FROM taltenix."system" WHERE coalesce(fl_stock_minmaxperlocation, 0) <> 0)
  AND NOT EXISTS (SELECT 1 FROM taltenix.stock_loc AS s WHERE s.art_id = art AND s.art_type = soort AND s.location_id = loc); END $$;

-- one stock movement at a location and place with its history row (as SqlVoorraad.BoekAsync)
CREATE OR REPLACE FUNCTION erp.voorraad_boek(art integer, soort integer, loc integer, pos citext, bron integer, doc citext, prijs numeric, aantal numeric)
RETURNS void LANGUAGE plpgsql AS $$
DECLARE eerste boolean; na numeric; hid integer;
BEGIN
  IF coalesce(art, 0) = 0 OR coalesce(soort, 0) = 0 OR coalesce(aantal, 0) = 0 THEN RETURN; END IF;
  pos := left(coalesce(pos, ''), 20);
  eerste := erp.voorraad_nieuw(art, soort);
  SELECT coalesce(sum(coalesce(s.qty_on_stock, 0)), 0) + aantal INTO na FROM taltenix.stock_location AS s
  WHERE s.art_id = art AND s.art_type = soort AND s.location_id = loc AND (pos = '' OR coalesce(s."position", '') = pos);
  SELECT coalesce(max(h.id), 0) + 1 INTO hid FROM taltenix.stock_history AS h;
  INSERT INTO taltenix.stock_history (id, art_id, art_type, costprice, current_quantity, "date", document_date, document_id, location_id, "position",
    project_id_source, project_id_target, quantity, relation_id, source, supplier_id, ts_crea, ts_modif)
  VALUES (hid, art, soort, prijs, na, getdate(), getdate(), coalesce(doc, ''), loc, pos, '', '', aantal, 0, bron, 0, getdate(), getdate());
  UPDATE taltenix.parameter SET value_lng = hid + 1 WHERE "key" = 'stock_history' AND coalesce(value_lng, 0) <= hid;
  UPDATE taltenix.stock_location AS s SET qty_on_stock = coalesce(s.qty_on_stock, 0) + aantal, ts_modif = getdate()
  WHERE s.art_id = art AND s.art_type = soort AND s.location_id = loc AND coalesce(s."position", '') = pos;
  IF NOT FOUND THEN
    INSERT INTO taltenix.stock_location (art_id, art_type, location_id, "position", qty_on_stock, qty_on_reservation, fl_default, fl_prefered, ts_crea, ts_modif)
    VALUES (art, soort, loc, pos, aantal, 0, eerste::integer, eerste::integer, getdate(), getdate());
  END IF;
  IF eerste THEN PERFORM erp.voorraad_stockloc(art, soort, loc); END IF;
END $$;

-- ERP.STOCKMUTEREN: stock in (positive) or out (negative) at the cost price; mut is the kind of movement (history source, 1 when
-- not given), the remark goes in the history's document field (as SqlVoorraadbeheer.VoorraadStort)
CREATE OR REPLACE FUNCTION erp.stockmuteren(artid integer, arttype integer, locatieid integer, plaats citext, aantal double precision,
  mut integer DEFAULT 0, opmerking citext DEFAULT '') RETURNS void LANGUAGE plpgsql AS $$
BEGIN
  PERFORM erp.voorraad_boek(artid, arttype, locatieid, plaats, CASE WHEN coalesce(mut, 0) > 0 THEN mut ELSE 1 END, opmerking,
    erp.voorraad_kostprijs(artid, arttype), aantal::numeric);
END $$;

-- ERP.STOCKVERPLAATSEN: out at one place, in at the other, at the same cost price (as SqlVoorraadbeheer.VoorraadVerplaats)
CREATE OR REPLACE FUNCTION erp.stockverplaatsen(artid integer, arttype integer, vanlocatieid integer, vanplaats citext, naarlocatieid integer,
  naarplaats citext, aantal double precision, document citext DEFAULT '') RETURNS void LANGUAGE plpgsql AS $$
DECLARE prijs numeric := erp.voorraad_kostprijs(artid, arttype);
BEGIN
  IF aantal < 0 THEN RAISE EXCEPTION 'Positieve waarde verwacht.'; END IF;
  IF aantal < 0.0000001 THEN RETURN; END IF;
  PERFORM erp.voorraad_boek(artid, arttype, vanlocatieid, vanplaats, 1, document, prijs, -aantal::numeric);
  PERFORM erp.voorraad_boek(artid, arttype, naarlocatieid, naarplaats, 1, document, prijs, aantal::numeric);
END $$;

-- ERP.STOCKTELLING: the counted quantity becomes the stock of the place; the history keeps the count (source 11), or a
-- first booking (source 1) where the article did not lie there (as SqlVoorraadbeheer.CountContext)
CREATE OR REPLACE FUNCTION erp.stocktelling(artid integer, arttype integer, locatieid integer, plaats citext, geteld double precision,
  geboekt double precision DEFAULT 0, opmerking citext DEFAULT '') RETURNS void LANGUAGE plpgsql AS $$
DECLARE pos citext := left(coalesce(plaats, ''), 20); nieuw boolean; prijs numeric; bestond boolean; hid integer;
BEGIN
  nieuw := erp.voorraad_nieuw(artid, arttype);
  prijs := erp.voorraad_kostprijs(artid, arttype);
  UPDATE taltenix.stock_location AS s SET qty_on_stock = geteld, ts_modif = getdate()
  WHERE s.art_id = artid AND s.art_type = arttype AND s.location_id = locatieid AND coalesce(s."position", '') = pos;
  bestond := FOUND;
  IF NOT bestond THEN
    INSERT INTO taltenix.stock_location (art_id, art_type, location_id, "position", qty_on_stock, qty_on_reservation, fl_default, fl_prefered, ts_crea, ts_modif)
    VALUES (artid, arttype, locatieid, pos, geteld, 0, nieuw::integer, nieuw::integer, getdate(), getdate());
    PERFORM erp.voorraad_stockloc(artid, arttype, locatieid);
  END IF;
  SELECT coalesce(max(h.id), 0) + 1 INTO hid FROM taltenix.stock_history AS h;
  INSERT INTO taltenix.stock_history (id, art_id, art_type, costprice, current_quantity, "date", document_date, document_id, location_id, "position",
    project_id_source, project_id_target, quantity, relation_id, source, supplier_id, ts_crea, ts_modif)
  VALUES (hid, artid, arttype, prijs, geteld, getdate(), getdate(), '', locatieid, pos, '', '', CASE WHEN bestond THEN 0 ELSE geteld END, 0,
    CASE WHEN bestond THEN 11 ELSE 1 END, 0, getdate(), getdate());
  UPDATE taltenix.parameter SET value_lng = hid + 1 WHERE "key" = 'stock_history' AND coalesce(value_lng, 0) <= hid;
END $$;

-- ERP.PLAATSWIJZIGEN: all stock of an article at one place of a location moves to another place there; a reservation
-- blocks it (as SqlVoorraadbeheer.PositieVerplaats)
CREATE OR REPLACE FUNCTION erp.plaatswijzigen(artid integer, arttype integer, locatieid integer, vanplaats citext, naarpos citext)
RETURNS citext LANGUAGE plpgsql AS $$
DECLARE r record; prijs numeric;
BEGIN
  vanplaats := coalesce(vanplaats, ''); naarpos := coalesce(naarpos, '');
  SELECT coalesce(s.qty_on_stock, 0) AS q, coalesce(s.qty_on_reservation, 0) AS res, coalesce(s.fl_default, 0) AS std, coalesce(s.fl_prefered, 0) AS vk INTO r
  FROM taltenix.stock_location AS s
  WHERE s.art_id = artid AND s.art_type = arttype AND s.location_id = locatieid AND coalesce(s."position", '') = vanplaats FOR UPDATE;
  IF NOT FOUND THEN RETURN 'Dit artikel ligt niet (meer) op deze plaats.'; END IF;
  IF r.res > 0.0000001 OR EXISTS (SELECT 1 FROM taltenix.stock_reservation AS v
      WHERE v.art_id = artid AND v.art_type = arttype AND v.location_id = locatieid AND coalesce(v."position", '') = vanplaats) THEN
    RETURN 'Er is iets gereserveerd op deze plaats. Geef de reservatie eerst vrij, of verplaats een deel met Verplaatsen…';
  END IF;
  -- places that differ only in case are the same place: the row is renamed
  IF vanplaats = naarpos OR (abs(r.q) <= 0.0000001 AND NOT EXISTS (SELECT 1 FROM taltenix.stock_location AS s
      WHERE s.art_id = artid AND s.art_type = arttype AND s.location_id = locatieid AND coalesce(s."position", '') = naarpos)) THEN
    UPDATE taltenix.stock_location AS s SET "position" = naarpos, ts_modif = getdate()
    WHERE s.art_id = artid AND s.art_type = arttype AND s.location_id = locatieid AND coalesce(s."position", '') = vanplaats;
    RETURN '';
  END IF;
  IF abs(r.q) > 0.0000001 THEN
    prijs := erp.voorraad_kostprijs(artid, arttype);
    PERFORM erp.voorraad_boek(artid, arttype, locatieid, vanplaats, 1, '', prijs, -r.q);
    PERFORM erp.voorraad_boek(artid, arttype, locatieid, naarpos, 1, '', prijs, r.q);
  END IF;
  UPDATE taltenix.stock_location AS s SET fl_default = CASE WHEN r.std <> 0 THEN 1 ELSE s.fl_default END, fl_prefered = CASE WHEN r.vk <> 0 THEN 1 ELSE s.fl_prefered END
  WHERE s.art_id = artid AND s.art_type = arttype AND s.location_id = locatieid AND coalesce(s."position", '') = naarpos;
  DELETE FROM taltenix.stock_location AS s WHERE s.art_id = artid AND s.art_type = arttype AND s.location_id = locatieid AND coalesce(s."position", '') = vanplaats;
  RETURN '';
END $$;

-- ERP.LOCATIEBEWAREN: a location saved by its name (trimmed, case ignored): the one of that name is kept, else a new one is
-- made; ookplaatsen gives its places the location's exclude-minimum flag. The location table keeps no head-office, phone,
-- fax, e-mail or pick-up data, so those are taken and not stored (as SqlVoorraadbeheer.LocatieSaveContext)
CREATE OR REPLACE FUNCTION erp.locatiebewaren(naam citext, hoofdkantoor integer DEFAULT 0, telefoon citext DEFAULT NULL, fax citext DEFAULT NULL,
  email citext DEFAULT NULL, terafhaling integer DEFAULT 0, ookplaatsen integer DEFAULT 0) RETURNS TABLE (id integer, fout citext) LANGUAGE plpgsql AS $$
DECLARE n citext := trim(coalesce(naam, '')); lid integer; aantal integer;
BEGIN
  IF n = '' THEN RETURN QUERY SELECT 0, 'Geef de locatie een naam.'::citext; RETURN; END IF;
  LOCK TABLE taltenix.location IN SHARE ROW EXCLUSIVE MODE;
  SELECT count(*), min(l.id) INTO aantal, lid FROM taltenix.location AS l WHERE upper(trim(l.location)) = upper(n);
  IF aantal > 1 THEN RETURN QUERY SELECT 0, ('Er is al een locatie ''' || n || '''.')::citext; RETURN; END IF;
  IF aantal = 0 THEN
    SELECT coalesce(max(l.id), 0) + 1 INTO lid FROM taltenix.location AS l;
    INSERT INTO taltenix.location (id, location, fl_default, fl_prefered, fl_exclude_minimum_stock, fl_isvehicle, ts_crea, ts_modif)
    VALUES (lid, n, 0, 0, 0, 0, getdate(), getdate());
  ELSE
    UPDATE taltenix.location AS l SET location = n, ts_modif = getdate() WHERE l.id = lid;
  END IF;
  IF coalesce(ookplaatsen, 0) <> 0 THEN
    UPDATE taltenix.location_position AS p SET fl_exclude_minimum_stock = (SELECT l.fl_exclude_minimum_stock FROM taltenix.location AS l WHERE l.id = lid)
    WHERE p.location_id = lid;
  END IF;
  RETURN QUERY SELECT lid, ''::citext;
END $$;

-- ERP.LOCATIEVERWIJDEREN: any stock row (also with quantity 0) keeps the location; else it goes with its places
-- (as SqlVoorraadbeheer.DeleteLocationOperation)
CREATE OR REPLACE FUNCTION erp.locatieverwijderen(id integer) RETURNS citext LANGUAGE plpgsql AS $$
DECLARE n integer;
BEGIN
  SELECT count(*) INTO n FROM taltenix.stock_location AS s WHERE s.location_id = $1;
  IF n > 0 THEN RETURN 'Locatie nog in gebruik: ' || n || ' voorraadrij(en) (ook met aantal 0). Verplaats of verwijder die eerst.'; END IF;
  DELETE FROM taltenix.location_position AS p WHERE p.location_id = $1;
  DELETE FROM taltenix.location AS l WHERE l.id = $1;
  RETURN '';
END $$;

-- ERP.LOCATIEPLAATSBEWAREN: a place of a location saved by its name, like a location (as SqlVoorraadbeheer.LocationPositionSaver)
CREATE OR REPLACE FUNCTION erp.locatieplaatsbewaren(locatieid integer, naam citext) RETURNS TABLE (id integer, fout citext) LANGUAGE plpgsql AS $$
DECLARE n citext := left(trim(coalesce(naam, '')), 40); pid integer; aantal integer;
BEGIN
  IF n = '' THEN RETURN QUERY SELECT 0, 'Geef de plaats een naam.'::citext; RETURN; END IF;
  IF coalesce(locatieid, 0) = 0 THEN RETURN QUERY SELECT 0, 'Selecteer eerst een locatie.'::citext; RETURN; END IF;
  LOCK TABLE taltenix.location_position IN SHARE ROW EXCLUSIVE MODE;
  SELECT count(*), min(p.id) INTO aantal, pid FROM taltenix.location_position AS p WHERE p.location_id = locatieid AND upper(trim(p.descr)) = upper(n);
  IF aantal > 1 THEN RETURN QUERY SELECT 0, ('Er is al een plaats ''' || n || ''' op deze locatie.')::citext; RETURN; END IF;
  IF aantal = 0 THEN
    SELECT coalesce(max(p.id), 0) + 1 INTO pid FROM taltenix.location_position AS p;
    INSERT INTO taltenix.location_position (id, location_id, descr, fl_exclude_minimum_stock, ts_crea, ts_modif) VALUES (pid, locatieid, n, 0, getdate(), getdate());
  ELSE
    UPDATE taltenix.location_position AS p SET ts_modif = getdate() WHERE p.id = pid;
  END IF;
  RETURN QUERY SELECT pid, ''::citext;
END $$;

-- ERP.LOCATIEPLAATSVERWIJDEREN: a place goes unless stock or a reservation lies on it; one already gone counts as removed
-- (as SqlVoorraadbeheer.PlaatsDeleteContext)
CREATE OR REPLACE FUNCTION erp.locatieplaatsverwijderen(id integer) RETURNS citext LANGUAGE plpgsql AS $$
DECLARE loc integer; n citext; bezet integer;
BEGIN
  SELECT p.location_id, trim(coalesce(p.descr, '')) INTO loc, n FROM taltenix.location_position AS p WHERE p.id = $1 FOR UPDATE;
  IF NOT FOUND THEN RETURN ''; END IF;
  SELECT (SELECT count(*) FROM taltenix.stock_location AS s WHERE s.location_id = loc AND s."position" = n AND coalesce(s.qty_on_stock, 0) <> 0)
       + (SELECT count(*) FROM taltenix.stock_reservation AS r WHERE r.location_id = loc AND r."position" = n) INTO bezet;
  IF bezet > 0 THEN RETURN 'Op plaats ''' || n || ''' ligt nog voorraad of een reservatie (' || bezet || '). Verplaats die eerst.'; END IF;
  DELETE FROM taltenix.location_position AS p WHERE p.id = $1;
  RETURN '';
END $$;
