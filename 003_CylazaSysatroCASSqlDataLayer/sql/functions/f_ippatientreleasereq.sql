-- F_IPPATIENTRELEASEREQ: the next IPPATIENTRELEASEREQ.IPC_SLNO (NurseStationDAL
-- GetSerialNumberForRelieveRequest, IpDischargeBillDAL, ReceiptEntryDAL), given the year and the
-- hospital: hospital || yy || a 6-digit running number.
CREATE OR REPLACE FUNCTION f_ippatientreleasereq(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE
    v_prefix text := coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0');
    v_last numeric;
BEGIN
    SELECT max(substr(ipc_slno, length(v_prefix) + 1)::numeric) INTO v_last
      FROM ippatientreleasereq
     WHERE ipc_slno LIKE v_prefix || '%' AND length(ipc_slno) = length(v_prefix) + 6;
    RETURN v_prefix || lpad((coalesce(v_last, 0) + 1)::text, 6, '0');
END $$;
