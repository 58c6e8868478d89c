-- GEN_DISCHARGE_SLNO: the next DISBILLMAST.DMC_SLNO (IpDischargeBillDAL GET_DMCSLNO / Save_Disbill),
-- given the year and the hospital: year || hospital || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_discharge_slno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('disbillmast', 'dmc_slno', coalesce(p_year, '') || coalesce(p_mhcode, '')) $$;
