-- TO_CHAR of a character value (CAObservationDAL's TO_CHAR(BEDOP.BD_CODE), the code held as text): Oracle
-- gives the value back unchanged; orafce has TO_CHAR only for numbers and dates.
CREATE OR REPLACE FUNCTION public.to_char(text) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT $1 $$;
