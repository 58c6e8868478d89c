-- TO_DATE of a date value without a format (OPVisitCloseDAL.GetVisitList: to_char(TO_DATE(VSD_DATE),
-- 'dd/MM/yyyy')): Oracle turns the date into text with the session's date format (DD-MON-RR, no
-- time of day) and reads it back, so the result is the day at midnight; PostgreSQL has no
-- to_date(timestamp).
CREATE OR REPLACE FUNCTION public.to_date(p_value timestamp) RETURNS timestamp
LANGUAGE sql IMMUTABLE AS $$ SELECT date_trunc('day', p_value) $$;
