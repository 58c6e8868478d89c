-- NVL2 of dates: Oracle's DATE is one type; here a timestamp (a column, or a column + days) meets
-- orafce's TO_DATE result (oracle.date), and orafce's nvl2("any", anyelement, anyelement) wants
-- one type (ImmunizationStatusDAL: NVL2(DURATION, PTD_DOB + NO_DAYS, TO_DATE('01/01/1900', ..))).
CREATE OR REPLACE FUNCTION public.nvl2(anyelement, timestamp, timestamp) RETURNS timestamp
LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN $1 IS NOT NULL THEN $2 ELSE $3 END $$;
