-- GEN_DIETNOTESLNO: the next DIETNOTE.DT_SLNO (DiatryDAL.getslno), given the year (a number) and the
-- hospital: year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_dietnoteslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('dietnote', 'dt_slno', p_year::text || coalesce(p_mhcode, '')) $$;
