-- GEN_SUR_SLNO: the next PATSURGERY.SR_SLNO of a surgery entry (TheaterDAL.SaveSurgeryEntry), given
-- the year of the surgery and the hospital: year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_sur_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('patsurgery', 'sr_slno', p_year::text || coalesce(p_mhcode, '')) $$;
