-- NVL and NVL2 of two types, which Oracle converts to one and orafce's nvl(anyelement, anyelement) and
-- nvl2("any", anyelement, anyelement) do not; for the code's NVL/NVL2 calls named below.

-- NVL of a text column with a number (nvl(emn_code,1)): Oracle turns the number into text;
-- orafce's nvl(anyelement, anyelement) needs one type. The (text, text) form keeps
-- nvl(text_column, '') resolving to text once the (text, integer) form exists.
CREATE OR REPLACE FUNCTION public.nvl(text, integer) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1, $2::text) $$;
CREATE OR REPLACE FUNCTION public.nvl(text, text) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1, $2) $$;

-- NVL of a number with a quoted default (nvl(INOUTSUM.WEIGHT,'0.00')): Oracle turns the text into
-- the first argument's number; orafce's nvl(numeric, integer) takes the quoted value as an integer
-- and fails on '0.00'. This (numeric, numeric) form wins for such calls.
CREATE OR REPLACE FUNCTION public.nvl(numeric, numeric) RETURNS numeric LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1, $2) $$;

-- NVL of a count with a quoted number (PFeedBackDAL.GetFeedBack: decode(nvl((select count(*) ..),'0'),'0',..)):
-- Oracle's NVL returns a number and turns '0' into one; here COUNT(*) is bigint and orafce's
-- nvl(anyelement, anyelement) gives bigint, which no DECODE overload takes with a quoted search
-- value. This (bigint, text) form returns numeric, as Oracle's NUMBER, so decode(numeric, '0', ..) resolves.
CREATE OR REPLACE FUNCTION public.nvl(bigint, text) RETURNS numeric LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1::numeric, nullif($2, '')::numeric) $$;

-- NVL of dates: Oracle's DATE is one type, here a timestamp column meets orafce's TO_DATE result
-- (oracle.date) or ADD_MONTHS/TRUNC results, and orafce's nvl(anyelement, anyelement) wants one type
-- (NSPatientSearchDAL: nvl(PTD_DOB, to_date('01/01/8000 ..'))). The (date, date) form keeps
-- nvl of two plain dates resolving once the (timestamp, timestamp) form exists.
CREATE OR REPLACE FUNCTION public.nvl(timestamp, timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1, $2) $$;
CREATE OR REPLACE FUNCTION public.nvl(pg_catalog.date, pg_catalog.date) RETURNS pg_catalog.date LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1, $2) $$;

-- NVL2 of dates: Oracle's DATE is one type; here a timestamp (a column, or a column + days) meets
-- orafce's TO_DATE result (oracle.date), and orafce's nvl2("any", anyelement, anyelement) wants
-- one type (ImmunizationStatusDAL: NVL2(DURATION, PTD_DOB + NO_DAYS, TO_DATE('01/01/1900', ..))).
CREATE OR REPLACE FUNCTION public.nvl2(anyelement, timestamp, timestamp) RETURNS timestamp
LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN $1 IS NOT NULL THEN $2 ELSE $3 END $$;
