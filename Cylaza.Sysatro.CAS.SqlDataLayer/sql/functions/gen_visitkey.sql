-- GEN_VISITKEY: the next VISITKEY.VSC_SLNO for a visit date and hospital (OP billing, registration,
-- theatre, lab portal): hospital || yy of the visit date || a 6-digit running number. Callers put
-- the hospital code over the first two characters again.
CREATE OR REPLACE FUNCTION gen_visitkey(p_date timestamp, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('visitkey', 'vsc_slno', coalesce(p_mhcode, '') || to_char(coalesce(p_date, localtimestamp), 'YY')) $$;
