-- GEN_OPADV_SLNO: the next OPADVANCE.AR_SLNO (OPAdvanceDAL.GetAdvSlNo, SaveAdvanceEntry), given the
-- year and the hospital: year || hospital || a 6-digit running number, so that the newest is the largest.
CREATE OR REPLACE FUNCTION gen_opadv_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('opadvance', 'ar_slno', p_year || coalesce(p_mhcode, '')) $$;
