-- Stands in for SQL Server's built-in T-SQL functions and types on PostgreSQL: the objects the
-- stand-in's translation (Translator.cs) relies on. start.sh loads it into template1, so every
-- database created afterwards has them.

-- SQL Server's bit columns compare and assign with integers (WHERE Active = 1, SET IsProcessing = 0).
UPDATE pg_cast SET castcontext = 'i'
 WHERE castsource = 'integer'::regtype AND casttarget = 'boolean'::regtype;

-- tinyint columns: the stand-in sends columns of this domain (by column name) as TDS tinyint.
CREATE DOMAIN tinyint AS smallint CHECK (VALUE BETWEEN 0 AND 255);

CREATE FUNCTION getdate() RETURNS timestamp LANGUAGE sql STABLE AS $$ SELECT statement_timestamp()::timestamp(3) $$;
CREATE FUNCTION getutcdate() RETURNS timestamp LANGUAGE sql STABLE AS $$ SELECT (statement_timestamp() AT TIME ZONE 'UTC')::timestamp(3) $$;
CREATE FUNCTION sysdatetime() RETURNS timestamp LANGUAGE sql STABLE AS $$ SELECT statement_timestamp()::timestamp $$;
CREATE FUNCTION len(text) RETURNS int LANGUAGE sql IMMUTABLE AS $$ SELECT length(rtrim($1)) $$;
CREATE FUNCTION charindex(text, text, int DEFAULT 1) RETURNS int LANGUAGE sql IMMUTABLE AS
$$ SELECT CASE WHEN strpos(substr($2, greatest($3, 1)), $1) = 0 THEN 0 ELSE strpos(substr($2, greatest($3, 1)), $1) + greatest($3, 1) - 1 END $$;
CREATE FUNCTION year(timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS $$ SELECT extract(year FROM $1)::int $$;
CREATE FUNCTION month(timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS $$ SELECT extract(month FROM $1)::int $$;
CREATE FUNCTION day(timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS $$ SELECT extract(day FROM $1)::int $$;

-- SCOPE_IDENTITY()/@@IDENTITY: the last identity value of this session, NULL before any.
CREATE FUNCTION scope_identity() RETURNS bigint LANGUAGE plpgsql VOLATILE AS
$$ BEGIN RETURN lastval(); EXCEPTION WHEN others THEN RETURN NULL; END $$;

-- DATEADD/DATEDIFF/DATEPART: the translation passes the date part as a string ('second', 'dd', ...).
CREATE FUNCTION tsql_datepart_name(text) RETURNS text LANGUAGE sql IMMUTABLE AS $$
 SELECT CASE lower($1)
  WHEN 'yy' THEN 'year' WHEN 'yyyy' THEN 'year' WHEN 'qq' THEN 'quarter' WHEN 'q' THEN 'quarter'
  WHEN 'mm' THEN 'month' WHEN 'm' THEN 'month' WHEN 'dd' THEN 'day' WHEN 'd' THEN 'day'
  WHEN 'dy' THEN 'dayofyear' WHEN 'y' THEN 'dayofyear' WHEN 'wk' THEN 'week' WHEN 'ww' THEN 'week'
  WHEN 'dw' THEN 'weekday' WHEN 'hh' THEN 'hour' WHEN 'mi' THEN 'minute' WHEN 'n' THEN 'minute'
  WHEN 'ss' THEN 'second' WHEN 's' THEN 'second' WHEN 'ms' THEN 'millisecond' ELSE lower($1) END $$;
CREATE FUNCTION dateadd(text, numeric, timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$
 SELECT CASE tsql_datepart_name($1)
  WHEN 'quarter' THEN $3 + make_interval(months => 3 * trunc($2)::int)
  WHEN 'dayofyear' THEN $3 + make_interval(days => trunc($2)::int)
  WHEN 'weekday' THEN $3 + make_interval(days => trunc($2)::int)
  WHEN 'millisecond' THEN $3 + trunc($2) * interval '1 millisecond'
  ELSE $3 + (trunc($2)::text || ' ' || tsql_datepart_name($1))::interval END $$;
CREATE FUNCTION datediff(text, timestamp, timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS $$
 SELECT (CASE tsql_datepart_name($1)
  WHEN 'year' THEN extract(year FROM $3) - extract(year FROM $2)
  WHEN 'quarter' THEN (extract(year FROM $3) - extract(year FROM $2)) * 4 + extract(quarter FROM $3) - extract(quarter FROM $2)
  WHEN 'month' THEN (extract(year FROM $3) - extract(year FROM $2)) * 12 + extract(month FROM $3) - extract(month FROM $2)
  WHEN 'week' THEN (($3::date - extract(dow FROM $3)::int) - ($2::date - extract(dow FROM $2)::int)) / 7
  WHEN 'hour' THEN extract(epoch FROM date_trunc('hour', $3) - date_trunc('hour', $2)) / 3600
  WHEN 'minute' THEN extract(epoch FROM date_trunc('minute', $3) - date_trunc('minute', $2)) / 60
  WHEN 'second' THEN extract(epoch FROM date_trunc('second', $3) - date_trunc('second', $2))
  WHEN 'millisecond' THEN extract(epoch FROM date_trunc('milliseconds', $3) - date_trunc('milliseconds', $2)) * 1000
  ELSE $3::date - $2::date END)::int $$;
-- a number in place of a date is that many days after 1900-01-01 (DATEADD(DAY, 0, DATEDIFF(DAY, 0, d)) truncates d)
CREATE FUNCTION datediff(text, integer, timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS
$$ SELECT datediff($1, timestamp '1900-01-01' + make_interval(days => $2), $3) $$;
CREATE FUNCTION dateadd(text, numeric, integer) RETURNS timestamp LANGUAGE sql IMMUTABLE AS
$$ SELECT dateadd($1, $2, timestamp '1900-01-01' + make_interval(days => $3)) $$;
CREATE FUNCTION datepart(text, timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS $$
 SELECT CASE tsql_datepart_name($1)
  WHEN 'weekday' THEN extract(dow FROM $2)::int + 1 WHEN 'dayofyear' THEN extract(doy FROM $2)::int
  WHEN 'millisecond' THEN (extract(milliseconds FROM $2)::int % 1000)
  ELSE date_part(tsql_datepart_name($1), $2)::int END $$;

-- string + string, datetime + days
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
CREATE FUNCTION tsql_ts_plus_days(timestamp, integer) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT $1 + make_interval(days => $2) $$;
CREATE FUNCTION tsql_ts_minus_days(timestamp, integer) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT $1 - make_interval(days => $2) $$;
CREATE OPERATOR + (LEFTARG = timestamp, RIGHTARG = integer, FUNCTION = tsql_ts_plus_days);
CREATE OPERATOR - (LEFTARG = timestamp, RIGHTARG = integer, FUNCTION = tsql_ts_minus_days);

-- SUM/AVG with SQL Server's result types (SUM(int) is int, AVG(int) is a truncated int); the
-- translation renames SUM( and AVG( to tsum( and tavg(.
CREATE FUNCTION tsql_sum_sf(int, smallint) RETURNS int LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN $2 IS NULL THEN $1 ELSE coalesce($1, 0) + $2 END $$;
CREATE AGGREGATE tsum(smallint) (SFUNC = tsql_sum_sf, STYPE = int);
CREATE AGGREGATE tsum(integer) (SFUNC = int4pl, STYPE = int);
CREATE AGGREGATE tsum(bigint) (SFUNC = int8pl, STYPE = bigint);
CREATE AGGREGATE tsum(numeric) (SFUNC = numeric_add, STYPE = numeric);
CREATE AGGREGATE tsum(real) (SFUNC = float4pl, STYPE = real);
CREATE AGGREGATE tsum(double precision) (SFUNC = float8pl, STYPE = double precision);
CREATE FUNCTION tsql_avg_sf(numeric[], smallint) RETURNS numeric[] LANGUAGE sql IMMUTABLE AS
$$ SELECT CASE WHEN $2 IS NULL THEN $1 ELSE ARRAY[$1[1] + 1, $1[2] + $2] END $$;
CREATE FUNCTION tsql_avg_sf(numeric[], integer) RETURNS numeric[] LANGUAGE sql IMMUTABLE AS
$$ SELECT CASE WHEN $2 IS NULL THEN $1 ELSE ARRAY[$1[1] + 1, $1[2] + $2] END $$;
CREATE FUNCTION tsql_avg_sf(numeric[], bigint) RETURNS numeric[] LANGUAGE sql IMMUTABLE AS
$$ SELECT CASE WHEN $2 IS NULL THEN $1 ELSE ARRAY[$1[1] + 1, $1[2] + $2] END $$;
CREATE FUNCTION tsql_avg_sf(numeric[], numeric) RETURNS numeric[] LANGUAGE sql IMMUTABLE AS
$$ SELECT CASE WHEN $2 IS NULL THEN $1 ELSE ARRAY[$1[1] + 1, $1[2] + $2] END $$;
CREATE FUNCTION tsql_avg_int(numeric[]) RETURNS int LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN $1[1] = 0 THEN NULL ELSE trunc($1[2] / $1[1])::int END $$;
CREATE FUNCTION tsql_avg_big(numeric[]) RETURNS bigint LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN $1[1] = 0 THEN NULL ELSE trunc($1[2] / $1[1])::bigint END $$;
CREATE FUNCTION tsql_avg_num(numeric[]) RETURNS numeric LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN $1[1] = 0 THEN NULL ELSE $1[2] / $1[1] END $$;
CREATE AGGREGATE tavg(smallint) (SFUNC = tsql_avg_sf, STYPE = numeric[], INITCOND = '{0,0}', FINALFUNC = tsql_avg_int);
CREATE AGGREGATE tavg(integer) (SFUNC = tsql_avg_sf, STYPE = numeric[], INITCOND = '{0,0}', FINALFUNC = tsql_avg_int);
CREATE AGGREGATE tavg(bigint) (SFUNC = tsql_avg_sf, STYPE = numeric[], INITCOND = '{0,0}', FINALFUNC = tsql_avg_big);
CREATE AGGREGATE tavg(numeric) (SFUNC = tsql_avg_sf, STYPE = numeric[], INITCOND = '{0,0}', FINALFUNC = tsql_avg_num);
CREATE AGGREGATE tavg(double precision) (SFUNC = float8_accum, STYPE = float8[], INITCOND = '{0,0,0}', FINALFUNC = float8_avg);

-- bit beside an integer (COALESCE(IsMicrDuplicate, 0), CASE ... THEN 1 ELSE S.IsReturnFile END): the
-- translation wraps the bit side in tsql_bitnum, which makes a boolean an int as SQL Server's type
-- precedence does and passes other types through; CAST(bigint AS bit).
CREATE FUNCTION tsql_bitnum(boolean) RETURNS int LANGUAGE sql IMMUTABLE AS $$ SELECT $1::int $$;
CREATE FUNCTION tsql_bitnum(smallint) RETURNS smallint LANGUAGE sql IMMUTABLE AS $$ SELECT $1 $$;
CREATE FUNCTION tsql_bitnum(int) RETURNS int LANGUAGE sql IMMUTABLE AS $$ SELECT $1 $$;
CREATE FUNCTION tsql_bitnum(bigint) RETURNS bigint LANGUAGE sql IMMUTABLE AS $$ SELECT $1 $$;
CREATE FUNCTION tsql_bitnum(numeric) RETURNS numeric LANGUAGE sql IMMUTABLE AS $$ SELECT $1 $$;
CREATE FUNCTION tsql_bitnum(real) RETURNS real LANGUAGE sql IMMUTABLE AS $$ SELECT $1 $$;
CREATE FUNCTION tsql_bitnum(double precision) RETURNS double precision LANGUAGE sql IMMUTABLE AS $$ SELECT $1 $$;
CREATE FUNCTION tsql_bitnum(text) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT $1 $$;
CREATE FUNCTION tsql_bitnum(timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT $1 $$;
CREATE FUNCTION tsql_bigint_bit(bigint) RETURNS boolean LANGUAGE sql IMMUTABLE AS $$ SELECT $1 <> 0 $$;
CREATE CAST (bigint AS boolean) WITH FUNCTION tsql_bigint_bit(bigint);
