-- NVL of dates: Oracle's DATE is one type, here a timestamp column meets orafce's TO_DATE result
-- (oracle.date) or ADD_MONTHS/TRUNC results, and orafce's nvl(anyelement, anyelement) wants one type
-- (NSPatientSearchDAL: nvl(PTD_DOB, to_date('01/01/8000 ..'))). The (date, date) form keeps
-- nvl of two plain dates resolving once the (timestamp, timestamp) form exists.
CREATE OR REPLACE FUNCTION public.nvl(timestamp, timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1, $2) $$;
CREATE OR REPLACE FUNCTION public.nvl(pg_catalog.date, pg_catalog.date) RETURNS pg_catalog.date LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1, $2) $$;
