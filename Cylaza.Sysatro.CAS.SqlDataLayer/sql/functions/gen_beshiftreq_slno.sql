-- GEN_BESHIFTREQ_SLNO: the next BEDSHIFTREQUEST.BSC_SLNO of a bed-shift request
-- (InPatientDAL.SaveBedShiftRequest), given the year and the hospital: year || hospital || a
-- 6-digit running number.
CREATE OR REPLACE FUNCTION gen_beshiftreq_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('bedshiftrequest', 'bsc_slno', p_year::text || coalesce(p_mhcode, '')) $$;
