-- FIND_LAST_IPCASH: the OP_SLNO of the latest IPOPENCASH entry (OpeningCashDAL.FetchLastIPCash,
-- which then loads that row): the newest opening date, and of that day the highest serial.
CREATE OR REPLACE FUNCTION find_last_ipcash()
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT op_slno FROM ipopencash ORDER BY opd_date DESC NULLS LAST, op_slno DESC LIMIT 1
$$;
