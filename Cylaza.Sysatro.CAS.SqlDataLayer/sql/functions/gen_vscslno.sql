-- GEN_VSCSLNO: the next VISITMAST.VSC_SLNO (registration, care desk new registration and
-- revisit), given the year and the hospital: hospital || yy || a 6-digit running number (the
-- first-commit callers put the hospital code over the first two characters again).
CREATE OR REPLACE FUNCTION gen_vscslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('visitmast', 'vsc_slno', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0')) $$;
