-- TO_DATE of a date value, which Oracle turns into text and reads back; PostgreSQL and orafce have
-- TO_DATE of text only. For the code's TO_DATE calls on date columns named below.

-- TO_DATE of a date value with a format (DrugDAL.GetDosageTimeSplit: ORDER BY to_date(FMN_TIME,'hh:mi AM'),
-- where Oracle reads FMN_TIME as the select list's TO_CHAR(FMN_TIME,'hh12:mi am') text): Oracle turns
-- the date into text and reads it back with the format; PostgreSQL has no to_date(timestamp, text).
-- This one does the same with the format given, so the rows order by time of day.
CREATE OR REPLACE FUNCTION public.to_date(p_value timestamp, p_format text) RETURNS timestamp
LANGUAGE sql STABLE AS $$ SELECT oracle.to_date(to_char(p_value, p_format), p_format) $$;

-- TO_DATE of a date value without a format (OPVisitCloseDAL.GetVisitList: to_char(TO_DATE(VSD_DATE),
-- 'dd/MM/yyyy')): Oracle turns the date into text with the session's date format (DD-MON-RR, no
-- time of day) and reads it back, so the result is the day at midnight; PostgreSQL has no
-- to_date(timestamp).
CREATE OR REPLACE FUNCTION public.to_date(p_value timestamp) RETURNS timestamp
LANGUAGE sql IMMUTABLE AS $$ SELECT date_trunc('day', p_value) $$;
