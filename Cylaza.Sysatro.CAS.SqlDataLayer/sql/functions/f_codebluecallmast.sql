-- F_CODEBLUECALLMAST: the next CODEBLUECALLMAST.CBC_SLNO (CACodeBlueDAL SaveCodeBlueCall), given
-- the year and the hospital: hospital || yy || a 6-digit running number, the form of the caller's
-- own fallback (hoCode || yy || '000001').
CREATE OR REPLACE FUNCTION f_codebluecallmast(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('codebluecallmast', 'cbc_slno', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0')) $$;
