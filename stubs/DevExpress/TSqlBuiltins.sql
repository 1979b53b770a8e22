-- Stand-in for SQL Server's built-in T-SQL functions: the ones the raw SQL of src/ calls, as
-- PostgreSQL functions (and string + as an operator). Safe to run again on an existing database.

-- GETDATE(): the local date and time.
CREATE OR REPLACE FUNCTION getdate() RETURNS timestamp LANGUAGE sql STABLE AS $$ SELECT localtimestamp $$;

-- T-SQL's day number (0 = 1900-01-01), as DATEDIFF(dd, 0, d) and DATEADD(dd, n, 0) use it; the rewrite
-- turns a number written as a date into tsql_daynumber(n), and DATEADD takes an integer date expression.
CREATE OR REPLACE FUNCTION tsql_daynumber(n integer) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$
  SELECT timestamp '1900-01-01' + n * interval '1 day' $$;

-- DATEADD(unit, n, d). The rewrite passes the unit keyword as a string: DATEADD(month, 1, x) -> dateadd('month', 1, x).
CREATE OR REPLACE FUNCTION dateadd(unit text, n integer, d timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE lower(unit)
    WHEN 'year' THEN d + n * interval '1 year' WHEN 'yy' THEN d + n * interval '1 year' WHEN 'yyyy' THEN d + n * interval '1 year'
    WHEN 'quarter' THEN d + n * interval '3 months' WHEN 'qq' THEN d + n * interval '3 months' WHEN 'q' THEN d + n * interval '3 months'
    WHEN 'month' THEN d + n * interval '1 month' WHEN 'mm' THEN d + n * interval '1 month' WHEN 'm' THEN d + n * interval '1 month'
    WHEN 'week' THEN d + n * interval '1 week' WHEN 'wk' THEN d + n * interval '1 week' WHEN 'ww' THEN d + n * interval '1 week'
    WHEN 'hour' THEN d + n * interval '1 hour' WHEN 'hh' THEN d + n * interval '1 hour'
    WHEN 'minute' THEN d + n * interval '1 minute' WHEN 'mi' THEN d + n * interval '1 minute' WHEN 'n' THEN d + n * interval '1 minute'
    WHEN 'second' THEN d + n * interval '1 second' WHEN 'ss' THEN d + n * interval '1 second' WHEN 's' THEN d + n * interval '1 second'
    WHEN 'millisecond' THEN d + n * interval '1 millisecond' WHEN 'ms' THEN d + n * interval '1 millisecond'
    ELSE d + n * interval '1 day' END $$;

CREATE OR REPLACE FUNCTION dateadd(unit text, n integer, d integer) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$
  SELECT dateadd(unit, n, tsql_daynumber(d)) $$;

-- DATEDIFF(unit, a, b): the number of unit boundaries crossed from a to b, as T-SQL counts them.
CREATE OR REPLACE FUNCTION datediff(unit text, a timestamp, b timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE lower(unit)
    WHEN 'year' THEN (extract(year FROM b) - extract(year FROM a))::integer
    WHEN 'yy' THEN (extract(year FROM b) - extract(year FROM a))::integer
    WHEN 'yyyy' THEN (extract(year FROM b) - extract(year FROM a))::integer
    WHEN 'quarter' THEN ((extract(year FROM b) * 4 + extract(quarter FROM b)) - (extract(year FROM a) * 4 + extract(quarter FROM a)))::integer
    WHEN 'qq' THEN ((extract(year FROM b) * 4 + extract(quarter FROM b)) - (extract(year FROM a) * 4 + extract(quarter FROM a)))::integer
    WHEN 'month' THEN ((extract(year FROM b) * 12 + extract(month FROM b)) - (extract(year FROM a) * 12 + extract(month FROM a)))::integer
    WHEN 'mm' THEN ((extract(year FROM b) * 12 + extract(month FROM b)) - (extract(year FROM a) * 12 + extract(month FROM a)))::integer
    WHEN 'm' THEN ((extract(year FROM b) * 12 + extract(month FROM b)) - (extract(year FROM a) * 12 + extract(month FROM a)))::integer
    WHEN 'week' THEN (((b::date - extract(dow FROM b)::integer) - (a::date - extract(dow FROM a)::integer)) / 7)
    WHEN 'wk' THEN (((b::date - extract(dow FROM b)::integer) - (a::date - extract(dow FROM a)::integer)) / 7)
    WHEN 'hour' THEN (extract(epoch FROM date_trunc('hour', b) - date_trunc('hour', a)) / 3600)::integer
    WHEN 'hh' THEN (extract(epoch FROM date_trunc('hour', b) - date_trunc('hour', a)) / 3600)::integer
    WHEN 'minute' THEN (extract(epoch FROM date_trunc('minute', b) - date_trunc('minute', a)) / 60)::integer
    WHEN 'mi' THEN (extract(epoch FROM date_trunc('minute', b) - date_trunc('minute', a)) / 60)::integer
    WHEN 'n' THEN (extract(epoch FROM date_trunc('minute', b) - date_trunc('minute', a)) / 60)::integer
    WHEN 'second' THEN extract(epoch FROM date_trunc('second', b) - date_trunc('second', a))::integer
    WHEN 'ss' THEN extract(epoch FROM date_trunc('second', b) - date_trunc('second', a))::integer
    WHEN 's' THEN extract(epoch FROM date_trunc('second', b) - date_trunc('second', a))::integer
    ELSE (b::date - a::date) END $$;

-- DATEPART(unit, d); weekday counts Sunday as 1, as SQL Server does by default.
CREATE OR REPLACE FUNCTION datepart(unit text, d timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE lower(unit)
    WHEN 'year' THEN extract(year FROM d) WHEN 'yy' THEN extract(year FROM d) WHEN 'yyyy' THEN extract(year FROM d)
    WHEN 'quarter' THEN extract(quarter FROM d) WHEN 'qq' THEN extract(quarter FROM d) WHEN 'q' THEN extract(quarter FROM d)
    WHEN 'month' THEN extract(month FROM d) WHEN 'mm' THEN extract(month FROM d) WHEN 'm' THEN extract(month FROM d)
    WHEN 'dayofyear' THEN extract(doy FROM d) WHEN 'dy' THEN extract(doy FROM d) WHEN 'y' THEN extract(doy FROM d)
    WHEN 'week' THEN extract(week FROM d) WHEN 'wk' THEN extract(week FROM d) WHEN 'ww' THEN extract(week FROM d)
    WHEN 'weekday' THEN extract(dow FROM d) + 1 WHEN 'dw' THEN extract(dow FROM d) + 1 WHEN 'w' THEN extract(dow FROM d) + 1
    WHEN 'hour' THEN extract(hour FROM d) WHEN 'hh' THEN extract(hour FROM d)
    WHEN 'minute' THEN extract(minute FROM d) WHEN 'mi' THEN extract(minute FROM d) WHEN 'n' THEN extract(minute FROM d)
    WHEN 'second' THEN floor(extract(second FROM d)) WHEN 'ss' THEN floor(extract(second FROM d)) WHEN 's' THEN floor(extract(second FROM d))
    ELSE extract(day FROM d) END::integer $$;

CREATE OR REPLACE FUNCTION year(d timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT extract(year FROM d)::integer $$;
CREATE OR REPLACE FUNCTION month(d timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT extract(month FROM d)::integer $$;
CREATE OR REPLACE FUNCTION day(d timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT extract(day FROM d)::integer $$;

-- LEN ignores trailing spaces; CHARINDEX is 1-based, 0 when not found.
CREATE OR REPLACE FUNCTION len(s text) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT length(rtrim(s)) $$;
CREATE OR REPLACE FUNCTION charindex(find text, s text) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT strpos(s, find) $$;
CREATE OR REPLACE FUNCTION charindex(find text, s text, start integer) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE WHEN strpos(substr(s, greatest(start, 1)), find) = 0 THEN 0
              ELSE strpos(substr(s, greatest(start, 1)), find) + greatest(start, 1) - 1 END $$;

-- NEWID()
CREATE OR REPLACE FUNCTION newid() RETURNS uuid LANGUAGE sql VOLATILE AS $$ SELECT gen_random_uuid() $$;

-- CONVERT(varchar, x, style): the rewrite calls tsql_convert_varchar(x, style).
CREATE OR REPLACE FUNCTION tsql_convert_varchar(d timestamp, style integer) RETURNS text LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE style
    WHEN 1 THEN to_char(d, 'MM/DD/YY') WHEN 101 THEN to_char(d, 'MM/DD/YYYY')
    WHEN 2 THEN to_char(d, 'YY.MM.DD') WHEN 102 THEN to_char(d, 'YYYY.MM.DD')
    WHEN 3 THEN to_char(d, 'DD/MM/YY') WHEN 103 THEN to_char(d, 'DD/MM/YYYY')
    WHEN 4 THEN to_char(d, 'DD.MM.YY') WHEN 104 THEN to_char(d, 'DD.MM.YYYY')
    WHEN 5 THEN to_char(d, 'DD-MM-YY') WHEN 105 THEN to_char(d, 'DD-MM-YYYY')
    WHEN 6 THEN to_char(d, 'DD Mon YY') WHEN 106 THEN to_char(d, 'DD Mon YYYY')
    WHEN 8 THEN to_char(d, 'HH24:MI:SS') WHEN 108 THEN to_char(d, 'HH24:MI:SS')
    WHEN 10 THEN to_char(d, 'MM-DD-YY') WHEN 110 THEN to_char(d, 'MM-DD-YYYY')
    WHEN 11 THEN to_char(d, 'YY/MM/DD') WHEN 111 THEN to_char(d, 'YYYY/MM/DD')
    WHEN 12 THEN to_char(d, 'YYMMDD') WHEN 112 THEN to_char(d, 'YYYYMMDD')
    WHEN 20 THEN to_char(d, 'YYYY-MM-DD HH24:MI:SS') WHEN 120 THEN to_char(d, 'YYYY-MM-DD HH24:MI:SS')
    WHEN 21 THEN to_char(d, 'YYYY-MM-DD HH24:MI:SS.MS') WHEN 121 THEN to_char(d, 'YYYY-MM-DD HH24:MI:SS.MS')
    WHEN 23 THEN to_char(d, 'YYYY-MM-DD') WHEN 126 THEN to_char(d, 'YYYY-MM-DD"T"HH24:MI:SS.MS')
    ELSE to_char(d, 'Mon DD YYYY FMHH12:MIAM') END $$;

CREATE OR REPLACE FUNCTION tsql_convert_varchar(s text, style integer) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT s $$;
CREATE OR REPLACE FUNCTION tsql_convert_varchar(n numeric, style integer) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT n::text $$;

-- String + string: T-SQL concatenates with +. NULL + 'x' is NULL, as on SQL Server.
DO $$
BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_operator o JOIN pg_namespace n ON n.oid = o.oprnamespace
                 WHERE o.oprname = '+' AND o.oprleft = 'text'::regtype AND o.oprright = 'text'::regtype
                   AND n.nspname = current_schema()) THEN
    CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
  END IF;
END $$;
