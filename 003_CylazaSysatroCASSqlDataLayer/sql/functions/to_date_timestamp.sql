-- TO_DATE of a date value with a format (DrugDAL.GetDosageTimeSplit: ORDER BY to_date(FMN_TIME,'hh:mi AM'),
-- where Oracle reads FMN_TIME as the select list's TO_CHAR(FMN_TIME,'hh12:mi am') text): Oracle turns
-- the date into text and reads it back with the format; PostgreSQL has no to_date(timestamp, text).
-- This one does the same with the format given, so the rows order by time of day.
CREATE OR REPLACE FUNCTION public.to_date(p_value timestamp, p_format text) RETURNS timestamp
LANGUAGE sql STABLE AS $$ SELECT oracle.to_date(to_char(p_value, p_format), p_format) $$;
