-- NVL of a number with a quoted default (nvl(INOUTSUM.WEIGHT,'0.00')): Oracle turns the text into
-- the first argument's number; orafce's nvl(numeric, integer) takes the quoted value as an integer
-- and fails on '0.00'. This (numeric, numeric) form wins for such calls.
CREATE OR REPLACE FUNCTION public.nvl(numeric, numeric) RETURNS numeric LANGUAGE sql IMMUTABLE AS $$ SELECT coalesce($1, $2) $$;
