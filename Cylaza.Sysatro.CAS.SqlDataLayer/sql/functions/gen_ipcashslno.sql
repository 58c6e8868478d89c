-- GEN_IPCASHSLNO: the next IPOPENCASH.OP_SLNO (OpeningCashDAL.SaveOpeningCash), given the year and
-- the hospital: year || hospital || a 6-digit running number, so that the newest is the largest.
CREATE OR REPLACE FUNCTION gen_ipcashslno(p_year text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('ipopencash', 'op_slno', p_year || coalesce(p_mhcode, '')) $$;
