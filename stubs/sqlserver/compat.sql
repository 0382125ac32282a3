-- Stand-in for SQL Server on PostgreSQL: the T-SQL functions and operators that the code's SQL
-- uses, so its statements run unchanged through stubs/ADODB.

-- String concatenation with + (NULL in, NULL out, as in T-SQL).
CREATE FUNCTION tsql_concat(text, text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1 || $2';
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = tsql_concat);

CREATE FUNCTION getdate() RETURNS timestamp LANGUAGE sql AS 'SELECT localtimestamp';
-- The identity value of the last insert on this connection.
CREATE FUNCTION scope_identity() RETURNS bigint LANGUAGE sql AS 'SELECT lastval()';
-- LEN ignores trailing blanks.
CREATE FUNCTION len(text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT length(rtrim($1))';
CREATE FUNCTION charindex(text, text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT strpos($2, $1)';
CREATE FUNCTION charindex(text, text, integer) RETURNS integer LANGUAGE sql IMMUTABLE AS
  'SELECT CASE WHEN strpos(substr($2, greatest($3, 1)), $1) = 0 THEN 0 ELSE strpos(substr($2, greatest($3, 1)), $1) + greatest($3, 1) - 1 END';

-- The one-row table of the Oracle forms.
CREATE VIEW dual AS SELECT 'X'::varchar(1) AS dummy;

-- T-SQL compares a text column with a number by converting (C=101, paramClass=79).
CREATE FUNCTION tsql_text_eq_num(text, numeric) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 = $2::text';
CREATE OPERATOR = (LEFTARG = text, RIGHTARG = numeric, FUNCTION = tsql_text_eq_num);
-- and a number with a text (I.Category=N'2') by converting the text to the number.
CREATE FUNCTION tsql_num_eq_text(numeric, text) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 = $2::numeric';
CREATE OPERATOR = (LEFTARG = numeric, RIGHTARG = text, FUNCTION = tsql_num_eq_text);
