-- TO_CHAR of a number with a number as its format (IpDischargeBillDAL.GetPatientRommRentAmount's
-- to_char(NVL(fn_GetRoomRentAmount(..),'0'),99999999.99)): Oracle turns the format into text.
CREATE OR REPLACE FUNCTION public.to_char(numeric, numeric) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT pg_catalog.to_char($1, $2::text) $$;
