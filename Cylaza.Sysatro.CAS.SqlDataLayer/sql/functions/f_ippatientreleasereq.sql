-- F_IPPATIENTRELEASEREQ: the next IPPATIENTRELEASEREQ.IPC_SLNO (NurseStationDAL
-- GetSerialNumberForRelieveRequest, IpDischargeBillDAL, ReceiptEntryDAL), given the year and the
-- hospital: hospital || yy || a 6-digit running number.
CREATE OR REPLACE FUNCTION f_ippatientreleasereq(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('ippatientreleasereq', 'ipc_slno', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0')) $$;
