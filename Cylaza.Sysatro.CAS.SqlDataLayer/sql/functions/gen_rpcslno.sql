-- GEN_RPCSLNO: the next RECEIPTMAST.RPC_SLNO (OP bills, care desk procedure bills and visit
-- receipts, appointment fees: OPBillDAL, CAProcedureBillingDAL, RegistrationDAL, AppointmentDAL,
-- ...), given the year and the hospital: hospital || yy || a 6-digit running number.
CREATE OR REPLACE FUNCTION gen_rpcslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('receiptmast', 'rpc_slno', coalesce(p_mhcode, '') || lpad((p_year % 100)::integer::text, 2, '0')) $$;
