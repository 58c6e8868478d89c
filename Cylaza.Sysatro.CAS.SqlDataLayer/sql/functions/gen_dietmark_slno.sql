-- GEN_DIETMARK_SLNO: the next DIETMARKING.DM_SLNO (DietMarkDAL), given the year (a number) and the
-- hospital: hospital || yy || a 6-digit running number, the form the caller falls back to.
CREATE OR REPLACE FUNCTION gen_dietmark_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('dietmarking', 'dm_slno', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0')) $$;
