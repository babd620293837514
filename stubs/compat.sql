-- Stand-in for the T-SQL built-ins and type name that the service's SQL uses and PostgreSQL lacks;
-- loaded into the service's database by start.sh, for the TDS stand-in (stubs/TdsServer) to run that SQL as it is.
CREATE DOMAIN datetime AS timestamp;
CREATE FUNCTION getdate() RETURNS timestamp LANGUAGE sql STABLE AS 'SELECT localtimestamp';
CREATE FUNCTION tsql_minus_days(timestamp, integer) RETURNS timestamp LANGUAGE sql IMMUTABLE AS 'SELECT $1 - $2 * interval ''1 day''';
CREATE OPERATOR - (LEFTARG = timestamp, RIGHTARG = integer, FUNCTION = tsql_minus_days);
CREATE FUNCTION tsql_concat(text, text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1 || $2';
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = tsql_concat);
-- DATEPART(yy|m|d, x): the stand-in quotes the date-part word before handing the statement on.
CREATE FUNCTION datepart(text, timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS
  $$SELECT date_part(CASE lower($1) WHEN 'yy' THEN 'year' WHEN 'm' THEN 'month' WHEN 'd' THEN 'day' ELSE $1 END, $2)::integer$$;
-- STR(n): n rounded to a whole number, right-aligned in ten characters.
CREATE FUNCTION str(numeric) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT lpad(round($1)::text, 10)';
