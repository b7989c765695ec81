-- SQL Server stand-in (SQL Server can't be had here; T-SQL runs on PostgreSQL): functions, operators and casts
-- that teach PostgreSQL the T-SQL the code sends. Loaded by the superuser into each database before the schema.

-- ISNULL(a, b); a bit column with 0/1 as default gives a boolean.
create function isnull(anycompatible, anycompatible) returns anycompatible language sql immutable as 'select coalesce($1, $2)';
create function isnull(boolean, integer) returns boolean language sql immutable as 'select coalesce($1, $2 <> 0)';

create function getdate() returns timestamp language sql stable as 'select localtimestamp';
create function year(timestamp) returns integer language sql immutable as 'select extract(year from $1)::integer';

-- DATEADD(unit, n, d): the stand-in quotes the unit ('day', 'dd', 'week', 'month', ...).
create function dateadd(unit text, n integer, d timestamp) returns timestamp language sql immutable as $$
  select d + n * case lower(unit)
    when 'year' then interval '1 year' when 'yy' then interval '1 year' when 'yyyy' then interval '1 year'
    when 'quarter' then interval '3 months' when 'qq' then interval '3 months' when 'q' then interval '3 months'
    when 'month' then interval '1 month' when 'mm' then interval '1 month' when 'm' then interval '1 month'
    when 'week' then interval '1 week' when 'wk' then interval '1 week' when 'ww' then interval '1 week'
    when 'hour' then interval '1 hour' when 'hh' then interval '1 hour'
    when 'minute' then interval '1 minute' when 'mi' then interval '1 minute' when 'n' then interval '1 minute'
    when 'second' then interval '1 second' when 'ss' then interval '1 second' when 's' then interval '1 second'
    else interval '1 day' end $$;  -- day, dd, d, dayofyear, dy, y, weekday, dw

-- CONVERT(type, x[, style]): the stand-in calls convert_<type>(x[, style]). 103 = dd/mm/yyyy, 106 = dd mon yyyy.
create function convert_varchar(v timestamp, style integer default 0) returns text language sql immutable as $$
  select case style when 103 then to_char(v, 'DD/MM/YYYY') when 106 then to_char(v, 'DD Mon YYYY')
    when 120 then to_char(v, 'YYYY-MM-DD HH24:MI:SS') when 112 then to_char(v, 'YYYYMMDD')
    else to_char(v, 'Mon DD YYYY HH12:MIAM') end $$;
create function convert_nvarchar(v timestamp, style integer default 0) returns text language sql immutable as 'select convert_varchar(v, style)';
create function convert_datetime(v text) returns timestamp language sql immutable as 'select v::timestamp';
create function convert_datetime(v timestamp) returns timestamp language sql immutable as 'select v';

-- STUFF(s, start, length, replacement); null when start is outside s, as in SQL Server.
create function stuff(s text, st integer, n integer, r text) returns text language sql immutable as
  'select case when st < 1 or st > length(s) or n < 0 then null else overlay(s placing r from st for n) end';

-- STRING_SPLIT(s, separator) with its column "value" (CROSS APPLY becomes CROSS JOIN LATERAL).
create function string_split(s text, sep text) returns table(value text) language sql immutable as
  'select unnest(string_to_array(s, sep))';

-- String + string.
create operator + (leftarg = text, rightarg = text, function = textcat);

-- Bit columns are boolean: compare with 0/1 and assign integers.
create function bool_eq_int(boolean, integer) returns boolean language sql immutable as 'select $1 = ($2 <> 0)';
create function bool_ne_int(boolean, integer) returns boolean language sql immutable as 'select $1 <> ($2 <> 0)';
create function int_eq_bool(integer, boolean) returns boolean language sql immutable as 'select ($1 <> 0) = $2';
create function int_ne_bool(integer, boolean) returns boolean language sql immutable as 'select ($1 <> 0) <> $2';
create operator = (leftarg = boolean, rightarg = integer, function = bool_eq_int);
create operator <> (leftarg = boolean, rightarg = integer, function = bool_ne_int);
create operator = (leftarg = integer, rightarg = boolean, function = int_eq_bool);
create operator <> (leftarg = integer, rightarg = boolean, function = int_ne_bool);
update pg_catalog.pg_cast set castcontext = 'a' where castsource = 'integer'::regtype and casttarget = 'boolean'::regtype;

-- A string column compared with a number (SQL Server converts implicitly), e.g. Reference = 5.
create function text_eq_num(text, numeric) returns boolean language sql immutable as 'select $1 = $2::text';
create function text_ne_num(text, numeric) returns boolean language sql immutable as 'select $1 <> $2::text';
create function num_eq_text(numeric, text) returns boolean language sql immutable as 'select $1::text = $2';
create function num_ne_text(numeric, text) returns boolean language sql immutable as 'select $1::text <> $2';
create operator = (leftarg = text, rightarg = numeric, function = text_eq_num);
create operator <> (leftarg = text, rightarg = numeric, function = text_ne_num);
create operator = (leftarg = numeric, rightarg = text, function = num_eq_text);
create operator <> (leftarg = numeric, rightarg = text, function = num_ne_text);
