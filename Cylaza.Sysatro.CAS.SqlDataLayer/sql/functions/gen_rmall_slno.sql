-- GEN_RMALL_SLNO: the next bed allocation serial RMALL.RM_SLNO (InPatientDAL
-- GetSerialNumberForBedAllocation, for InPatientBLL's bed allocation and shift, which take up to
-- three numbers, each on its own connection, before writing: the release number RMC_RLNO and the
-- new rows), given the year and the hospital: hospital || yy || a 6-digit running number (the
-- shift adds one to the part after the first two characters), each call a new one
-- (NEXT_SERIAL_KEPT, counter 'IP'/'RMA').
CREATE OR REPLACE FUNCTION gen_rmall_slno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$
    SELECT next_serial_kept('rmall', 'rm_slno', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0'), 'IP', 'RMA', p_year::text, p_mhcode)
$$;
