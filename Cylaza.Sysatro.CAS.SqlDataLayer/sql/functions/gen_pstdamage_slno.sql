-- GEN_PSTDAMAGE_SLNO: the next PSTDAMAST.DMC_SLNO of a store damage entry
-- (PharmacyStoreDAL.SaveDamageEntry, which stores hospital || its last 8 characters and falls back
-- to hospital || yy || '000001'), given the year and the hospital: hospital || yy || a 6-digit
-- running number.
CREATE OR REPLACE FUNCTION gen_pstdamage_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('pstdamast', 'dmc_slno', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0')) $$;
